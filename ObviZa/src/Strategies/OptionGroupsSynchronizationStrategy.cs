/*
 * Builds the option-group part of a catalog synchronization with the remote SOAP service on top of
 * the generic base strategy. CreateSyncInfo sends each group's Id and hash, and ApplySyncResults
 * passes each returned item, with the catalog's groups, to the base ApplySyncResponse.
 * CreateModifyOperations turns the groups picked by ForSynchronization into insert, update or
 * other operations. ApplyModifyResults hands each operation's status code and message back to the
 * base ApplyModifyResponse. Both apply methods read the result arrays of the matching create step.
 */
using System;
using System.Collections.Generic;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class OptionGroupsSynchronizationStrategy : SynchronizationStrategy<scSoapApiOptionGroupSyncInfo, scSoapApiOptionGroupSyncInfoResult, scSoapApiOptionGroupOperation, scSoapApiOptionGroupOperationResult>
    {
        public OptionGroupsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            this.ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiOptionGroupSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            List<scSoapApiOptionGroupSyncInfo> syncInfos = new List<scSoapApiOptionGroupSyncInfo>();

            // One entry per group in the catalog, with no filtering, so the service gets the full
            // set of local ids and hashes.
            foreach (var optionGroup in catalog.OptionGroups)
            {
                syncInfos.Add(new scSoapApiOptionGroupSyncInfo()
                {
                    OptionGroupSyncId = optionGroup.Id,
                    HashCode = optionGroup.GetHashCode()
                });
            }

            return syncInfos.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiOptionGroupSyncInfoResult[] response)
        {
            // A null or empty response returns at once and leaves the catalog unchanged.
            if (response == null || response.Length == 0)
                return;

            foreach (var item in response)
            {
                this.ApplySyncResponse(catalog.OptionGroups, item.OptionGroupSyncId, item.OptionGroupId, item.Operation, item.HashCode);
            }
        }

        public override scSoapApiOptionGroupOperation[] CreateModifyOperations(Catalog catalog)
        {
            List<scSoapApiOptionGroupOperation> operations = new List<scSoapApiOptionGroupOperation>();

            foreach (OptionGroup optionGroup in catalog.OptionGroups.ForSynchronization())
            {
                scSoapApiOptionGroupOperation operation = this.CreateModifyOperation(catalog, optionGroup);
                // A null operation means the base class found no operation type for this group, so
                // it is left out of the batch.
                if (operation != null)
                    operations.Add(operation);
            }

            return operations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiOptionGroupOperationResult[] response)
        {
            // As with sync results, a null or empty response changes nothing.
            if (response == null || response.Length == 0)
                return;

            foreach (var item in response)
            {
                this.ApplyModifyResponse(catalog.OptionGroups, item.OptionGroupSyncId, item.OptionGroupId, item.Operation, item.OperationStatusCode, item.OperationStatusMessage);
            }
        }

        protected virtual scSoapApiOptionGroupOperation CreateModifyOperation(Catalog catalog, OptionGroup optionGroup)
        {
            var operationType = this.GetEntityModifyOperationType(optionGroup);
            if (!operationType.HasValue)
                return null;

            var operation = new scSoapApiOptionGroupOperation()
            {
                OptionGroup = new scSoapApiOptionGroup()
                {
                    OptionGroupId = optionGroup.ObviZaId ?? 0,
                    OptionGroupIdSpecified = optionGroup.ObviZaId.HasValue,
                    OptionGroupSyncInfo = new scSoapApiOptionGroupSyncInfo()
                    {
                        OptionGroupSyncId = optionGroup.Id,
                        HashCode = optionGroup.GetHashCode()
                    }
                },
                Operation = operationType.Value
            };

            // Name, type and custom data are filled only for inserts and updates. Any other
            // operation type sends only the id and sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                operation.OptionGroup.OptionGroupName = this.ConvertToMultilanguageText(optionGroup.Name);

                // The Specified flag must be set, or the type value is left out of the request.
                operation.OptionGroup.OptionGroupTypeSpecified = true;
                operation.OptionGroup.OptionGroupType = this.ToOptionGroupType(optionGroup.Type);

                operation.OptionGroup.OptionGroupCustomData = optionGroup.CustomData;
            }

            return operation;
        }

        private scSoapApiOptionGroupType ToOptionGroupType(OptionGroupType value)
        {
            switch (value)
            {
                case OptionGroupType.PriceModifier:
                    return scSoapApiOptionGroupType.PRICE_MODIFIER;
                case OptionGroupType.UserImage:
                    return scSoapApiOptionGroupType.USER_IMAGE;
                case OptionGroupType.UserText:
                    return scSoapApiOptionGroupType.USER_TEXT;
                case OptionGroupType.Variant:
                    return scSoapApiOptionGroupType.VARIANT;
                default:
                    // Any unmapped enum value throws. The exception leaves CreateModifyOperations,
                    // so no operations are returned for the whole batch.
                    throw new NotSupportedException("Not supported OptionGroupType: " + value);
            }
        }
    }
}
