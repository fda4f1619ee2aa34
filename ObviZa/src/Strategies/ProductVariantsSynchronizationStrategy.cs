/*
 * Builds the SOAP records for the catalog's product variants and applies the web service's replies
 * back to them. Two rounds share one key, the variant's local Id used as ProductVariantSyncId.
 * CreateSyncInfo and ApplySyncResults exchange hashes for service ids and operations, and
 * CreateModifyOperations and ApplyModifyResults send change requests and record their statuses. A
 * variant request also carries its product key, option keys, an optional image and customer-group
 * wholesale prices. ConvertToWholesalePrices turns those prices into SOAP entries.
 */
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// Maps product variants onto the shop web service the same way as manufacturers: hash comparison
    /// first, then insert, update or delete requests, then recording returned ids and statuses.
    /// </summary>
    public class ProductVariantsSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductVariantSyncInfo,
                                                                        scSoapApiProductVariantSyncInfoResult,
                                                                        scSoapApiProductVariantOperation,
                                                                        scSoapApiProductVariantOperationResult>
    {
        /// <summary>
        /// Sets the inherited ObviZaAdapter member to the given adapter without checking it.
        /// </summary>
        public ProductVariantsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiProductVariantSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            // One record per variant of local Id and GetHashCode(). An empty collection yields an
            // empty array.
            return catalog.ProductVariants.Select(e => new scSoapApiProductVariantSyncInfo { ProductVariantSyncId = e.Id, HashCode = e.GetHashCode() }).ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiProductVariantSyncInfoResult[] response)
        {
            // Null or empty responses are ignored and no variant changes.
            if (response == null || response.Length == 0)
                return;

            // ApplySyncResponse receives, for each returned sync id, the service id, operation and
            // hash of the matching variant.
            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.ProductVariants, responseEntity.ProductVariantSyncId, responseEntity.ProductVariantId, responseEntity.Operation, responseEntity.HashCode);
        }

        public override scSoapApiProductVariantOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiProductVariantOperation>();
            // ForSynchronization picks the candidates, and variants whose CreateModifyOperation
            // result is null are left out of the array.
            foreach (var entity in catalog.ProductVariants.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, entity);
                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }
            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductVariantOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            // Each result's status code and message go to the variant named by its sync id.
            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.ProductVariants, responseEntity.ProductVariantSyncId, responseEntity.ProductVariantId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        protected virtual scSoapApiProductVariantOperation CreateModifyOperation(Catalog catalog, ProductVariant productVariant)
        {
            // With no operation type the variant is skipped by returning null.
            var operationType = GetEntityModifyOperationType(productVariant);
            if (!operationType.HasValue)
                return null;

            // A null ObviZaId is sent as id 0 with ProductVariantIdSpecified false. The sync info
            // holds the same Id and hash as in CreateSyncInfo.
            var operation = new scSoapApiProductVariantOperation
            {
                ProductVariant = new scSoapApiProductVariant
                {
                    ProductVariantId = productVariant.ObviZaId ?? 0,
                    ProductVariantIdSpecified = productVariant.ObviZaId != null,
                    ProductVariantSyncInfo = new scSoapApiProductVariantSyncInfo { ProductVariantSyncId = productVariant.Id, HashCode = productVariant.GetHashCode() }
                },
                Operation = operationType.Value
            };

            // Variant data is sent only for INSERT and UPDATE. Other operations send only the id
            // and sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                var soap = operation.ProductVariant;
                soap.ProductKey = new scSoapApiProductKey { Item = productVariant.ProductId };
                soap.ProductVariantCode = productVariant.Code;
                // Each condition assigns the Specified flag and then tests it. A Price of 19.90
                // sends true and 19.90, and a null Price sends false with no price. Weight,
                // Quantity and IsDefault work the same way.
                if (soap.ProductVariantPriceSpecified = productVariant.Price != null) soap.ProductVariantPrice = productVariant.Price.Value;
                if (soap.ProductVariantWeightSpecified = productVariant.Weight != null) soap.ProductVariantWeight = productVariant.Weight.Value;
                if (soap.ProductVariantQuantitySpecified = productVariant.Quantity != null) soap.ProductVariantQuantity = productVariant.Quantity.Value;
                if (soap.ProductVariantIsDefaultSpecified = productVariant.IsDefault != null) soap.ProductVariantIsDefault = productVariant.IsDefault.Value;
                // The image is converted only when present, otherwise the field stays unassigned.
                if (productVariant.OriginalImage != null) soap.ProductVariantImageOriginal = ConvertToImage(productVariant.OriginalImage);
                // Every id in OptionIds and LocalOptionIds becomes one key in order. Empty lists
                // give empty arrays.
                soap.OptionKey = productVariant.OptionIds.Select(id => new scSoapApiOptionKey { Item = id }).ToArray();
                soap.LocalOptionKey = productVariant.LocalOptionIds.Select(id => new scSoapApiLocalOptionKey { Item = id }).ToArray();
                soap.ProductVariantWholesalePrice = ConvertToWholesalePrices(productVariant.WholesalePrices);
                soap.ProductVariantCustomData = productVariant.CustomData;
            }

            return operation;
        }

        /// <summary>
        /// Entries whose Price is null are dropped, so only priced groups are sent. Group A at 10
        /// and group B at null yield one entry for A at 10.
        /// </summary>
        protected virtual scSoapApiWholesalePrice[] ConvertToWholesalePrices(List<CustomerGroupPrice> prices)
        {
            return prices.Where(p => p.Price != null).Select(p => new scSoapApiWholesalePrice
            {
                CustomerGroupKey = new scSoapApiCustomerGroupKey { Item = p.CustomerGroupId },
                Price = p.Price.Value
            }).ToArray();
        }
    }
}
