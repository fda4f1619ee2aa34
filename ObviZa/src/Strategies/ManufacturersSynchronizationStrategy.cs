/*
 * Synchronizes catalog.Manufacturers with ObviZa through the same four-method pattern. The sync
 * exchange sends Id and GetHashCode pairs, then operations are built for the manufacturers that
 * ForSynchronization picks. Each returned result is handed to the inherited ApplySyncResponse or
 * ApplyModifyResponse. Manufacturer payloads carry a name, description, image, sort index and
 * custom data.
 */
using System.Collections.Generic;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class ManufacturersSynchronizationStrategy : SynchronizationStrategy<scSoapApiManufacturerSyncInfo,
                                                                        scSoapApiManufacturerSyncInfoResult,
                                                                        scSoapApiManufacturerOperation,
                                                                        scSoapApiManufacturerOperationResult>
    {
        #region Constructor

        /// <summary>
        /// Keeps the adapter on the inherited ObviZaAdapter member.
        /// </summary>
        public ManufacturersSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        #endregion


        #region Abstract Properties Impl

        /// <summary>
        /// Every manufacturer gets an entry: for example, Id 3 with hash 99 becomes
        /// ManufacturerSyncId 3, HashCode 99. An empty collection yields an empty array.
        /// </summary>
        public override scSoapApiManufacturerSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var syncInfos = new List<scSoapApiManufacturerSyncInfo>();

            foreach (var manufacturer in catalog.Manufacturers)
                syncInfos.Add(new scSoapApiManufacturerSyncInfo
                {
                    ManufacturerSyncId = manufacturer.Id,
                    HashCode = manufacturer.GetHashCode(),
                });

            return syncInfos.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiManufacturerSyncInfoResult[] response)
        {
            // Null or empty results return early without touching the catalog.
            if (response == null || response.Length == 0)
                return;

            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.Manufacturers, responseEntity.ManufacturerSyncId, responseEntity.ManufacturerId, responseEntity.Operation, responseEntity.HashCode);
         }

        public override scSoapApiManufacturerOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiManufacturerOperation>();

            // Manufacturers whose CreateModifyOperation returns null are left out of the array.
            var manufacturersToModify = catalog.Manufacturers.ForSynchronization();

            foreach (var manufacturerToModify in manufacturersToModify)
            {
                var modifyOperation = CreateModifyOperation(catalog, manufacturerToModify);

                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }

            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiManufacturerOperationResult[] response)
        {
            // Ignores null or empty results; otherwise each status code and message is passed on
            // for its ManufacturerSyncId.
            if (response == null || response.Length == 0)
                return;

            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.Manufacturers, responseEntity.ManufacturerSyncId, responseEntity.ManufacturerId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        #endregion


        #region Virutal Methods

        /// <summary>
        /// Returns null when GetEntityModifyOperationType yields no value. ObviZaId null sends
        /// ManufacturerId 0 with ManufacturerIdSpecified false, and the sync info repeats the Id
        /// and hash sent by CreateSyncInfo.
        /// </summary>
        protected virtual scSoapApiManufacturerOperation CreateModifyOperation(Catalog catalog, Manufacturer manufacturer)
        {
            var operationType = GetEntityModifyOperationType(manufacturer);
            if (!operationType.HasValue)
                return null;

            var operation = new scSoapApiManufacturerOperation
            {
                Manufacturer = new scSoapApiManufacturer
                {
                    ManufacturerId = manufacturer.ObviZaId ?? 0,
                    ManufacturerIdSpecified = manufacturer.ObviZaId != null,
                    ManufacturerSyncInfo = new scSoapApiManufacturerSyncInfo
                    {
                        ManufacturerSyncId = manufacturer.Id,
                        HashCode = manufacturer.GetHashCode()
                    }
                },
                Operation = operationType.Value
            };

            // Descriptive fields are filled only for inserts and updates; other operation types
            // send the identity and sync info alone.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                // Name, Description and Image go through the inherited converters and are assigned
                // with no Specified flag.
                operation.Manufacturer.ManufacturerName = ConvertToMultilanguageText(manufacturer.Name);
                operation.Manufacturer.ManufacturerDescription = ConvertToMultilanguageText(manufacturer.Description);
                operation.Manufacturer.ManufacturerImage = ConvertToImage(manufacturer.Image);

                // SortIndex is the only nullable value here: null leaves ManufacturerSortSpecified
                // false and ManufacturerSort at its default.
                operation.Manufacturer.ManufacturerSortSpecified = manufacturer.SortIndex != null;
                if (manufacturer.SortIndex != null)
                    operation.Manufacturer.ManufacturerSort = manufacturer.SortIndex.Value;

                // Custom data is copied unchanged.
                operation.Manufacturer.ManufacturerCustomData = manufacturer.CustomData;
            }

            return operation;
        }

        #endregion
    }
}
