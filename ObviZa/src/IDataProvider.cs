/*
 * Declares what a data source offers. Each Get method returns a DbDataReader, the type that
 * IEntityFactory's Create and Update methods read from. The void methods at the end write
 * customers, addresses and orders back. Only the two image-data readers take an argument: the
 * entity whose data they fetch.
 */
using System.Data.Common;

using ObviZa.SynchronizationService.Entities;

namespace ObviZa.SynchronizationService
{
    public interface IDataProvider
    {
        /// <summary>
        /// Settable, so the connection can be supplied after the provider is built.
        /// </summary>
        string ConnectionString { get; set; }

        DbDataReader GetCategories();
        DbDataReader GetManufacturers();
        DbDataReader GetCustomerGroups();
        DbDataReader GetCustomers();
        DbDataReader GetCustomerAddresses();

        DbDataReader GetOptionGroups();
        DbDataReader GetOptions();

        DbDataReader GetProductClasses();
        DbDataReader GetAttributes();
        DbDataReader GetAttributeOptions();
        DbDataReader GetAttributeIntervals();
        DbDataReader GetProductClassXAttributes();

        DbDataReader GetProducts();
        DbDataReader GetProductAttributeValues();
        DbDataReader GetProductWholesalePrices();
        DbDataReader GetProductOptionGroups();

        DbDataReader GetProductImages();
        /// <summary>
        /// Takes the ProductImage itself rather than an id, so the caller needs the image object in
        /// hand.
        /// </summary>
        DbDataReader GetProductImageData( ProductImage productImage );
        DbDataReader GetProductFiles();

        DbDataReader GetProductVariants();
        DbDataReader GetProductVariantOptions();
        DbDataReader GetProductVariantLocalOptions();
        DbDataReader GetProductVariantWholesalePrices();
        DbDataReader GetProductVariantImageData( ProductVariant productVariant );

        DbDataReader GetRelatedProducts();
        DbDataReader GetBundleProducts();

        DbDataReader GetLocalOptionGroups();
        DbDataReader GetLocalOptions();

        /// <summary>
        /// The only Get method named for orders, and the only one named for synchronization state.
        /// </summary>
        DbDataReader GetNotSynchronizedOrders();

        void SaveCustomer( Customer customer );
        void SaveCustomerAddress( CustomerAddress customerAddress );
        void SaveOrder( Order order );
        void UpdateOrderStatus( Order order );
        /// <summary>
        /// Like SaveOrder and UpdateOrderStatus, it takes the whole Order, not an id.
        /// </summary>
        void SetOrderSynchronized( Order order );
    }
}
