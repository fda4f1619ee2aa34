/*
 * Maps the catalog's local option groups to and from the ObviZa SOAP types in two rounds. In the
 * first, each group's Id and hash code are sent as sync info and the per-group results are handed
 * to ApplySyncResponse. In the second, modify operations are built for the groups returned by
 * ForSynchronization, and their results go to ApplyModifyResponse. The base class decides which
 * operation, if any, each group needs; this class only copies fields and converts the group type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class LocalOptionGroupsSynchronizationStrategy : SynchronizationStrategy<scSoapApiLocalOptionGroupSyncInfo, scSoapApiLocalOptionGroupSyncInfoResult, scSoapApiLocalOptionGroupOperation, scSoapApiLocalOptionGroupOperationResult>
    {
        public LocalOptionGroupsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            // The adapter is kept on the base class property; this class adds no fields of its
            // own, so each method works only from the catalog and response it is given.
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiLocalOptionGroupSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var result = new List<scSoapApiLocalOptionGroupSyncInfo>();

            foreach (var localOptionGroup in catalog.LocalOptionGroups)
            {
                // This is the same Id and hash that CreateModifyOperation puts into each
                // operation's sync info, so both rounds describe a group the same way.
                result.Add(new scSoapApiLocalOptionGroupSyncInfo { LocalOptionGroupSyncId = localOptionGroup.Id, HashCode = localOptionGroup.GetHashCode() });
            }

            return result.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiLocalOptionGroupSyncInfoResult[] response)
        {
            // A null or empty response has nothing to apply, and the catalog is left unchanged.
            if (response == null || response.Length == 0) return;

            foreach (var responseItem in response)
            {
                // The sync id is the group's own Id as sent in CreateSyncInfo; it goes to the base
                // helper with the server id, operation, hash and the whole group collection.
                ApplySyncResponse(catalog.LocalOptionGroups, responseItem.LocalOptionGroupSyncId, responseItem.LocalOptionGroupId, responseItem.Operation, responseItem.HashCode);
            }
        }

        public override scSoapApiLocalOptionGroupOperation[] CreateModifyOperations(Catalog catalog)
        {
            var result = new List<scSoapApiLocalOptionGroupOperation>();

            foreach (var localOptionGroup in catalog.LocalOptionGroups.ForSynchronization())
            {
                var operation = CreateModifyOperation(catalog, localOptionGroup);

                // A null operation means the base class found nothing to do for that group, so the
                // returned array can be shorter than the candidate list, or empty.
                if (operation != null) result.Add(operation);
            }

            return result.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiLocalOptionGroupOperationResult[] response)
        {
            if (response == null || response.Length == 0) return;

            foreach (var responseItem in response)
            {
                // Besides the ids and operation, each result's status code and message are passed
                // on so the base helper can act on the outcome for that group.
                ApplyModifyResponse(catalog.LocalOptionGroups, responseItem.LocalOptionGroupSyncId, responseItem.LocalOptionGroupId, responseItem.Operation, responseItem.OperationStatusCode, responseItem.OperationStatusMessage);
            }
        }

        protected virtual scSoapApiLocalOptionGroupOperation CreateModifyOperation(Catalog catalog, LocalOptionGroup localOptionGroup)
        {
            scSoapApiOperationType? operationType = GetEntityModifyOperationType(localOptionGroup);

            // No operation type means no change for this group; the caller drops the null.
            if (!operationType.HasValue) return null;

            // Every operation carries the ObviZa id and sync info. A group with no ObviZa id sends
            // 0 with LocalOptionGroupIdSpecified false, so the 0 is flagged as absent; ObviZaId 42
            // sends 42 with the flag true.
            var result = new scSoapApiLocalOptionGroupOperation
            {
                Operation = operationType.Value,
                LocalOptionGroup = new scSoapApiLocalOptionGroup
                {
                    LocalOptionGroupId = localOptionGroup.ObviZaId ?? 0,
                    LocalOptionGroupIdSpecified = localOptionGroup.ObviZaId.HasValue,
                    LocalOptionGroupSyncInfo = new scSoapApiLocalOptionGroupSyncInfo { LocalOptionGroupSyncId = localOptionGroup.Id, HashCode = localOptionGroup.GetHashCode() }
                }
            };

            // Only INSERT and UPDATE send the group's content; any other operation type carries
            // just the id and sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                result.LocalOptionGroup.LocalOptionGroupName = ConvertToMultilanguageText(localOptionGroup.Name);
                // The group's ProductId becomes the product key item, which ties the group to its
                // product.
                result.LocalOptionGroup.ProductKey = new scSoapApiProductKey { Item = localOptionGroup.ProductId };
                // Optional values travel with a Specified flag: a null Type sets the flag false
                // and leaves LocalOptionGroupType at its default, so that default is not read as a
                // real type. SortIndex follows the same rule below.
                result.LocalOptionGroup.LocalOptionGroupTypeSpecified = localOptionGroup.Type.HasValue;
                if (localOptionGroup.Type.HasValue) result.LocalOptionGroup.LocalOptionGroupType = ConvertToLocalOptionGroupType(localOptionGroup.Type.Value);
                result.LocalOptionGroup.LocalOptionGroupSortSpecified = localOptionGroup.SortIndex.HasValue;
                if (localOptionGroup.SortIndex.HasValue) result.LocalOptionGroup.LocalOptionGroupSort = localOptionGroup.SortIndex.Value;
                result.LocalOptionGroup.LocalOptionGroupCustomData = localOptionGroup.CustomData;
            }

            return result;
        }

        /// <summary>
        /// Maps each of the four known group types to its SOAP value; any other value throws
        /// NotSupportedException, which leaves CreateModifyOperations without a result for any
        /// group.
        /// </summary>
        protected scSoapApiLocalOptionGroupType ConvertToLocalOptionGroupType(OptionGroupType value)
        {
            switch (value)
            {
                case OptionGroupType.PriceModifier:
                    return scSoapApiLocalOptionGroupType.PRICE_MODIFIER;
                case OptionGroupType.UserImage:
                    return scSoapApiLocalOptionGroupType.USER_IMAGE;
                case OptionGroupType.UserText:
                    return scSoapApiLocalOptionGroupType.USER_TEXT;
                case OptionGroupType.Variant:
                    return scSoapApiLocalOptionGroupType.VARIANT;
                default:
                    throw new NotSupportedException("Not supported LocalOptionGroupType: " + value);
            }
        }
    }
}
