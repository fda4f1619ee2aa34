/*
 * Maps the catalog's attribute options to SOAP records for the web service and applies the
 * service's replies back to them. CreateSyncInfo sends each option's local Id and hash, and
 * ApplySyncResults hands back the service id, operation and hash for each returned sync id.
 * CreateModifyOperations collects a request from CreateModifyOperation for each option that needs
 * one. ApplyModifyResults records the per-operation status through the inherited
 * ApplyModifyResponse.
 */
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// Maps attribute options onto the shop web service the same way as manufacturers: hash comparison
    /// first, then insert, update or delete requests, then recording returned ids and statuses.
    /// </summary>
    public class AttributeOptionsSynchronizationStrategy : SynchronizationStrategy<scSoapApiAttributeOptionSyncInfo,
                                                                        scSoapApiAttributeOptionSyncInfoResult,
                                                                        scSoapApiAttributeOptionOperation,
                                                                        scSoapApiAttributeOptionOperationResult>
    {
        /// <summary>
        /// Keeps the adapter in the inherited ObviZaAdapter member. No check is made on the
        /// argument.
        /// </summary>
        public AttributeOptionsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiAttributeOptionSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            // Emits one sync record per option with AttributeOptionSyncId set to the local Id. No
            // options means an empty array.
            return catalog.AttributeOptions.Select(e => new scSoapApiAttributeOptionSyncInfo { AttributeOptionSyncId = e.Id, HashCode = e.GetHashCode() }).ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiAttributeOptionSyncInfoResult[] response)
        {
            // Nothing to apply when the service returns null or no items.
            if (response == null || response.Length == 0)
                return;

            // The sync id in each result identifies which local option ApplySyncResponse updates.
            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.AttributeOptions, responseEntity.AttributeOptionSyncId, responseEntity.AttributeOptionId, responseEntity.Operation, responseEntity.HashCode);
        }

        public override scSoapApiAttributeOptionOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiAttributeOptionOperation>();
            // ForSynchronization narrows the options first, and a null from CreateModifyOperation
            // leaves an option out of the batch.
            foreach (var entity in catalog.AttributeOptions.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, entity);
                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }
            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiAttributeOptionOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            // Status code and message are passed along unchanged with the returned service id and
            // operation.
            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.AttributeOptions, responseEntity.AttributeOptionSyncId, responseEntity.AttributeOptionId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        protected virtual scSoapApiAttributeOptionOperation CreateModifyOperation(Catalog catalog, AttributeOption attributeOption)
        {
            // A missing operation type yields null, which the caller filters out.
            var operationType = GetEntityModifyOperationType(attributeOption);
            if (!operationType.HasValue)
                return null;

            // A null ObviZaId is sent as 0 with AttributeOptionIdSpecified false. The sync info
            // repeats the Id and hash used in CreateSyncInfo.
            var operation = new scSoapApiAttributeOptionOperation
            {
                AttributeOption = new scSoapApiAttributeOption
                {
                    AttributeOptionId = attributeOption.ObviZaId ?? 0,
                    AttributeOptionIdSpecified = attributeOption.ObviZaId != null,
                    AttributeOptionSyncInfo = new scSoapApiAttributeOptionSyncInfo { AttributeOptionSyncId = attributeOption.Id, HashCode = attributeOption.GetHashCode() }
                },
                Operation = operationType.Value
            };

            // Data fields are filled only for INSERT and UPDATE. Other operations carry only the
            // key fields above.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                var soap = operation.AttributeOption;
                soap.AttributeKey = new scSoapApiAttributeKey { Item = attributeOption.AttributeId };
                soap.AttributeOptionDisplayText = ConvertToMultilanguageText(attributeOption.DisplayText);
                // SortIndex 3 sets AttributeOptionSortSpecified true and AttributeOptionSort 3. A
                // null SortIndex sets the flag false and skips the value.
                if (soap.AttributeOptionSortSpecified = attributeOption.SortIndex != null) soap.AttributeOptionSort = attributeOption.SortIndex.Value;
                soap.AttributeOptionCustomData = attributeOption.CustomData;
            }

            return operation;
        }
    }
}
