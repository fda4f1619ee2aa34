/*
 * Synchronizes a catalog's product class attributes with the remote SOAP service, using the same
 * two exchanges as the attribute value strategy. Sync info made of Id and hash code goes out, and
 * the results go to the base ApplySyncResponse. Then operations are built for entities in
 * NotSynchronized, and their results and status go to the base ApplyModifyResponse. Unlike the
 * value strategy, it maps the local type and validator enums onto the service enums. Those
 * mappings throw NotSupportedException for anything outside their cases, and the exception
 * propagates out of CreateModifyOperations.
 */
using System;
using System.Collections.Generic;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class ProductClassAttributesSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductClassAttributeSyncInfo, scSoapApiProductClassAttributeSyncInfoResult, scSoapApiProductClassAttributeOperation, scSoapApiProductClassAttributeOperationResult>
    {
        #region Constructor

        /// <summary>
        /// Stores the adapter in the base ObviZaAdapter property.
        /// </summary>
        public ProductClassAttributesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        #endregion

        #region Synchronization

        /// <summary>
        /// Adds one entry per attribute in collection order, with the entity Id as sync id and its
        /// GetHashCode result; an empty collection gives an empty array.
        /// </summary>
        public override scSoapApiProductClassAttributeSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var productclassAttributesSyncInfo = new List<scSoapApiProductClassAttributeSyncInfo>();

            foreach (var productclassAttribute in catalog.ProductClassAttributes)
            {
                productclassAttributesSyncInfo.Add(new scSoapApiProductClassAttributeSyncInfo
                                                       {
                                                           ProductClassAttributeSyncId = productclassAttribute.Id,
                                                           HashCode = productclassAttribute.GetHashCode()
                                                       });
            }

            return productclassAttributesSyncInfo.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiProductClassAttributeSyncInfoResult[] response)
        {
            // Null or empty responses return without touching the catalog.
            if (response == null || response.Length == 0)
            {
                return;
            }

            // Each result is applied on its own; what is done with its sync id, server id,
            // operation and hash code is up to the base ApplySyncResponse.
            foreach (scSoapApiProductClassAttributeSyncInfoResult productClassAttributeResult in response)
            {
                ApplySyncResponse(catalog.ProductClassAttributes, productClassAttributeResult.ProductClassAttributeSyncId, productClassAttributeResult.ProductClassAttributeId, productClassAttributeResult.Operation, productClassAttributeResult.HashCode);
            }
        }

        #endregion

        #region Modification

        /// <summary>
        /// Walks only the NotSynchronized attributes and drops those for which
        /// CreateModifyOperation returns null, so the result may be shorter than that set, or
        /// empty.
        /// </summary>
        public override scSoapApiProductClassAttributeOperation[] CreateModifyOperations(Catalog catalog)
        {
            var productClassAttributeOperations = new List<scSoapApiProductClassAttributeOperation>();

            foreach (var productClassAttribute in catalog.ProductClassAttributes.NotSynchronized)
            {
                var productClassAttributeOperation = CreateModifyOperation(catalog, productClassAttribute);
                if (productClassAttributeOperation != null)
                {
                    productClassAttributeOperations.Add(productClassAttributeOperation);
                }
            }

            return productClassAttributeOperations.ToArray();
        }

        /// <summary>
        /// Guards against null or empty input like ApplySyncResults, then hands each result's ids,
        /// operation, status code and status message to the base ApplyModifyResponse.
        /// </summary>
        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductClassAttributeOperationResult[] response)
        {
            if (response == null || response.Length == 0)
            {
                return;
            }

            foreach (scSoapApiProductClassAttributeOperationResult productClassAttributeOperationResult in response)
            {
                ApplyModifyResponse(catalog.ProductClassAttributes, productClassAttributeOperationResult.ProductClassAttributeSyncId,
                    productClassAttributeOperationResult.ProductClassAttributeId, productClassAttributeOperationResult.Operation,
                    productClassAttributeOperationResult.OperationStatusCode, productClassAttributeOperationResult.OperationStatusMessage);
            }
        }

        /// <summary>
        /// Returns null when the base GetEntityModifyOperationType gives no operation for the
        /// attribute; otherwise builds the payload, filling data fields only for inserts and
        /// updates.
        /// </summary>
        protected virtual scSoapApiProductClassAttributeOperation CreateModifyOperation(Catalog catalog,
            ProductClassAttribute productClassAttribute)
        {
            scSoapApiOperationType? operationTypeNullable = GetEntityModifyOperationType(productClassAttribute);
            if (operationTypeNullable == null)
            {
                return null;
            }

            // A missing ObviZaId is sent as 0 with ProductClassAttributeIdSpecified false, which
            // marks the 0 as not a real id. The nested sync info repeats the Id and hash code used
            // in CreateSyncInfo.
            scSoapApiProductClassAttributeOperation productClassAttributeOperation = new scSoapApiProductClassAttributeOperation
                                                                           {
                                                                               ProductClassAttribute = new scSoapApiProductClassAttribute
                                                                                                         {
                                                                                                             ProductClassAttributeId = productClassAttribute.ObviZaId ?? 0,
                                                                                                             ProductClassAttributeIdSpecified = productClassAttribute.ObviZaId != null,

                                                                                                             ProductClassAttributeSyncInfo = new scSoapApiProductClassAttributeSyncInfo
                                                                                                                                       {
                                                                                                                                           ProductClassAttributeSyncId = productClassAttribute.Id,
                                                                                                                                           HashCode = productClassAttribute.GetHashCode()
                                                                                                                                       }
                                                                                                         },

                                                                               Operation = operationTypeNullable.Value
                                                                           };

            // Any other operation type leaves the payload with only ids and sync info.
            if (operationTypeNullable == scSoapApiOperationType.INSERT || operationTypeNullable == scSoapApiOperationType.UPDATE)
            {
                // The owning product class is referenced by its local ProductClassId through the
                // key's Item.
                productClassAttributeOperation.ProductClassAttribute.ProductClassKey = new scSoapApiProductClassKey {Item = productClassAttribute.ProductClassId};
                productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeName = ConvertToMultilanguageText(productClassAttribute.Name);

                // Type, sort and validator share one pattern: the Specified flag records whether
                // the nullable local value is set, and the value is converted only then. A null
                // Type leaves the flag false and skips ConvertToProductClassAttributeType, so that
                // call cannot throw.
                productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeTypeSpecified = productClassAttribute.Type != null;
                if (productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeTypeSpecified)
                {
                    productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeType = ConvertToProductClassAttributeType(productClassAttribute.Type.Value);
                }

                productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeSortSpecified = productClassAttribute.SortIndex != null;
                if (productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeSortSpecified)
                {
                    productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeSort = productClassAttribute.SortIndex.Value;
                }

                productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeValidatorSpecified = productClassAttribute.Validator != null;
                if (productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeValidatorSpecified)
                {
                    productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeValidator = ConvertToProductClassAttributeValidator(productClassAttribute.Validator.Value);
                }

                // Custom data is copied as is, null included.
                productClassAttributeOperation.ProductClassAttribute.ProductClassAttributeCustomData = productClassAttribute.CustomData;
            }

            return productClassAttributeOperation;
        }

        /// <summary>
        /// Maps each local type onto the service type of the same name, for example MultipleSelect
        /// to MULTIPLE_SELECT. The service enum also has TEXT_ML and RADIO_BUTTONS, which no local
        /// value produces here.
        /// </summary>
        protected virtual scSoapApiProductClassAttributeType ConvertToProductClassAttributeType(ObviZa.SynchronizationService.ProductClassAttributeType type)
        {
            switch (type)
            {
                case ProductClassAttributeType.Text:
                    return scSoapApiProductClassAttributeType.TEXT;
                case ProductClassAttributeType.Select:
                    return scSoapApiProductClassAttributeType.SELECT;
                case ProductClassAttributeType.MultipleSelect:
                    return scSoapApiProductClassAttributeType.MULTIPLE_SELECT;
                default:
                    // Reached only by a value outside the three named members, such as an integer
                    // cast to the enum; the message includes that value.
                    throw new NotSupportedException("Not supported ProductClassAttributeType: " + type);
            }
        }

        /// <summary>
        /// Maps None to NONE and Number to NUMBER; because the method is virtual, a subclass can
        /// widen either mapping.
        /// </summary>
        protected virtual scSoapApiProductClassAttributeValidator ConvertToProductClassAttributeValidator(ObviZa.SynchronizationService.ProductClassAttributeValidator validator)
        {
            switch (validator)
            {
                case ProductClassAttributeValidator.None:
                    return scSoapApiProductClassAttributeValidator.NONE;
                case ProductClassAttributeValidator.Number:
                    return scSoapApiProductClassAttributeValidator.NUMBER;
                default:
                    // As with types, an unnamed enum value throws NotSupportedException, which
                    // ends CreateModifyOperations without a result.
                    throw new NotSupportedException("Not supported ProductClassAttributeValidator: " + validator);
            }
        }

        #endregion
    }
}
