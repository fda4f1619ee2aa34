/*
 * Synchronizes the catalog's product-class-to-attribute links with the shop across a sync-info
 * exchange and a modify exchange. CreateSyncInfo reports the local id and content hash of each
 * link, and ApplySyncResults passes each returned row to the base ApplySyncResponse together with
 * the catalog's collection. CreateModifyOperations builds one operation for each link that
 * ForSynchronization yields and GetEntityModifyOperationType maps to an operation type.
 * ApplyModifyResults passes each status row back through ApplyModifyResponse. This class never
 * changes entity state itself; it leaves that to the base helpers.
 */
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;
using System.Collections.Generic;
using System.Linq;

namespace ObviZa.SynchronizationService.Strategies
{
    public class ProductClassXAttributesSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductClassXAttributeSyncInfo, scSoapApiProductClassXAttributeSyncInfoResult, scSoapApiProductClassXAttributeOperation, scSoapApiProductClassXAttributeOperationResult>
    {
        public ProductClassXAttributesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            this.ObviZaAdapter = obviZaAdapter;
        }

        /// <summary>
        /// Every link in the catalog is listed regardless of its state, each with the same hash
        /// that a later modify operation carries.
        /// </summary>
        public override scSoapApiProductClassXAttributeSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var syncInfoArray = new List<scSoapApiProductClassXAttributeSyncInfo>();
            foreach (var productClassXAttribute in catalog.ProductClassXAttributes)
            {
                syncInfoArray.Add(new scSoapApiProductClassXAttributeSyncInfo()
                {
                    ProductClassXAttributeSyncId = productClassXAttribute.Id,
                    HashCode = productClassXAttribute.GetHashCode()
                });
            }
            return syncInfoArray.ToArray();
        }

        /// <summary>
        /// Each row is matched back through its sync id, which is the local Id that CreateSyncInfo
        /// sent. The remote id and the operation come from the response.
        /// </summary>
        public override void ApplySyncResults(Catalog catalog, scSoapApiProductClassXAttributeSyncInfoResult[] response)
        {
            if (response == null || response.Length == 0)
            {
                return;
            }
            foreach (var responseProductClassXAttribute in response)
            {
                this.ApplySyncResponse(catalog.ProductClassXAttributes, responseProductClassXAttribute.ProductClassXAttributeSyncId, responseProductClassXAttribute.ProductClassXAttributeId, responseProductClassXAttribute.Operation, responseProductClassXAttribute.HashCode);
            }
        }

        /// <summary>
        /// Links for which no operation type is determined produce null and are left out, so the
        /// result can be shorter than the filtered set, or empty.
        /// </summary>
        public override scSoapApiProductClassXAttributeOperation[] CreateModifyOperations(Catalog catalog)
        {
            var productClassXAttributeOperations = new List<scSoapApiProductClassXAttributeOperation>();
            foreach (var productClassXAttribute in catalog.ProductClassXAttributes.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, productClassXAttribute);
                if (modifyOperation != null)
                {
                    productClassXAttributeOperations.Add(modifyOperation);
                }
            }
            return productClassXAttributeOperations.ToArray();
        }

        /// <summary>
        /// Each result row carries the status code and message of one operation, keyed by the same
        /// sync id as the request.
        /// </summary>
        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductClassXAttributeOperationResult[] response)
        {
            if (response == null || response.Length == 0)
            {
                return;
            }
            foreach (var productClassXAttribute in response)
            {
                this.ApplyModifyResponse(catalog.ProductClassXAttributes, productClassXAttribute.ProductClassXAttributeSyncId, productClassXAttribute.ProductClassXAttributeId, productClassXAttribute.Operation, productClassXAttribute.OperationStatusCode, productClassXAttribute.OperationStatusMessage);
            }	
        }

        protected virtual scSoapApiProductClassXAttributeOperation CreateModifyOperation(Catalog catalog, ProductClassXAttribute productClassXAttribute)
        {
            // A null operation type means the link needs no change, and nothing is sent for it.
            var operation = GetEntityModifyOperationType(productClassXAttribute);
            if (!operation.HasValue)
            {
                return null;
            }
            // Remote id 0 is only a placeholder; ProductClassXAttributeIdSpecified follows
            // ObviZaId.HasValue, so no id is serialized for a link the shop has not yet assigned
            // one.
            scSoapApiProductClassXAttributeOperation result = new scSoapApiProductClassXAttributeOperation()
            {
                ProductClassXAttribute = new scSoapApiProductClassXAttribute()
                {
                    ProductClassXAttributeId = productClassXAttribute.ObviZaId ?? 0,
                    ProductClassXAttributeIdSpecified = productClassXAttribute.ObviZaId.HasValue,
                    ProductClassXAttributeSyncInfo = new scSoapApiProductClassXAttributeSyncInfo()
                    {
                        ProductClassXAttributeSyncId = productClassXAttribute.Id,
                        HashCode = productClassXAttribute.GetHashCode()
                    }
                },
                Operation = operation.Value
            };

            // Only inserts and updates carry the product class key, the attribute key, the sort
            // and the custom data. Any other operation sends just the id and the sync info.
            if (operation == scSoapApiOperationType.INSERT || operation == scSoapApiOperationType.UPDATE)
            {
                result.ProductClassXAttribute.ProductClassKey = new scSoapApiProductClassKey()
                {
                    Item = productClassXAttribute.ProductClassId
                };
                result.ProductClassXAttribute.AttributeKey = new scSoapApiAttributeKey()
                {
                    Item = productClassXAttribute.AttributeId
                };
                // The assignment sets the Specified flag and tests it in one step, so a link
                // without a SortIndex leaves the sort out of the request instead of sending 0.
                if (result.ProductClassXAttribute.ProductClassXAttributeSortSpecified = productClassXAttribute.SortIndex.HasValue)
                {
                    result.ProductClassXAttribute.ProductClassXAttributeSort = productClassXAttribute.SortIndex.Value;
                }
                result.ProductClassXAttribute.ProductClassXAttributeCustomData = productClassXAttribute.CustomData;
            }
            return result;
        }
    }
}
