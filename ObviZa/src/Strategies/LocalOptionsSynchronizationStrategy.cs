/*
 * Synchronizes catalog.LocalOptions with ObviZa in two exchanges. CreateSyncInfo and
 * ApplySyncResults exchange Id and GetHashCode pairs for every local option.
 * CreateModifyOperations and ApplyModifyResults send operations for the options that
 * ForSynchronization selects and feed each returned status back through the inherited
 * ApplyModifyResponse. The operation payload adds a group key and price modifier fields, and price
 * modifier types go through a non-virtual mapping.
 */
using System.Collections.Generic;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class LocalOptionsSynchronizationStrategy : SynchronizationStrategy<scSoapApiLocalOptionSyncInfo,
                                                                        scSoapApiLocalOptionSyncInfoResult,
                                                                        scSoapApiLocalOptionOperation,
                                                                        scSoapApiLocalOptionOperationResult>
    {
        #region Constructor

        /// <summary>
        /// Stores the adapter on the inherited ObviZaAdapter member.
        /// </summary>
        public LocalOptionsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        #endregion


        #region Abstract Properties Impl

        /// <summary>
        /// Creates one entry per local option, unfiltered and in collection order; an empty
        /// collection yields an empty array.
        /// </summary>
        public override scSoapApiLocalOptionSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var syncInfos = new List<scSoapApiLocalOptionSyncInfo>();

            foreach (var localOption in catalog.LocalOptions)
                syncInfos.Add(new scSoapApiLocalOptionSyncInfo
                {
                    LocalOptionSyncId = localOption.Id,
                    HashCode = localOption.GetHashCode(),
                });

            return syncInfos.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiLocalOptionSyncInfoResult[] response)
        {
            // Null or empty results leave catalog.LocalOptions unchanged; every other result is
            // matched through LocalOptionSyncId, the Id sent earlier.
            if (response == null || response.Length == 0)
                return;

            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.LocalOptions, responseEntity.LocalOptionSyncId, responseEntity.LocalOptionId, responseEntity.Operation, responseEntity.HashCode);
         }

        public override scSoapApiLocalOptionOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiLocalOptionOperation>();

            // ForSynchronization chooses the candidates, and null operations from
            // CreateModifyOperation are skipped, so the result may be empty.
            var localOptionsToModify = catalog.LocalOptions.ForSynchronization();

            foreach (var localOptionToModify in localOptionsToModify)
            {
                var modifyOperation = CreateModifyOperation(catalog, localOptionToModify);

                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }

            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiLocalOptionOperationResult[] response)
        {
            // Null or empty results are ignored before any ApplyModifyResponse call.
            if (response == null || response.Length == 0)
                return;

            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.LocalOptions, responseEntity.LocalOptionSyncId, responseEntity.LocalOptionId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        #endregion


        #region Virutal Methods

        /// <summary>
        /// Returns null when no operation type applies. The id follows the same rule as the other
        /// strategies: ObviZaId null sends 0 with LocalOptionIdSpecified false.
        /// </summary>
        protected virtual scSoapApiLocalOptionOperation CreateModifyOperation(Catalog catalog, LocalOption localOption)
        {
            var operationType = GetEntityModifyOperationType(localOption);
            if (!operationType.HasValue)
                return null;

            var operation = new scSoapApiLocalOptionOperation
            {
                LocalOption = new scSoapApiLocalOption
                {
                    LocalOptionId = localOption.ObviZaId ?? 0,
                    LocalOptionIdSpecified = localOption.ObviZaId != null,
                    LocalOptionSyncInfo = new scSoapApiLocalOptionSyncInfo
                    {
                        LocalOptionSyncId = localOption.Id,
                        HashCode = localOption.GetHashCode()
                    }
                },
                Operation = operationType.Value
            };

            // Only inserts and updates get name, group and price data; other operations carry just
            // the id and sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                operation.LocalOption.LocalOptionName = ConvertToMultilanguageText(localOption.Name);
                // The group key is created on every insert or update, wrapping LocalOptionGroupId
                // in Item with no Specified flag or null check.
                operation.LocalOption.LocalOptionGroupKey = new scSoapApiLocalOptionGroupKey { Item = localOption.LocalOptionGroupId };

                // The type and value of the price modifier are flagged separately, so a type can
                // be sent without a value. PriceModifierType Percent with PriceModifierValue null
                // sends PERCENT and LocalOptionPriceModValueSpecified false.
                operation.LocalOption.LocalOptionPriceModTypeSpecified = localOption.PriceModifierType != null;
                if (localOption.PriceModifierType != null)
                    operation.LocalOption.LocalOptionPriceModType = ConvertToLocalOptionPriceModType(localOption.PriceModifierType.Value);

                operation.LocalOption.LocalOptionPriceModValueSpecified = localOption.PriceModifierValue != null;

                if (localOption.PriceModifierValue != null)
                    operation.LocalOption.LocalOptionPriceModValue = localOption.PriceModifierValue.Value;

                operation.LocalOption.LocalOptionRequiredSpecified = localOption.IsRequired != null;
                if (localOption.IsRequired != null)
                    operation.LocalOption.LocalOptionRequired = localOption.IsRequired.Value;

                operation.LocalOption.LocalOptionSortSpecified = localOption.SortIndex != null;
                if (localOption.SortIndex != null)
                    operation.LocalOption.LocalOptionSort = localOption.SortIndex.Value;

                // Custom data is copied without conversion or a Specified flag.
                operation.LocalOption.LocalOptionCustomData = localOption.CustomData;
            }

            return operation;
        }

        /// <summary>
        /// This method is not virtual, unlike CreateModifyOperation, so subclasses cannot replace
        /// this mapping. None, Amount and Percent map by name; anything else throws
        /// NotSupportedException.
        /// </summary>
        protected scSoapApiLocalOptionPriceModType ConvertToLocalOptionPriceModType(OptionPriceModifierType value)
        {
            switch (value)
            {
                case OptionPriceModifierType.None: return scSoapApiLocalOptionPriceModType.NONE;
                case OptionPriceModifierType.Amount: return scSoapApiLocalOptionPriceModType.AMOUNT;
                case OptionPriceModifierType.Percent: return scSoapApiLocalOptionPriceModType.PERCENT;
                default: throw new System.NotSupportedException("Not supported LocalOptionPriceModifierType: " + value);
            }
        }

        #endregion
    }
}
