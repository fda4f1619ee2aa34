/*
 * Sends the catalog's product attribute values to the web service as SOAP records and writes the
 * service's replies back into them. The sync pair, CreateSyncInfo and ApplySyncResults, trades
 * local Ids and hashes for service ids and operations. The modify pair, CreateModifyOperations and
 * ApplyModifyResults, sends change requests and records their status codes. Each value links a
 * product, an attribute and an optional attribute option. Each value carries both a plain and a
 * multilanguage text.
 */
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// Maps product attribute values onto the shop web service the same way as manufacturers: hash comparison
    /// first, then insert, update or delete requests, then recording returned ids and statuses.
    /// </summary>
    public class ProductAttributeValuesSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductAttributeValueSyncInfo,
                                                                        scSoapApiProductAttributeValueSyncInfoResult,
                                                                        scSoapApiProductAttributeValueOperation,
                                                                        scSoapApiProductAttributeValueOperationResult>
    {
        /// <summary>
        /// Assigns the adapter to the inherited ObviZaAdapter member as passed.
        /// </summary>
        public ProductAttributeValuesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiProductAttributeValueSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            // Produces one record per attribute value from its local Id and GetHashCode(). An
            // empty collection gives an empty array.
            return catalog.ProductAttributeValues.Select(e => new scSoapApiProductAttributeValueSyncInfo { ProductAttributeValueSyncId = e.Id, HashCode = e.GetHashCode() }).ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiProductAttributeValueSyncInfoResult[] response)
        {
            // Returns without changes for a null or empty response.
            if (response == null || response.Length == 0)
                return;

            // Each returned ProductAttributeValueSyncId points back to the local entity whose Id
            // was sent, and ApplySyncResponse receives the service id, operation and hash for it.
            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.ProductAttributeValues, responseEntity.ProductAttributeValueSyncId, responseEntity.ProductAttributeValueId, responseEntity.Operation, responseEntity.HashCode);
        }

        public override scSoapApiProductAttributeValueOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiProductAttributeValueOperation>();
            // The batch holds requests only for values passed by ForSynchronization and given a
            // non-null operation, so it may be empty.
            foreach (var entity in catalog.ProductAttributeValues.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, entity);
                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }
            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductAttributeValueOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            // Routes each operation's status code and message back by sync id.
            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.ProductAttributeValues, responseEntity.ProductAttributeValueSyncId, responseEntity.ProductAttributeValueId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        protected virtual scSoapApiProductAttributeValueOperation CreateModifyOperation(Catalog catalog, ProductAttributeValue productAttributeValue)
        {
            // When no operation type is returned the value needs no request and null is returned.
            var operationType = GetEntityModifyOperationType(productAttributeValue);
            if (!operationType.HasValue)
                return null;

            // The service id is 0 with ProductAttributeValueIdSpecified false when ObviZaId is
            // null. The sync info matches what CreateSyncInfo sent.
            var operation = new scSoapApiProductAttributeValueOperation
            {
                ProductAttributeValue = new scSoapApiProductAttributeValue
                {
                    ProductAttributeValueId = productAttributeValue.ObviZaId ?? 0,
                    ProductAttributeValueIdSpecified = productAttributeValue.ObviZaId != null,
                    ProductAttributeValueSyncInfo = new scSoapApiProductAttributeValueSyncInfo { ProductAttributeValueSyncId = productAttributeValue.Id, HashCode = productAttributeValue.GetHashCode() }
                },
                Operation = operationType.Value
            };

            // Inserts and updates carry the product, attribute and value fields. Other operations
            // carry only the id and sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                var soap = operation.ProductAttributeValue;
                soap.ProductKey = new scSoapApiProductKey { Item = productAttributeValue.ProductId };
                soap.AttributeKey = new scSoapApiAttributeKey { Item = productAttributeValue.AttributeId };
                // The option key is set only for a non-empty AttributeOptionId. With null or ""
                // the field stays unassigned, so the value is sent without an option.
                if (!string.IsNullOrEmpty(productAttributeValue.AttributeOptionId)) soap.AttributeOptionKey = new scSoapApiAttributeOptionKey { Item = productAttributeValue.AttributeOptionId };
                // The plain Value and the converted LocalizableValue are both sent, each
                // independently of the other.
                soap.ProductAttributeValueText = productAttributeValue.Value;
                soap.ProductAttributeValueMultilanguageText = ConvertToMultilanguageText(productAttributeValue.LocalizableValue);
                soap.ProductAttributeValueCustomData = productAttributeValue.CustomData;
            }

            return operation;
        }
    }
}
