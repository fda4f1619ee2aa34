/*
 * Runs the same sync-info and modify exchanges for product images. CreateSyncInfo lists every
 * image with its local id and hash, and both Apply methods hand each response row to the base
 * helpers with the catalog's image collection. CreateModifyOperations builds requests only for the
 * images that ForSynchronization yields. Image content reaches the request only through
 * ConvertToImage, and both exchanges use the same EntityBase GetHashCode value.
 */
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;
using System.Collections.Generic;
using System.Linq;

namespace ObviZa.SynchronizationService.Strategies
{
    public class ProductImagesSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductImageSyncInfo, scSoapApiProductImageSyncInfoResult, scSoapApiProductImageOperation, scSoapApiProductImageOperationResult>
    {
        public ProductImagesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            this.ObviZaAdapter = obviZaAdapter;
        }

        /// <summary>
        /// The hash always includes CustomData and Timestamp through EntityBase, so changing either
        /// one changes the value listed here for the image.
        /// </summary>
        public override scSoapApiProductImageSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var syncInfoArray = new List<scSoapApiProductImageSyncInfo>();
            foreach (var productImage in catalog.ProductImages)
            {      
                syncInfoArray.Add(new scSoapApiProductImageSyncInfo()
                {
                    ProductImageSyncId = productImage.Id,
                    HashCode = productImage.GetHashCode()
                });
            }
            return syncInfoArray.ToArray();
        }

        /// <summary>
        /// Rows are matched to images by ProductImageSyncId, which is the local Id that
        /// CreateSyncInfo sent.
        /// </summary>
        public override void ApplySyncResults(Catalog catalog, scSoapApiProductImageSyncInfoResult[] response)
        {
            if (response == null || response.Length == 0)
            {
                return;
            }
            foreach(var responseProductImage in response)
            {
                this.ApplySyncResponse(catalog.ProductImages, responseProductImage.ProductImageSyncId, responseProductImage.ProductImageId, responseProductImage.Operation, responseProductImage.HashCode);
            }
        }

        /// <summary>
        /// Images whose operation type comes back null are skipped, so an empty array means there
        /// is nothing to send.
        /// </summary>
        public override scSoapApiProductImageOperation[] CreateModifyOperations(Catalog catalog)
        {
            var productImageOperations = new List<scSoapApiProductImageOperation>();
            foreach (var productImage in catalog.ProductImages.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, productImage);
                if (modifyOperation != null)
                {
                    productImageOperations.Add(modifyOperation);
                }
            }
            return productImageOperations.ToArray();
        }

        /// <summary>
        /// The status code and message of each operation go to ApplyModifyResponse together with
        /// the image's sync id and remote id.
        /// </summary>
        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductImageOperationResult[] response)
        {
            if (response == null || response.Length == 0)
            {
                return;
            }
            foreach (var productImage in response)
            {
                this.ApplyModifyResponse(catalog.ProductImages, productImage.ProductImageSyncId, productImage.ProductImageId, productImage.Operation, productImage.OperationStatusCode, productImage.OperationStatusMessage);
            }	
        }

        protected virtual scSoapApiProductImageOperation CreateModifyOperation(Catalog catalog, ProductImage productImage)
        {
            var operation = GetEntityModifyOperationType(productImage);
            if (!operation.HasValue)
            {
                return null;
            }

            // The remote id is sent only when known. With no ObviZaId the Specified flag stays
            // false, so the 0 placeholder is not serialized.
            scSoapApiProductImageOperation result = new scSoapApiProductImageOperation()
            {
                ProductImage = new scSoapApiProductImage()
                {
                    ProductImageId = productImage.ObviZaId ?? 0,
                    ProductImageIdSpecified = productImage.ObviZaId.HasValue,
                    ProductImageSyncInfo = new scSoapApiProductImageSyncInfo()
                    {
                        ProductImageSyncId = productImage.Id,
                        HashCode = productImage.GetHashCode()
                    }
                },
                Operation = operation.Value
            };

            // Inserts and updates carry the product key, the converted original image, the sort,
            // the default flag and the custom data. Other operations send only the id and the sync
            // info.
            if (operation == scSoapApiOperationType.INSERT || operation == scSoapApiOperationType.UPDATE)
            {
                result.ProductImage.ProductKey = new scSoapApiProductKey()
                {
                    Item = productImage.ProductId
                };
                // The image is converted on every insert or update, whether or not the image
                // content itself changed.
                result.ProductImage.ProductImageOriginal = ConvertToImage(productImage.OriginalImage);
                // Each optional value is paired with its Specified flag in the same statement, so
                // a missing SortIndex or IsDefaultImage is left out of the request rather than
                // sent as 0 or false.
                if (result.ProductImage.ProductImageSortSpecified = productImage.SortIndex.HasValue)
                {
                    result.ProductImage.ProductImageSort = productImage.SortIndex.Value;
                }
                if (result.ProductImage.ProductImageIsDefaultSpecified = productImage.IsDefaultImage.HasValue)
                {
                    result.ProductImage.ProductImageIsDefault = productImage.IsDefaultImage.Value;
                }
                result.ProductImage.ProductImageCustomData = productImage.CustomData;
            }
            return result;
        }
        

    }
}
