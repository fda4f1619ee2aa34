/*
 * Maps a catalog's attributes onto the ObviZa SOAP attribute types for two exchanges.
 * CreateSyncInfo sends an Id and GetHashCode pair for each attribute, and ApplySyncResults hands
 * each returned result to the inherited ApplySyncResponse. CreateModifyOperations builds one
 * operation for each attribute chosen by ForSynchronization, and ApplyModifyResults passes each
 * returned status to the inherited ApplyModifyResponse. The generic arguments tie each request
 * array type to its result array type. CreateModifyOperation fills the payload only for inserts
 * and updates, and the three Convert methods translate local enums to the SOAP enums, throwing for
 * values they do not map.
 */
using System.Collections.Generic;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class AttributesSynchronizationStrategy : SynchronizationStrategy<scSoapApiAttributeSyncInfo,
                                                                        scSoapApiAttributeSyncInfoResult,
                                                                        scSoapApiAttributeOperation,
                                                                        scSoapApiAttributeOperationResult>
    {
        #region Constructor

        /// <summary>
        /// The adapter is kept on the inherited ObviZaAdapter member, and nothing here checks it
        /// for null.
        /// </summary>
        public AttributesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        #endregion


        #region Abstract Properties Impl

        /// <summary>
        /// Builds one sync info for every attribute in catalog.Attributes, in collection order and
        /// with no filtering, so an empty collection yields an empty array rather than null. Each
        /// entry carries the attribute's Id as AttributeSyncId and its GetHashCode value as
        /// HashCode: for example, Id 7 with hash 1234 becomes AttributeSyncId 7, HashCode 1234.
        /// </summary>
        public override scSoapApiAttributeSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var syncInfos = new List<scSoapApiAttributeSyncInfo>();

            foreach (var attribute in catalog.Attributes)
                syncInfos.Add(new scSoapApiAttributeSyncInfo
                {
                    AttributeSyncId = attribute.Id,
                    HashCode = attribute.GetHashCode(),
                });

            return syncInfos.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiAttributeSyncInfoResult[] response)
        {
            // A null or empty response leaves the catalog untouched, so a call that returned no
            // results is harmless.
            if (response == null || response.Length == 0)
                return;

            // Each result is handed to ApplySyncResponse with catalog.Attributes. It is keyed by
            // AttributeSyncId, the local Id sent in CreateSyncInfo, and also carries the remote
            // AttributeId, the operation and the returned hash.
            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.Attributes, responseEntity.AttributeSyncId, responseEntity.AttributeId, responseEntity.Operation, responseEntity.HashCode);
         }

        public override scSoapApiAttributeOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiAttributeOperation>();

            // Only attributes selected by ForSynchronization are considered. CreateModifyOperation
            // may still drop one by returning null, which the loop skips, so the array can be
            // shorter than the selection or empty.
            var attributesToModify = catalog.Attributes.ForSynchronization();

            foreach (var attributeToModify in attributesToModify)
            {
                var modifyOperation = CreateModifyOperation(catalog, attributeToModify);

                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }

            return modifyOperations.ToArray();
        }

        /// <summary>
        /// Null or empty results are ignored. Otherwise each result's sync id, remote id,
        /// operation, status code and status message go to ApplyModifyResponse for
        /// catalog.Attributes.
        /// </summary>
        public override void ApplyModifyResults(Catalog catalog, scSoapApiAttributeOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.Attributes, responseEntity.AttributeSyncId, responseEntity.AttributeId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        #endregion


        #region Virutal Methods

        /// <summary>
        /// Returns null when GetEntityModifyOperationType gives no operation for the attribute.
        /// Otherwise the id block is always filled: ObviZaId null gives AttributeId 0 with
        /// AttributeIdSpecified false, and ObviZaId 42 gives 42 with true. In XmlSerializer-style
        /// SOAP proxies, a false Specified flag leaves the optional element out. The sync info
        /// repeats the Id and hash from CreateSyncInfo. An unmapped Type, Validator or FilterWidget
        /// makes a converter throw NotSupportedException, which escapes CreateModifyOperations and
        /// stops building the whole batch.
        /// </summary>
        protected virtual scSoapApiAttributeOperation CreateModifyOperation(Catalog catalog, Entities.Attribute attribute)
        {
            var operationType = GetEntityModifyOperationType(attribute);
            if (!operationType.HasValue)
                return null;

            var operation = new scSoapApiAttributeOperation
            {
                Attribute = new scSoapApiAttribute
                {
                    AttributeId = attribute.ObviZaId ?? 0,
                    AttributeIdSpecified = attribute.ObviZaId != null,
                    AttributeSyncInfo = new scSoapApiAttributeSyncInfo
                    {
                        AttributeSyncId = attribute.Id,
                        HashCode = attribute.GetHashCode()
                    }
                },
                Operation = operationType.Value
            };

            // Only inserts and updates carry attribute data; any other operation type sends just
            // the id and sync info built above.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                // Code and the converted Name and Unit are assigned without a Specified flag,
                // unlike the nullable value fields below.
                operation.Attribute.AttributeCode = attribute.Code;
                operation.Attribute.AttributeName = ConvertToMultilanguageText(attribute.Name);
                operation.Attribute.AttributeUnit = ConvertToMultilanguageText(attribute.Unit);

                // Each nullable field follows the same two-step pattern: the Specified flag
                // records whether a value exists, and the value is copied only when it does. So a
                // null SortIndex leaves AttributeSort at its default and AttributeSortSpecified
                // false.
                operation.Attribute.AttributeTypeSpecified = attribute.Type != null;
                if(attribute.Type != null)
                    operation.Attribute.AttributeType = ConvertToAttributeType(attribute.Type.Value);

                operation.Attribute.AttributeSortSpecified = attribute.SortIndex != null;
                if (attribute.SortIndex != null)
                    operation.Attribute.AttributeSort = attribute.SortIndex.Value;

                operation.Attribute.AttributeValidatorSpecified = attribute.Validator != null;
                if(attribute.Validator != null)
                    operation.Attribute.AttributeValidator = ConvertToAttributeValidator(attribute.Validator.Value);

                operation.Attribute.AttributeIsFilterableSpecified = attribute.IsFilterable != null;
                if (attribute.IsFilterable != null)
                    operation.Attribute.AttributeIsFilterable = attribute.IsFilterable.Value;

                operation.Attribute.AttributeFilterWidgetSpecified = attribute.FilterWidget != null;
                if (attribute.FilterWidget != null)
                    operation.Attribute.AttributeFilterWidget = ConvertToAttributeFilterWidget(attribute.FilterWidget.Value);

                operation.Attribute.AttributeFilterWidgetShowCountsSpecified = attribute.FilterWidgetShowCounts != null;
                if(attribute.FilterWidgetShowCounts != null)
                    operation.Attribute.AttributeFilterWidgetShowCounts = attribute.FilterWidgetShowCounts.Value;

                operation.Attribute.AttributeFilterWidgetHideIrrelevantSpecified = attribute.FilterWidgetHideIrrelevant != null;
                if (attribute.FilterWidgetHideIrrelevant != null)
                    operation.Attribute.AttributeFilterWidgetHideIrrelevant = attribute.FilterWidgetHideIrrelevant.Value;

                operation.Attribute.AttributeIsSearchableSpecified = attribute.IsSearchable != null;
                if (attribute.IsSearchable != null)
                    operation.Attribute.AttributeIsSearchable = attribute.IsSearchable.Value;

                operation.Attribute.AttributeIsComparableSpecified = attribute.IsComparable != null;
                if (attribute.IsComparable != null)
                    operation.Attribute.AttributeIsComparable = attribute.IsComparable.Value;

                operation.Attribute.AttributeApplyToAllProductsSpecified = attribute.ApplyToAllProducts != null;
                if(attribute.ApplyToAllProducts != null)
                    operation.Attribute.AttributeApplyToAllProducts = attribute.ApplyToAllProducts.Value;

                operation.Attribute.AttributeShowAfterDescriptionSpecified = attribute.ShowAfterDescription != null;
                if(attribute.ShowAfterDescription != null)
                    operation.Attribute.AttributeShowAfterDescription = attribute.ShowAfterDescription.Value;

                operation.Attribute.AttributeShowInTabSpecified = attribute.ShowInTab != null;
                if (attribute.ShowInTab != null)
                    operation.Attribute.AttributeShowInTab = attribute.ShowInTab.Value;

                // Custom data is passed through as it is, with no conversion or Specified flag.
                operation.Attribute.AttributeCustomData = attribute.CustomData;
            }

            return operation;
        }

        /// <summary>
        /// Maps each local AttributeType one-to-one to its SOAP value, with LocalizableText
        /// becoming TEXT_ML. Any value outside the nine cases, such as an integer cast to the enum,
        /// throws NotSupportedException naming the value.
        /// </summary>
        protected virtual scSoapApiAttributeType ConvertToAttributeType(AttributeType type)
        {
            switch (type)
            {
                case AttributeType.Text: return scSoapApiAttributeType.TEXT;
                case AttributeType.Select: return scSoapApiAttributeType.SELECT;
                case AttributeType.MultipleSelect: return scSoapApiAttributeType.MULTIPLE_SELECT;
                case AttributeType.LocalizableText: return scSoapApiAttributeType.TEXT_ML;
                case AttributeType.RadioButtons: return scSoapApiAttributeType.RADIO_BUTTONS;
                case AttributeType.Checkbox: return scSoapApiAttributeType.CHECKBOX;
                case AttributeType.System_Price: return scSoapApiAttributeType.SYSTEM_PRICE;
                case AttributeType.System_Manufacturer: return scSoapApiAttributeType.SYSTEM_MANUFACTURER;
                case AttributeType.System_Category: return scSoapApiAttributeType.SYSTEM_CATEGORY;
                default: throw new System.NotSupportedException("Not supported AttributeType: " + type);
            }
        }

        /// <summary>
        /// Maps the five local validators to their SOAP counterparts; anything else throws
        /// NotSupportedException.
        /// </summary>
        protected virtual scSoapApiAttributeValidator ConvertToAttributeValidator(AttributeValidator validator)
        {
            switch (validator)
            {
                case AttributeValidator.None: return scSoapApiAttributeValidator.NONE;
                case AttributeValidator.Number: return scSoapApiAttributeValidator.NUMBER;
                case AttributeValidator.ISBN: return scSoapApiAttributeValidator.ISBN;
                case AttributeValidator.GTIN: return scSoapApiAttributeValidator.GTIN;
                case AttributeValidator.ManufacturerSKU: return scSoapApiAttributeValidator.MANUFACTURER_SKU;
                default: throw new System.NotSupportedException("Not supported AttributeValidator: " + validator);
            }
        }

        /// <summary>
        /// Maps filter widgets mostly by name, but the two checkbox modes change wording:
        /// CheckboxesSingleSelection goes to CHECKBOXES_OR and CheckboxesMultipleSelection goes to
        /// CHECKBOXES_AND. Unlisted values throw NotSupportedException.
        /// </summary>
        protected virtual scSoapApiAttributeFilterWidget ConvertToAttributeFilterWidget(AttributeFilterWidget filterWidget)
        {
            switch (filterWidget)
            {
                case AttributeFilterWidget.None: return scSoapApiAttributeFilterWidget.NONE;
                case AttributeFilterWidget.ManuallySetIntervals: return scSoapApiAttributeFilterWidget.MANUALLY_SET_INTERVALS;
                case AttributeFilterWidget.AutomaticIntervals: return scSoapApiAttributeFilterWidget.AUTOMATIC_INTERVALS;
                case AttributeFilterWidget.DrilldownAutomaticIntervals: return scSoapApiAttributeFilterWidget.DRILLDOWN_AUTOMATIC_INTERVALS;
                case AttributeFilterWidget.SliderInterval: return scSoapApiAttributeFilterWidget.SLIDER_INTERVAL;
                case AttributeFilterWidget.Select: return scSoapApiAttributeFilterWidget.SELECT;
                case AttributeFilterWidget.Links: return scSoapApiAttributeFilterWidget.LINKS;
                case AttributeFilterWidget.CheckboxesSingleSelection: return scSoapApiAttributeFilterWidget.CHECKBOXES_OR;
                case AttributeFilterWidget.CheckboxesMultipleSelection: return scSoapApiAttributeFilterWidget.CHECKBOXES_AND;
                case AttributeFilterWidget.Text: return scSoapApiAttributeFilterWidget.TEXT;
                case AttributeFilterWidget.Category: return scSoapApiAttributeFilterWidget.CATEGORY;
                case AttributeFilterWidget.Manufacturer: return scSoapApiAttributeFilterWidget.MANUFACTURER;
                case AttributeFilterWidget.Checkbox: return scSoapApiAttributeFilterWidget.CHECKBOX;
                case AttributeFilterWidget.Color: return scSoapApiAttributeFilterWidget.COLOR;
                case AttributeFilterWidget.LinksCompact: return scSoapApiAttributeFilterWidget.LINKS_COMPACT;
                default: throw new System.NotSupportedException("Not supported AttributeFilterWidget: " + filterWidget);
            }
        }

        #endregion
    }
}
