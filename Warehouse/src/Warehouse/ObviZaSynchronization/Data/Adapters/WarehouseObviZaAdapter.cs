/*
 * Adapts catalog synchronization for the warehouse by building modify requests from the catalog
 * and adjusting them around each service call. CreateModifyRequest fills one operation list for
 * each content flag, using the matching strategy. OnBeforeModify then strips manufacturer and
 * category images from insert and update operations. For product images and variants it instead
 * loads missing image bytes through WarehouseDataAdapter and sends them Base64-encoded in place of
 * the URI. OnAfterModify drops those bytes from the catalog entries once a non-null response
 * arrives.
 */
using System;
using System.Xml.Serialization;
using ObviZa.SynchronizationService;
using ObviZa.SynchronizationService.Adapters;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace Warehouse.ObviZaSynchronization.Data.Adapters
{
    /// <summary>
    /// Overrides three hooks of ObviZaAdapterBase: the two that run before and after a modify call,
    /// and the one that builds the request.
    /// </summary>
    public class WarehouseObviZaAdapter : ObviZaAdapterBase
    {
        public WarehouseObviZaAdapter() { }

        public WarehouseDataAdapter WarehouseDataAdapter
        {
            // The base DataAdapter must be a WarehouseDataAdapter, since any other type makes this
            // cast throw InvalidCastException.
            get { return (WarehouseDataAdapter)this.DataAdapter; }
        }

        protected override void OnBeforeModify(ObviZa.SynchronizationService.Catalog catalog, scSoapApiModifyRequest request)
        {            
            if (request == null) return;

            // The branches form an else-if chain, so only the first non-null list is processed, in
            // the order manufacturer, category, product image, product variant. A request carrying
            // both CategoryOperation and ProductImageOperation, for example, gets only its
            // category images cleared.
            if (request.ManufacturerOperation != null)
            {
                foreach (var operation in request.ManufacturerOperation)
                {
                    if (operation.Operation == scSoapApiOperationType.INSERT
                     || operation.Operation == scSoapApiOperationType.UPDATE)
                    {
                        // Insert and update operations go out without manufacturer images, while
                        // other operation types pass unchanged.
                        operation.Manufacturer.ManufacturerImage = null;
                    }
                }
            }
            else
            if (request.CategoryOperation != null)
            {
                foreach (var operation in request.CategoryOperation)
                {
                    if (operation.Operation == scSoapApiOperationType.INSERT
                     || operation.Operation == scSoapApiOperationType.UPDATE)
                    {
                        operation.Category.CategoryImage = null;
                    }
                }
            }
            else
            if (request.ProductImageOperation != null)
            {
                foreach (var operation in request.ProductImageOperation)
                {
                    if (operation.Operation == scSoapApiOperationType.INSERT
                    || operation.Operation == scSoapApiOperationType.UPDATE)
                    {

                        // The operation is matched back to its local catalog entry by sync ID, so
                        // the adapter can check whether the image is known only by URI.
                        string productImageSyncId = operation.ProductImage.ProductImageSyncInfo.ProductImageSyncId;
                        ProductImage productImage = catalog.ProductImages.FindById(productImageSyncId);
                        if (productImage != null && productImage.OriginalImage != null)
                        {
                            // Loading happens only when the image has a URI and no bytes yet. An
                            // image that already holds bytes, or has no URI, keeps its operation
                            // exactly as built.
                            if (!String.IsNullOrEmpty(productImage.OriginalImage.ImageUri) && productImage.OriginalImage.ImageData == null)
                            {
                                WarehouseDataAdapter.UpdateProductImageData(productImage);
                                // The loader may leave ImageData null, in which case the operation
                                // keeps its URI. On success the URI is cleared and the bytes are
                                // sent in ImageEncoded; for example, bytes 01 02 03 become "AQID".
                                if (productImage.OriginalImage.ImageData != null)
                                {
                                    operation.ProductImage.ProductImageOriginal.ImageUri = null;
                                    operation.ProductImage.ProductImageOriginal.ImageEncoded = Convert.ToBase64String(productImage.OriginalImage.ImageData);
                                }
                            }
                        }
                    }
                }
            }
            else
            if (request.ProductVariantOperation != null)
            {
                foreach (var operation in request.ProductVariantOperation)
                {
                    if (operation.Operation == scSoapApiOperationType.INSERT
                    || operation.Operation == scSoapApiOperationType.UPDATE)
                    {

                        // Variants are matched back to the catalog by their own sync ID, the same
                        // way product images are.
                        string productVariantSyncId = operation.ProductVariant.ProductVariantSyncInfo.ProductVariantSyncId;
                        ProductVariant productVariant = catalog.ProductVariants.FindById(productVariantSyncId);
                        // Follows the same rule as product images, with every null check folded
                        // into one condition.
                        if (productVariant != null && productVariant.OriginalImage != null && !String.IsNullOrEmpty(productVariant.OriginalImage.ImageUri) && productVariant.OriginalImage.ImageData == null)
                        {
                            WarehouseDataAdapter.UpdateProductVariantImageData(productVariant);
                            if (productVariant.OriginalImage.ImageData != null)
                            {
                                operation.ProductVariant.ProductVariantImageOriginal.ImageUri = null;
                                operation.ProductVariant.ProductVariantImageOriginal.ImageEncoded = Convert.ToBase64String(productVariant.OriginalImage.ImageData);
                            }
                        }
                    }
                }
            }
        }

        protected override void OnAfterModify(ObviZa.SynchronizationService.Catalog catalog, scSoapApiModifyRequest request, scSoapApiModifyResponse response)
        {
            // Without a response nothing is cleared, so image bytes loaded in OnBeforeModify stay
            // on the catalog entries.
            if (response == null) return;

            // Mirrors the else-if order of OnBeforeModify. Manufacturer and category results need
            // no cleanup, but a non-null result in either one still stops the later branches from
            // running.
            if (response.ManufacturerOperationResult != null)
            {
            }
            else
            if (response.CategoryOperationResult != null)
            {
            }
            else
            if (response.ProductImageOperationResult != null)
            {
                // The request lists are walked rather than the results, so every insert or update
                // that was sent has its bytes released, whether or not the service accepted it.
                foreach (var operation in request.ProductImageOperation)
                {
                    if (operation.Operation == scSoapApiOperationType.INSERT
                    || operation.Operation == scSoapApiOperationType.UPDATE)
                    {

                        string productImageSyncId = operation.ProductImage.ProductImageSyncInfo.ProductImageSyncId;
                        ProductImage productImage = catalog.ProductImages.FindById(productImageSyncId);
                        // With ImageData back to null, the next OnBeforeModify for this image
                        // loads the bytes again from its URI.
                        if (productImage != null) productImage.OriginalImage.ImageData = null; 
                    }
                }
            }
            else
            if (response.ProductVariantOperationResult != null)
            {
                foreach (var operation in request.ProductVariantOperation)
                {
                    if (operation.Operation == scSoapApiOperationType.INSERT
                    || operation.Operation == scSoapApiOperationType.UPDATE)
                    {

                        string productVariantSyncId = operation.ProductVariant.ProductVariantSyncInfo.ProductVariantSyncId;
                        ProductVariant productVariant = catalog.ProductVariants.FindById(productVariantSyncId);
                        // Clearing the variant's bytes here likewise makes the next request reload
                        // them from the URI.
                        if (productVariant != null && productVariant.OriginalImage != null) productVariant.OriginalImage.ImageData = null;
                    }
                }
            }
        }

        protected override scSoapApiModifyRequest CreateModifyRequest(Catalog catalog, CatalogContents contents)
        {
            // AllowPartialSuccess is set on every request built here, whatever contents asks for.
            var request = new scSoapApiModifyRequest() { AllowPartialSuccess = true };

            // ----------------------------------------------------------------
            /// Manufacturer

            if ((contents & CatalogContents.Manufacturer) > 0)
            {
                // Each flag in contents is tested on its own, so any combination works. For
                // example, contents = Product | ProductImage fills only ProductOperation and
                // ProductImageOperation and leaves every other list unassigned. Each branch
                // assigns a different property, so the order of the branches does not change the
                // result.
                request.ManufacturerOperation = ManufacturersStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// Category

            if ((contents & CatalogContents.Category) > 0)
            {
                request.CategoryOperation = CategoriesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// CustomerGroup

            if ((contents & CatalogContents.CustomerGroup) > 0)
            {
                request.CustomerGroupOperation = CustomerGroupsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// Customer

            if ((contents & CatalogContents.Customer) > 0)
            {
                request.CustomerOperation = CustomersStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// CustomerAddress

            if ((contents & CatalogContents.CustomerAddress) > 0)
            {
                request.CustomerAddressOperation = CustomerAddressesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// OptionGroups

            if ((contents & CatalogContents.OptionGroup) > 0)
            {
                request.OptionGroupOperation = OptionGroupsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// Options

            if ((contents & CatalogContents.Option) > 0)
            {
                request.OptionOperation = OptionsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// ProductClasses

            if ((contents & CatalogContents.ProductClass) > 0)
            {
                request.ProductClassOperation = ProductClassesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// Attribute

            if ((contents & CatalogContents.Attribute) > 0)
            {
                request.AttributeOperation = AttributesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// AttributeOption

            if ((contents & CatalogContents.AttributeOption) > 0)
            {
                request.AttributeOptionOperation = AttributeOptionsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// AttributeInterval

            if ((contents & CatalogContents.AttributeInterval) > 0)
            {
                request.AttributeIntervalOperation = AttributeIntervalsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// ProductClassXAttribute

            if ((contents & CatalogContents.ProductClassXAttribute) > 0)
            {
                request.ProductClassXAttributeOperation = ProductClassXAttributesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// Product

            if ((contents & CatalogContents.Product) > 0)
            {
                request.ProductOperation = ProductsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// ProductAttributeValues

            if ((contents & CatalogContents.ProductAttributeValue) > 0)
            {
                request.ProductAttributeValueOperation = ProductAttributeValuesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// ProductImage

            if ((contents & CatalogContents.ProductImage) > 0)
            {
                // Operations built here pass through OnBeforeModify, which may swap their image
                // URIs for encoded bytes before the request is sent.
                request.ProductImageOperation = ProductImagesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// ProductFile

            if ((contents & CatalogContents.ProductFile) > 0)
            {
                request.ProductFileOperation = ProductFilesStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// ProductVariant

            if ((contents & CatalogContents.ProductVariant) > 0)
            {
                // Variant operations get the same URI-to-bytes treatment in OnBeforeModify as
                // product images.
                request.ProductVariantOperation = ProductVariantsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// RelatedProduct

            if ((contents & CatalogContents.RelatedProduct) > 0)
            {
                request.RelatedProductOperation = RelatedProductsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// BundleProduct

            if ((contents & CatalogContents.BundleProduct) > 0)
            {
                request.BundleProductOperation = BundleProductsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// LocalOptionGroup

            if ((contents & CatalogContents.LocalOptionGroup) > 0)
            {
                request.LocalOptionGroupOperation = LocalOptionGroupsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// LocalOption

            if ((contents & CatalogContents.LocalOption) > 0)
            {
                request.LocalOptionOperation = LocalOptionsStrategy.CreateModifyOperations(catalog);
            }

            // ----------------------------------------------------------------
            /// Order

            if ((contents & CatalogContents.Order) > 0)
            {
                request.OrderOperation = OrdersStrategy.CreateModifyOperations(catalog);
            }

            // With no flags set, the request carries no operation lists and only
            // AllowPartialSuccess is set.
            return request;
        }

    }
}
