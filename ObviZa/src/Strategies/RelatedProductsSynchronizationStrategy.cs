/*
 * Sends related products from the catalog to ObviZa. CreateSyncInfo sends the Id and GetHashCode
 * value of every related product, and the returned results are passed one by one to the base
 * class's ApplySyncResponse. CreateModifyOperations then builds an operation for each product that
 * ForSynchronization yields. The modify results go to ApplyModifyResponse, which updates the
 * catalog entries. Null or empty result arrays leave the catalog unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class RelatedProductsSynchronizationStrategy : SynchronizationStrategy<scSoapApiRelatedProductSyncInfo, scSoapApiRelatedProductSyncInfoResult, scSoapApiRelatedProductOperation, scSoapApiRelatedProductOperationResult>
    {
        #region Public Constructors

        public RelatedProductsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        #endregion

        #region Public Methods

        public override ObviZa.SynchronizationService.ObviZaService.scSoapApiRelatedProductSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            List<scSoapApiRelatedProductSyncInfo> syncList = new List<scSoapApiRelatedProductSyncInfo>();

            // Every related product is listed whatever its state, each entry pairing the local Id
            // with the product's hash code.
            foreach (RelatedProduct relatedProduct in catalog.RelatedProducts)
            {
                syncList.Add(new scSoapApiRelatedProductSyncInfo
                {
                    RelatedProductSyncId = relatedProduct.Id,
                    HashCode = relatedProduct.GetHashCode()
                });
            }

            return syncList.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiRelatedProductSyncInfoResult[] response)
        {
            if (response == null || response.Length == 0) return;

            foreach (scSoapApiRelatedProductSyncInfoResult result in response)
            {
                // Each result is applied independently, keyed by its sync id and record id.
                ApplySyncResponse(catalog.RelatedProducts, result.RelatedProductSyncId, result.RelatedProductRecordId, result.Operation, result.HashCode);
            }

        }

        public override scSoapApiRelatedProductOperation[] CreateModifyOperations(Catalog catalog)
        {
            List<scSoapApiRelatedProductOperation> modifyList = new List<scSoapApiRelatedProductOperation>();

            foreach (RelatedProduct relatedProduct in catalog.RelatedProducts.ForSynchronization())
            {


                // A product for which CreateModifyOperation returns null is left out of the batch.
                var op = CreateModifyOperation(catalog, relatedProduct);

                if (op != null) modifyList.Add(op);
            }

            return modifyList.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiRelatedProductOperationResult[] response)
        {
            if (response == null || response.Length == 0) return;

            foreach (scSoapApiRelatedProductOperationResult result in response)
            {
                // RelatedProductSyncId carries the local Id sent in the operation, so the base
                // class can match each result back to its catalog entry.
                ApplyModifyResponse(catalog.RelatedProducts, result.RelatedProductSyncId, result.RelatedProductRecordId, result.Operation, result.OperationStatusCode, result.OperationStatusMessage);
            }

        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// GetEntityModifyOperationType decides the operation, and null means the product needs
        /// none. The operation repeats the same Id and hash code that CreateSyncInfo sends.
        /// </summary>
        protected virtual scSoapApiRelatedProductOperation CreateModifyOperation(Catalog catalog, RelatedProduct relatedProduct)
        {
            var op = GetEntityModifyOperationType(relatedProduct);

            if (op == null) return null;

            scSoapApiRelatedProductOperation retval = new scSoapApiRelatedProductOperation
            {
                RelatedProduct = new scSoapApiRelatedProduct
                {
                    RelatedProductRecordId = relatedProduct.ObviZaId ?? 0,
                    RelatedProductRecordIdSpecified = (relatedProduct.ObviZaId != null),
                    RelatedProductSyncInfo = new scSoapApiRelatedProductSyncInfo
                    {
                        RelatedProductSyncId = relatedProduct.Id,
                        HashCode = relatedProduct.GetHashCode()
                    }
                },
                Operation = op.Value,
            };

            // Product keys, sort index and custom data are filled only for INSERT and UPDATE. A
            // DELETE carries just the record id and sync info.
            if (op == scSoapApiOperationType.INSERT || op == scSoapApiOperationType.UPDATE)
            {
                retval.RelatedProduct.ProductKey = new scSoapApiProductKey { Item = relatedProduct.ProductId };
                retval.RelatedProduct.RelatedProductKey = new scSoapApiProductKey { Item = relatedProduct.RelatedProductId };
                // A null SortIndex sets RelatedProductSortSpecified false and leaves
                // RelatedProductSort at its default.
                retval.RelatedProduct.RelatedProductSortSpecified = (relatedProduct.SortIndex != null);
                if (retval.RelatedProduct.RelatedProductSortSpecified)
                    retval.RelatedProduct.RelatedProductSort = relatedProduct.SortIndex.Value;
                retval.RelatedProduct.RelatedProductCustomData = relatedProduct.CustomData;
            }

            return retval;
        }

        #endregion
    }
}
