/*
 * Synchronizes a catalog's product class attribute values with the remote SOAP service in two
 * exchanges. CreateSyncInfo reports each value's Id and hash code, and ApplySyncResults hands
 * every returned result to the base ApplySyncResponse together with the catalog's value
 * collection. CreateModifyOperations then builds one operation for each entity in that
 * collection's NotSynchronized set that the base gives an operation type. ApplyModifyResults
 * passes each operation result, with its status code and message, back to the base. The entity's
 * Id is the sync id sent out in both exchanges, and each result's sync id is handed back to the
 * base with it.
 */
using System.Collections.Generic;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class ProductClassAttributeValuesSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductClassAttributeValueSyncInfo, scSoapApiProductClassAttributeValueSyncInfoResult, scSoapApiProductClassAttributeValueOperation, scSoapApiProductClassAttributeValueOperationResult>
    {
        #region Constructor

        /// <summary>
        /// The adapter is stored in the base class's ObviZaAdapter property; nothing else is set up
        /// here.
        /// </summary>
        public ProductClassAttributeValuesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        #endregion

        #region Synchronization

        /// <summary>
        /// Builds one sync info entry per value in the catalog, in collection order, pairing the
        /// entity Id as sync id with its GetHashCode result. An empty collection yields an empty
        /// array, not null.
        /// </summary>
        public override scSoapApiProductClassAttributeValueSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var productClassAttributeValuesSyncInfo = new List<scSoapApiProductClassAttributeValueSyncInfo>();

            foreach (var productclassAttributeValue in catalog.ProductClassAttributeValues)
            {
                productClassAttributeValuesSyncInfo.Add(new scSoapApiProductClassAttributeValueSyncInfo
                                                            {
                                                                ProductClassAttributeValueSyncId = productclassAttributeValue.Id,
                                                                HashCode = productclassAttributeValue.GetHashCode()
                                                            });
            }

            return productClassAttributeValuesSyncInfo.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiProductClassAttributeValueSyncInfoResult[] response)
        {
            // A null or empty response leaves the catalog untouched.
            if (response == null || response.Length == 0)
            {
                return;
            }

            // Each result is applied on its own, with its sync id, server-side id, operation and
            // hash code; how they update the entity is left to the base ApplySyncResponse.
            foreach (scSoapApiProductClassAttributeValueSyncInfoResult productClassAttributeValueResult in response)
            {
                ApplySyncResponse(catalog.ProductClassAttributeValues, productClassAttributeValueResult.ProductClassAttributeValueSyncId, productClassAttributeValueResult.ProductClassAttributeValueId, productClassAttributeValueResult.Operation, productClassAttributeValueResult.HashCode);
            }
        }

        #endregion

        #region Modification

        /// <summary>
        /// Only entities in NotSynchronized are considered, and those for which
        /// CreateModifyOperation returns null are dropped, so the array can be shorter than that
        /// set, or empty.
        /// </summary>
        public override scSoapApiProductClassAttributeValueOperation[] CreateModifyOperations(Catalog catalog)
        {
            var productClassAttributeValueOperations = new List<scSoapApiProductClassAttributeValueOperation>();

            foreach (var productClassAttributeValue in catalog.ProductClassAttributeValues.NotSynchronized)
            {
                var productClassAttributeValueOperation = CreateModifyOperation(catalog, productClassAttributeValue);
                if (productClassAttributeValueOperation != null)
                {
                    productClassAttributeValueOperations.Add(productClassAttributeValueOperation);
                }
            }

            return productClassAttributeValueOperations.ToArray();
        }

        /// <summary>
        /// Uses the same null-or-empty guard as ApplySyncResults; each result's status code and
        /// message go to the base ApplyModifyResponse along with its ids and operation.
        /// </summary>
        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductClassAttributeValueOperationResult[] response)
        {
            if (response == null || response.Length == 0)
            {
                return;
            }

            foreach (scSoapApiProductClassAttributeValueOperationResult productClassAttributeValueOperationResult in response)
            {
                ApplyModifyResponse(catalog.ProductClassAttributeValues, productClassAttributeValueOperationResult.ProductClassAttributeValueSyncId,
                    productClassAttributeValueOperationResult.ProductClassAttributeValueId, productClassAttributeValueOperationResult.Operation,
                    productClassAttributeValueOperationResult.OperationStatusCode, productClassAttributeValueOperationResult.OperationStatusMessage);
            }
        }

        /// <summary>
        /// Builds the outgoing operation for one value, or returns null when the base reports no
        /// operation type for it. It is virtual, so a subclass can change the payload.
        /// </summary>
        protected virtual scSoapApiProductClassAttributeValueOperation CreateModifyOperation(Catalog catalog,
            ProductClassAttributeValue productClassAttributeValue)
        {
            scSoapApiOperationType? operationTypeNullable = GetEntityModifyOperationType(productClassAttributeValue);
            if (operationTypeNullable == null)
            {
                return null;
            }

            // The sync info inside the payload repeats the Id and hash code sent in
            // CreateSyncInfo. A value with no server id gets 0 with the Specified flag false, so
            // the 0 is marked as not set; for example, ObviZaId 42 gives 42 and true.
            scSoapApiProductClassAttributeValueOperation productClassAttributeValueOperation = new scSoapApiProductClassAttributeValueOperation
                                                                                                   {
                                                                                                       ProductClassAttributeValue = new scSoapApiProductClassAttributeValue
                                                                                                                                       {
                                                                                                                                           ProductClassAttributeValueId = productClassAttributeValue.ObviZaId ?? 0,
                                                                                                                                           ProductClassAttributeValueIdSpecified = productClassAttributeValue.ObviZaId != null,

                                                                                                                                           ProductClassAttributeValueSyncInfo = new scSoapApiProductClassAttributeValueSyncInfo
                                                                                                                                                                                    {
                                                                                                                                                                                        ProductClassAttributeValueSyncId = productClassAttributeValue.Id,
                                                                                                                                                                                        HashCode = productClassAttributeValue.GetHashCode()
                                                                                                                                                                                    }
                                                                                                                                       },


                                                                                                       Operation = operationTypeNullable.Value
                                                                                                   };

            // Only inserts and updates carry the data fields; any other operation type sends just
            // the ids and sync info built above.
            if (operationTypeNullable == scSoapApiOperationType.INSERT || operationTypeNullable == scSoapApiOperationType.UPDATE)
            {
                // The parent attribute is referenced by its local id through the key's Item, not
                // by a server id.
                productClassAttributeValueOperation.ProductClassAttributeValue.ProductClassAttributeKey = new scSoapApiProductClassAttributeKey { Item = productClassAttributeValue.ProductClassAttributeId };
                productClassAttributeValueOperation.ProductClassAttributeValue.ProductClassAttributeValueML = ConvertToMultilanguageText(productClassAttributeValue.DisplayText);

                // SortIndex follows the same Specified pattern: null leaves the sort unset and the
                // flag false, while 3 sets the flag and sets the sort to 3.
                productClassAttributeValueOperation.ProductClassAttributeValue.ProductClassAttributeValueSortSpecified = productClassAttributeValue.SortIndex != null;
                if (productClassAttributeValueOperation.ProductClassAttributeValue.ProductClassAttributeValueSortSpecified)
                {
                    productClassAttributeValueOperation.ProductClassAttributeValue.ProductClassAttributeValueSort = productClassAttributeValue.SortIndex.Value;
                }

                // Custom data is copied as is, null included.
                productClassAttributeValueOperation.ProductClassAttributeValue.ProductClassAttributeValueCustomData = productClassAttributeValue.CustomData;
            }

            return productClassAttributeValueOperation;
        }

        #endregion
    }
}
