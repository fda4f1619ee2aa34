/*
 * Maps the catalog's options to and from the ObviZa SOAP types in two rounds. In the first, each
 * option's Id and hash code are sent as sync info and the per-option results are handed to
 * ApplySyncResponse. In the second, modify operations are built for the options returned by
 * ForSynchronization, and their results go to ApplyModifyResponse. The base class decides which
 * operation each option needs; this class copies fields, links each option to its option group and
 * converts the price modifier type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class OptionsSynchronizationStrategy : SynchronizationStrategy<scSoapApiOptionSyncInfo, scSoapApiOptionSyncInfoResult, scSoapApiOptionOperation, scSoapApiOptionOperationResult>
    {
        public OptionsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            // The adapter is kept on the base class property; this class adds no fields of its
            // own.
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiOptionSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var result = new List<scSoapApiOptionSyncInfo>();

            foreach (var option in catalog.Options)
            {
                // The same Id and hash are put into each operation's sync info in
                // CreateModifyOperation, so both rounds describe an option the same way.
                result.Add(new scSoapApiOptionSyncInfo { OptionSyncId = option.Id, HashCode = option.GetHashCode() });
            }

            return result.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiOptionSyncInfoResult[] response)
        {
            // A null or empty response has nothing to apply, and the catalog is left unchanged.
            if (response == null || response.Length == 0) return;

            foreach (var responseItem in response)
            {
                // The sync id is the option's own Id as sent in CreateSyncInfo; it goes to the
                // base helper with the server id, operation, hash and the whole option collection.
                ApplySyncResponse(catalog.Options, responseItem.OptionSyncId, responseItem.OptionId, responseItem.Operation, responseItem.HashCode);
            }
        }

        public override scSoapApiOptionOperation[] CreateModifyOperations(Catalog catalog)
        {
            var result = new List<scSoapApiOptionOperation>();

            foreach (var option in catalog.Options.ForSynchronization())
            {
                var operation = CreateModifyOperation(catalog, option);

                // Options for which the base class found nothing to do yield null and are left
                // out, so the array may be empty.
                if (operation != null) result.Add(operation);
            }

            return result.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiOptionOperationResult[] response)
        {
            if (response == null || response.Length == 0) return;

            foreach (var responseItem in response)
            {
                // Each result's status code and message go to the base helper along with the
                // option's Id and server id.
                ApplyModifyResponse(catalog.Options, responseItem.OptionSyncId, responseItem.OptionId, responseItem.Operation, responseItem.OperationStatusCode, responseItem.OperationStatusMessage);
            }
        }

        protected virtual scSoapApiOptionOperation CreateModifyOperation(Catalog catalog, Option option)
        {
            scSoapApiOperationType? operationType = GetEntityModifyOperationType(option);

            // No operation type means no change for this option; the caller drops the null.
            if (!operationType.HasValue) return null;

            // An option with no ObviZa id sends OptionId 0 with OptionIdSpecified false, so the 0
            // is flagged as absent; ObviZaId 7 sends 7 with the flag true.
            var result = new scSoapApiOptionOperation
            {
                Operation = operationType.Value,
                Option = new scSoapApiOption
                {
                    OptionId = option.ObviZaId ?? 0,
                    OptionIdSpecified = option.ObviZaId.HasValue,
                    OptionSyncInfo = new scSoapApiOptionSyncInfo { OptionSyncId = option.Id, HashCode = option.GetHashCode() }
                }
            };

            // Only INSERT and UPDATE send the option's content; any other operation type carries
            // just the id and sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                result.Option.OptionName = ConvertToMultilanguageText(option.Name);
                // OptionGroupId becomes the option group key item, which places the option in its
                // group.
                result.Option.OptionGroupKey = new scSoapApiOptionGroupKey { Item = option.OptionGroupId };
                // Each nullable value sets its Specified flag from HasValue and is copied only
                // when present; for example, a null IsRequired leaves OptionRequired false with
                // OptionRequiredSpecified false, which keeps it apart from an explicit false.
                result.Option.OptionPriceModTypeSpecified = option.PriceModifierType.HasValue;
                if (option.PriceModifierType.HasValue) result.Option.OptionPriceModType = ToOptionPriceModType(option.PriceModifierType.Value);
                result.Option.OptionPriceModValueSpecified = option.PriceModifierValue.HasValue;
                if (option.PriceModifierValue.HasValue) result.Option.OptionPriceModValue = option.PriceModifierValue.Value;
                result.Option.OptionRequiredSpecified = option.IsRequired.HasValue;
                if (option.IsRequired.HasValue) result.Option.OptionRequired = option.IsRequired.Value;
                result.Option.OptionSortSpecified = option.SortIndex.HasValue;
                if (option.SortIndex.HasValue) result.Option.OptionSort = option.SortIndex.Value;
                result.Option.OptionCustomData = option.CustomData;
            }

            return result;
        }

        /// <summary>
        /// Maps the three known price modifier types to their SOAP values; any other value throws
        /// NotSupportedException, which leaves CreateModifyOperations without a result for any
        /// option.
        /// </summary>
        private scSoapApiOptionPriceModType ToOptionPriceModType(OptionPriceModifierType value)
        {
            switch (value)
            {
                case OptionPriceModifierType.None:
                    return scSoapApiOptionPriceModType.NONE;
                case OptionPriceModifierType.Amount:
                    return scSoapApiOptionPriceModType.AMOUNT;
                case OptionPriceModifierType.Percent:
                    return scSoapApiOptionPriceModType.PERCENT;
                default:
                    throw new NotSupportedException("Not supported OptionPriceModifierType: " + value);
            }
        }
    }
}
