/*
 * Does the same two-step synchronization as the bundle strategy, for the catalog's customer
 * groups. Sync info lists every group's Id and hash, and the returned verdicts go through the base
 * ApplySyncResponse to set states. Groups whose state maps to an operation become INSERT, UPDATE
 * or DELETE operations, which carry a multilanguage name and an optional sort index. The operation
 * results are written back through ApplyModifyResponse. The CustomerGroups list is read and
 * changed at every step.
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
    /// The type arguments tie the base strategy to the customer-group SOAP classes, so the base
    /// helpers work on EntityList of CustomerGroup.
    /// </summary>
    public class CustomerGroupsSynchronizationStrategy : SynchronizationStrategy<scSoapApiCustomerGroupSyncInfo, scSoapApiCustomerGroupSyncInfoResult, scSoapApiCustomerGroupOperation, scSoapApiCustomerGroupOperationResult>
    {
        /// <summary>
        /// No flag is set here, so the base defaults of false govern how DELETE and UPDATE verdicts
        /// are applied.
        /// </summary>
        public CustomerGroupsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiCustomerGroupSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            List<scSoapApiCustomerGroupSyncInfo> res = new List<scSoapApiCustomerGroupSyncInfo>();

            // Each group is listed regardless of state, keyed by its local Id so that the verdicts
            // can be matched back by ApplySyncResponse.
            foreach (CustomerGroup customerGroup in catalog.CustomerGroups)
                res.Add(new scSoapApiCustomerGroupSyncInfo() { CustomerGroupSyncId = customerGroup.Id, HashCode = customerGroup.GetHashCode() });

            return res.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiCustomerGroupSyncInfoResult[] response)
        {
            // With no verdicts nothing changes, and the next step finds the states as they were
            // before.
            if (response == null || response.Length == 0)
                return;

            foreach (scSoapApiCustomerGroupSyncInfoResult customerGroup in response)
                ApplySyncResponse(catalog.CustomerGroups, customerGroup.CustomerGroupSyncId, customerGroup.CustomerGroupId, customerGroup.Operation, customerGroup.HashCode);
        }

        public override scSoapApiCustomerGroupOperation[] CreateModifyOperations(Catalog catalog)
        {
            List<scSoapApiCustomerGroupOperation> res = new List<scSoapApiCustomerGroupOperation>();

            foreach (CustomerGroup customerGroup in catalog.CustomerGroups.ForSynchronization())
            {
                scSoapApiCustomerGroupOperation operation = CreateModifyOperation(catalog, customerGroup);
                // A null result means the group's state needs no call, for example a state that
                // already carries the Synchronized flag.
                if (operation != null)
                    res.Add(operation);
            }

            return res.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiCustomerGroupOperationResult[] response)
        {
            // Each result is looked up first by local Id and then by ObviZa id inside
            // ApplyModifyResponse.
            if (response == null || response.Length == 0)
                return;

            foreach (scSoapApiCustomerGroupOperationResult customerGroup in response)
                ApplyModifyResponse(catalog.CustomerGroups, customerGroup.CustomerGroupSyncId, customerGroup.CustomerGroupId, customerGroup.Operation, customerGroup.OperationStatusCode, customerGroup.OperationStatusMessage);
        }

        /// <summary>
        /// The operation type comes from the group's current state, and the name, sort and custom
        /// data are sent only for INSERT and UPDATE.
        /// </summary>
        protected virtual scSoapApiCustomerGroupOperation CreateModifyOperation(Catalog catalog, CustomerGroup customerGroup)
        {
            scSoapApiOperationType? operationType = GetEntityModifyOperationType(customerGroup);
            if (!operationType.HasValue)
                return null;

            // A ObviZaId is sent only when one is known. Without it the id is 0 and flagged
            // unspecified, so the SOAP serializer leaves it out of the message.
            scSoapApiCustomerGroupOperation customerGroupOperation = new scSoapApiCustomerGroupOperation()
            {
                Operation = operationType.Value,
                CustomerGroup = new scSoapApiCustomerGroup()
                {
                    CustomerGroupId = customerGroup.ObviZaId ?? default(int),
                    CustomerGroupIdSpecified = customerGroup.ObviZaId.HasValue,
                    CustomerGroupSyncInfo = new scSoapApiCustomerGroupSyncInfo()
                    {
                        CustomerGroupSyncId = customerGroup.Id,
                        HashCode = customerGroup.GetHashCode()
                    }
                }
            };
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                // A null name gives a null array, and a name with no entries gives an empty array.
                customerGroupOperation.CustomerGroup.CustomerGroupName = ConvertToMultilanguageText(customerGroup.Name);
                // The Specified flag is set inside the condition, so the sort index is cast and
                // sent only when it is non-null.
                if (customerGroupOperation.CustomerGroup.CustomerGroupSortSpecified = (customerGroup.SortIndex != null))
                    customerGroupOperation.CustomerGroup.CustomerGroupSort = (int)customerGroup.SortIndex;
                customerGroupOperation.CustomerGroup.CustomerGroupCustomData = customerGroup.CustomData;
            }

            return customerGroupOperation;
        }
    }
}
