/*
 * Turns the catalog's bundle products into the SOAP messages of a two-step exchange and writes the
 * replies back into the catalog, leaving state handling to the generic base class. CreateSyncInfo
 * sends each bundle's local Id with its hash code, and ApplySyncResults hands each returned
 * verdict to the base ApplySyncResponse, which sets entity states. CreateModifyOperations then
 * reads those states and builds one operation per bundle that maps to an operation type.
 * ApplyModifyResults passes each result to ApplyModifyResponse, which stores the ObviZa id and a
 * Synchronized state. The catalog's BundleProducts list is the state all four steps share.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// The four type arguments bind the generic strategy to the bundle-product SOAP classes for
    /// sync info, sync results, operations and operation results.
    /// </summary>
    public class BundleProductsSynchronizationStrategy : SynchronizationStrategy<scSoapApiBundleProductSyncInfo, scSoapApiBundleProductSyncInfoResult, scSoapApiBundleProductOperation, scSoapApiBundleProductOperationResult>
    {
        /// <summary>
        /// Only the adapter is set here, so both base flags stay false: a DELETE verdict removes
        /// the local item and an UPDATE verdict marks it Modified.
        /// </summary>
        public BundleProductsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiBundleProductSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            List<scSoapApiBundleProductSyncInfo> res = new List<scSoapApiBundleProductSyncInfo>();

            // Every bundle in the list gets one entry, with no filtering, and the hash is taken
            // from the entity's own GetHashCode at the time of the call.
            foreach (BundleProduct bundleProduct in catalog.BundleProducts)
                res.Add(new scSoapApiBundleProductSyncInfo() { BundleProductSyncId = bundleProduct.Id, HashCode = bundleProduct.GetHashCode() });

            return res.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiBundleProductSyncInfoResult[] response)
        {
            // A null or empty response returns at once and leaves every bundle's state as it was.
            if (response == null || response.Length == 0)
                return;

            foreach (scSoapApiBundleProductSyncInfoResult bundleProduct in response)
                ApplySyncResponse(catalog.BundleProducts, bundleProduct.BundleProductSyncId, bundleProduct.BundleProductId, bundleProduct.Operation, bundleProduct.HashCode);
        }

        public override scSoapApiBundleProductOperation[] CreateModifyOperations(Catalog catalog)
        {
            List<scSoapApiBundleProductOperation> res = new List<scSoapApiBundleProductOperation>();

            foreach (BundleProduct bundleProduct in catalog.BundleProducts.ForSynchronization())
            {
                scSoapApiBundleProductOperation operation = CreateModifyOperation(catalog, bundleProduct);
                // A bundle whose state maps to no operation type yields null and is skipped, so
                // the array can be shorter than the list or empty.
                if (operation != null)
                    res.Add(operation);
            }

            return res.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiBundleProductOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            foreach (scSoapApiBundleProductOperationResult bundleProduct in response)
                ApplyModifyResponse(catalog.BundleProducts, bundleProduct.BundleProductSyncId, bundleProduct.BundleProductId, bundleProduct.Operation, bundleProduct.OperationStatusCode, bundleProduct.OperationStatusMessage);
        }

        /// <summary>
        /// A DELETE operation carries only the ids and sync info, while INSERT and UPDATE also fill
        /// the product keys, quantity and custom data.
        /// </summary>
        protected virtual scSoapApiBundleProductOperation CreateModifyOperation(Catalog catalog, BundleProduct bundleProduct)
        {
            scSoapApiOperationType? operationType = GetEntityModifyOperationType(bundleProduct);
            if (!operationType.HasValue)
                return null;

            // Without a ObviZaId the bundle id goes out as 0 with its Specified flag false, so it
            // is omitted from the SOAP message.
            scSoapApiBundleProductOperation bundleProductOperation = new scSoapApiBundleProductOperation()
            {
                Operation = operationType.Value,
                BundleProduct = new scSoapApiBundleProduct()
                {
                    BundleProductId = bundleProduct.ObviZaId ?? default(int),
                    BundleProductIdSpecified = bundleProduct.ObviZaId.HasValue,
                    BundleProductSyncInfo = new scSoapApiBundleProductSyncInfo()
                    {
                        BundleProductSyncId = bundleProduct.Id,
                        HashCode = bundleProduct.GetHashCode()
                    }
                }
            };
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                // Item receives the plain product id of the bundle, and on the next line that of
                // its sub-product.
                bundleProductOperation.BundleProduct.ProductKey = new scSoapApiProductKey() { Item = bundleProduct.ProductId };
                bundleProductOperation.BundleProduct.SubProductKey = new scSoapApiProductKey() { Item = bundleProduct.SubProductId };
                // The assignment inside the condition both sets the Specified flag and guards the
                // cast, so a null quantity is never cast and stays out of the message.
                if (bundleProductOperation.BundleProduct.BundleProductQuantitySpecified = (bundleProduct.Quantity != null))
                    bundleProductOperation.BundleProduct.BundleProductQuantity = (int)bundleProduct.Quantity;
                bundleProductOperation.BundleProduct.BundleProductCustomData = bundleProduct.CustomData;
            }

            return bundleProductOperation;
        }
    }
}
