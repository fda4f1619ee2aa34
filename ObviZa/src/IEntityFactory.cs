/*
 * Turns DbDataReader data into entity objects. Create methods build one entity from a reader and
 * return it. The void Update methods change existing state instead. Some are given a single
 * entity, for image data; others are given a Catalog, for option groups, wholesale prices and
 * variant options.
 */
using System.Data.Common;
using ObviZa.SynchronizationService.Entities;

namespace ObviZa.SynchronizationService
{
    public interface IEntityFactory
    {
        Manufacturer            CreateManufacturer( DbDataReader reader );
        /// <summary>
        /// Takes a manufacturer that already exists and fills its image data from the reader,
        /// entity first and reader second.
        /// </summary>
        void                    UpdateManufacturerImageData( Manufacturer manufacturer, DbDataReader reader );

        Category                CreateCategory( DbDataReader reader );
        /// <summary>
        /// Mirrors UpdateManufacturerImageData: categories are created first, and their image data
        /// is read in a separate step.
        /// </summary>
        void                    UpdateCategoryImageData( Category category, DbDataReader reader );

        CustomerGroup           CreateCustomerGroup( DbDataReader reader );

        Customer                CreateCustomer( DbDataReader reader );
        CustomerAddress         CreateCustomerAddress( DbDataReader reader );

        OptionGroup             CreateOptionGroup( DbDataReader reader );
        Option                  CreateOption( DbDataReader reader );

        ProductClass            CreateProductClass( DbDataReader reader );
        Attribute               CreateAttribute( DbDataReader reader );
        AttributeOption         CreateAttributeOption( DbDataReader reader );
        AttributeInterval       CreateAttributeInterval( DbDataReader reader );
        ProductClassXAttribute  CreateProductClassXAttribute( DbDataReader reader );

        Product                 CreateProduct( DbDataReader reader );
        ProductAttributeValue   CreateProductAttributeValue( DbDataReader reader );
        /// <summary>
        /// These Catalog-taking methods put the reader first and the catalog second, the reverse of
        /// the image-data methods. They return nothing, so any result has to go through the catalog
        /// they are given.
        /// </summary>
        void                    UpdateProductOptionGroups( DbDataReader reader, Catalog catalog );
        void                    UpdateProductWholesalePrices( DbDataReader reader, Catalog catalog );

        ProductImage            CreateProductImage( DbDataReader reader );
        /// <summary>
        /// Gets a ProductImage already built by CreateProductImage and adds its data from a second
        /// reader.
        /// </summary>
        void                    UpdateProductImageData( ProductImage productImage, DbDataReader reader );
        /// <summary>
        /// Takes a ProductVariant rather than a ProductImage, so variant image data is filled on
        /// the variant itself.
        /// </summary>
        void                    UpdateProductVariantImageData( ProductVariant productVariant, DbDataReader reader );

        ProductFile             CreateProductFile( DbDataReader reader );
        
        ProductVariant          CreateProductVariant( DbDataReader reader );
        /// <summary>
        /// Variant options, local options and wholesale prices each have their own Catalog-based
        /// method, so each is read from its own reader.
        /// </summary>
        void                    UpdateProductVariantOptions( DbDataReader reader, Catalog catalog );
        void                    UpdateProductVariantLocalOptions( DbDataReader reader, Catalog catalog );
        void                    UpdateProductVariantWholesalePrices( DbDataReader reader, Catalog catalog );

        RelatedProduct          CreateRelatedProduct( DbDataReader reader );
        BundleProduct           CreateBundleProduct( DbDataReader reader );
        
        LocalOptionGroup        CreateLocalOptionGroup( DbDataReader reader );
        LocalOption             CreateLocalOption( DbDataReader reader );

        /// <summary>
        /// Orders have only a Create method here; no Update method for orders is declared.
        /// </summary>
        Order                   CreateOrder( DbDataReader reader );
    }
}
