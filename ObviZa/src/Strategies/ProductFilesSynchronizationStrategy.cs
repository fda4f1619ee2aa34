/*
 * Synchronizes the catalog's product files with the web service by converting them to SOAP records
 * and applying the service's replies. Local Ids act as sync ids throughout. CreateSyncInfo pairs
 * each Id with a hash, and ApplySyncResults passes the returned service id, operation and hash to
 * ApplySyncResponse. CreateModifyOperations gathers requests from CreateModifyOperation.
 * ApplyModifyResults writes each request's status code and message back through
 * ApplyModifyResponse.
 */
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// Maps product files onto the shop web service the same way as manufacturers: hash comparison
    /// first, then insert, update or delete requests, then recording returned ids and statuses.
    /// </summary>
    public class ProductFilesSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductFileSyncInfo,
                                                                        scSoapApiProductFileSyncInfoResult,
                                                                        scSoapApiProductFileOperation,
                                                                        scSoapApiProductFileOperationResult>
    {
        /// <summary>
        /// Places the adapter in the inherited ObviZaAdapter member without validation.
        /// </summary>
        public ProductFilesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiProductFileSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            // Each file yields one record of local Id and GetHashCode(). No files gives an empty
            // array.
            return catalog.ProductFiles.Select(e => new scSoapApiProductFileSyncInfo { ProductFileSyncId = e.Id, HashCode = e.GetHashCode() }).ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiProductFileSyncInfoResult[] response)
        {
            // A null or empty response ends the method with no changes.
            if (response == null || response.Length == 0)
                return;

            // Results are matched to files by ProductFileSyncId, which is the Id sent by
            // CreateSyncInfo.
            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.ProductFiles, responseEntity.ProductFileSyncId, responseEntity.ProductFileId, responseEntity.Operation, responseEntity.HashCode);
        }

        public override scSoapApiProductFileOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiProductFileOperation>();
            // Only files from ForSynchronization that get a non-null request enter the array, so
            // it can be empty.
            foreach (var entity in catalog.ProductFiles.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, entity);
                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }
            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductFileOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            // The status code and message of each operation are recorded for the file whose sync
            // id it carries.
            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.ProductFiles, responseEntity.ProductFileSyncId, responseEntity.ProductFileId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        protected virtual scSoapApiProductFileOperation CreateModifyOperation(Catalog catalog, ProductFile productFile)
        {
            // Files with no operation type produce no request.
            var operationType = GetEntityModifyOperationType(productFile);
            if (!operationType.HasValue)
                return null;

            // The id is sent as 0 with ProductFileIdSpecified false when ObviZaId is null. The
            // sync info reuses the Id and hash from CreateSyncInfo.
            var operation = new scSoapApiProductFileOperation
            {
                ProductFile = new scSoapApiProductFile
                {
                    ProductFileId = productFile.ObviZaId ?? 0,
                    ProductFileIdSpecified = productFile.ObviZaId != null,
                    ProductFileSyncInfo = new scSoapApiProductFileSyncInfo { ProductFileSyncId = productFile.Id, HashCode = productFile.GetHashCode() }
                },
                Operation = operationType.Value
            };

            // File details are filled only for INSERT and UPDATE. Any other operation sends just
            // the key fields.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                var soap = operation.ProductFile;
                soap.ProductKey = new scSoapApiProductKey { Item = productFile.ProductId };
                soap.ProductFileUri = productFile.FileUri;
                soap.ProductFileOriginalName = productFile.OriginalName;
                soap.ProductFileDisplayName = ConvertToMultilanguageText(productFile.DisplayName);
                // The Specified flag is set by the assignment in the condition. A FileSize of 2048
                // sends flag true and 2048, while null sends false and no size. SortIndex below
                // follows the same pattern.
                if (soap.ProductFileSizeSpecified = productFile.FileSize != null) soap.ProductFileSize = productFile.FileSize.Value;
                soap.ProductFileExtension = productFile.Extension;
                if (soap.ProductFileSortSpecified = productFile.SortIndex != null) soap.ProductFileSort = productFile.SortIndex.Value;
                soap.ProductFileCustomData = productFile.CustomData;
            }

            return operation;
        }
    }
}
