/*
 * Converts the catalog's attribute intervals into the web service's SOAP records and feeds the
 * service's answers back into the same collection. CreateSyncInfo and ApplySyncResults handle the
 * exchange of ids and hashes. CreateModifyOperations and ApplyModifyResults handle the change
 * requests that CreateModifyOperation builds. Both directions key each interval by its local Id,
 * sent as AttributeIntervalSyncId. The Apply methods pass the service's id, operation and status
 * for that key to inherited helpers that work on catalog.AttributeIntervals.
 */
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// Maps attribute intervals onto the shop web service the same way as manufacturers: hash comparison
    /// first, then insert, update or delete requests, then recording returned ids and statuses.
    /// </summary>
    public class AttributeIntervalsSynchronizationStrategy : SynchronizationStrategy<scSoapApiAttributeIntervalSyncInfo,
                                                                        scSoapApiAttributeIntervalSyncInfoResult,
                                                                        scSoapApiAttributeIntervalOperation,
                                                                        scSoapApiAttributeIntervalOperationResult>
    {
        /// <summary>
        /// Stores the adapter in the inherited ObviZaAdapter member without checking it.
        /// </summary>
        public AttributeIntervalsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        /// <summary>
        /// Builds one record per interval, pairing its local Id with GetHashCode(). An empty
        /// collection gives an empty array.
        /// </summary>
        public override scSoapApiAttributeIntervalSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            return catalog.AttributeIntervals.Select(e => new scSoapApiAttributeIntervalSyncInfo { AttributeIntervalSyncId = e.Id, HashCode = e.GetHashCode() }).ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiAttributeIntervalSyncInfoResult[] response)
        {
            // A null or empty response returns at once and leaves every interval untouched.
            if (response == null || response.Length == 0)
                return;

            // Each result goes to ApplySyncResponse with the service's id, operation and hash, and
            // is matched back through the sync id that CreateSyncInfo sent.
            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.AttributeIntervals, responseEntity.AttributeIntervalSyncId, responseEntity.AttributeIntervalId, responseEntity.Operation, responseEntity.HashCode);
        }

        public override scSoapApiAttributeIntervalOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiAttributeIntervalOperation>();
            // Only intervals yielded by ForSynchronization are considered. Any for which
            // CreateModifyOperation returns null are dropped, so the array can be shorter than the
            // collection or empty.
            foreach (var entity in catalog.AttributeIntervals.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, entity);
                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }
            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiAttributeIntervalOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            // Each result carries the status code and message of one requested operation, matched
            // by AttributeIntervalSyncId.
            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.AttributeIntervals, responseEntity.AttributeIntervalSyncId, responseEntity.AttributeIntervalId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        protected virtual scSoapApiAttributeIntervalOperation CreateModifyOperation(Catalog catalog, AttributeInterval attributeInterval)
        {
            // No operation type means this interval needs no request, so null is returned for
            // CreateModifyOperations to skip.
            var operationType = GetEntityModifyOperationType(attributeInterval);
            if (!operationType.HasValue)
                return null;

            // Every request carries the service id and the same Id and hash pair as
            // CreateSyncInfo. A null ObviZaId goes out as 0 with AttributeIntervalIdSpecified
            // false.
            var operation = new scSoapApiAttributeIntervalOperation
            {
                AttributeInterval = new scSoapApiAttributeInterval
                {
                    AttributeIntervalId = attributeInterval.ObviZaId ?? 0,
                    AttributeIntervalIdSpecified = attributeInterval.ObviZaId != null,
                    AttributeIntervalSyncInfo = new scSoapApiAttributeIntervalSyncInfo { AttributeIntervalSyncId = attributeInterval.Id, HashCode = attributeInterval.GetHashCode() }
                },
                Operation = operationType.Value
            };

            // Only inserts and updates carry data fields. Any other operation type sends just the
            // id and sync info set above.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                var soap = operation.AttributeInterval;
                soap.AttributeKey = new scSoapApiAttributeKey { Item = attributeInterval.AttributeId };
                soap.AttributeIntervalName = ConvertToMultilanguageText(attributeInterval.Name);
                // The assignment inside the condition both sets the Specified flag and tests it.
                // From = 5 gives the flag true and AttributeIntervalFrom 5. A null From gives
                // false and leaves AttributeIntervalFrom unassigned. To and SortIndex follow the
                // same pattern.
                if (soap.AttributeIntervalFromSpecified = attributeInterval.From != null) soap.AttributeIntervalFrom = attributeInterval.From.Value;
                if (soap.AttributeIntervalToSpecified = attributeInterval.To != null) soap.AttributeIntervalTo = attributeInterval.To.Value;
                if (soap.AttributeIntervalSortSpecified = attributeInterval.SortIndex != null) soap.AttributeIntervalSort = attributeInterval.SortIndex.Value;
                soap.AttributeIntervalCustomData = attributeInterval.CustomData;
            }

            return operation;
        }
    }
}
