/*
 * Fills a Catalog from the Warehouse Pro database and writes the shop's changes back to it.
 * LoadCatalog walks the provider's readers in a fixed order, and the entity factory turns each row
 * into an entity for a catalog list or updates entities already in the catalog. SaveCatalog writes
 * customers, addresses and orders whose state is exactly new or modified in ObviZa, then adds
 * Saved to that state. Every reader passes through Load, which disposes it.
 */
using System;
using System.Data.Common;
using ObviZa.SynchronizationService;
using ObviZa.SynchronizationService.Entities;

namespace Warehouse.ObviZaSynchronization.Data.Adapters
{
    /// <summary>
    /// Loads the catalog from the Warehouse Pro database through WarehouseDataProvider and writes
    /// back the customers and orders the shop sent. The sync agent's config names this type as
    /// its dataAdapter; the factory hands the connection string to DataProvider.
    /// </summary>
    public class WarehouseDataAdapter : IDataAdapter
    {
        /// <summary>
        /// These are the default provider and factory; both properties have public setters, so a
        /// caller can replace either before the first load or save.
        /// </summary>
        public WarehouseDataAdapter()
        {
            DataProvider = new WarehouseDataProvider();
            EntityFactory = new EntityFactory();
        }

        public IDataProvider DataProvider { get; set; }

        public IEntityFactory EntityFactory { get; set; }

        /// <summary>
        /// The Update calls depend on this order: each receives the catalog as built so far, so it
        /// can only reach entities added by the lines above it. For example, wholesale prices come
        /// after Products are filled, and variant options come after ProductVariants.
        /// </summary>
        public Catalog LoadCatalog()
        {
            var catalog = new Catalog();
            Load(DataProvider.GetManufacturers(), r => catalog.Manufacturers.Add(EntityFactory.CreateManufacturer(r)));
            Load(DataProvider.GetCategories(), r => catalog.Categories.Add(EntityFactory.CreateCategory(r)));
            Load(DataProvider.GetCustomerGroups(), r => catalog.CustomerGroups.Add(EntityFactory.CreateCustomerGroup(r)));
            Load(DataProvider.GetCustomers(), r => catalog.Customers.Add(EntityFactory.CreateCustomer(r)));
            Load(DataProvider.GetCustomerAddresses(), r => catalog.CustomerAddresses.Add(EntityFactory.CreateCustomerAddress(r)));
            Load(DataProvider.GetOptionGroups(), r => catalog.OptionGroups.Add(EntityFactory.CreateOptionGroup(r)));
            Load(DataProvider.GetOptions(), r => catalog.Options.Add(EntityFactory.CreateOption(r)));
            Load(DataProvider.GetProductClasses(), r => catalog.ProductClasses.Add(EntityFactory.CreateProductClass(r)));
            Load(DataProvider.GetAttributes(), r => catalog.Attributes.Add(EntityFactory.CreateAttribute(r)));
            Load(DataProvider.GetAttributeOptions(), r => catalog.AttributeOptions.Add(EntityFactory.CreateAttributeOption(r)));
            Load(DataProvider.GetAttributeIntervals(), r => catalog.AttributeIntervals.Add(EntityFactory.CreateAttributeInterval(r)));
            Load(DataProvider.GetProductClassXAttributes(), r => catalog.ProductClassXAttributes.Add(EntityFactory.CreateProductClassXAttribute(r)));
            Load(DataProvider.GetProducts(), r => catalog.Products.Add(EntityFactory.CreateProduct(r)));
            Load(DataProvider.GetProductAttributeValues(), r => catalog.ProductAttributeValues.Add(EntityFactory.CreateProductAttributeValue(r)));
            // These rows add no entity of their own; the factory gets each row together with the
            // catalog and updates what is already there.
            Load(DataProvider.GetProductWholesalePrices(), r => EntityFactory.UpdateProductWholesalePrices(r, catalog));
            Load(DataProvider.GetProductOptionGroups(), r => EntityFactory.UpdateProductOptionGroups(r, catalog));
            Load(DataProvider.GetProductImages(), r => catalog.ProductImages.Add(EntityFactory.CreateProductImage(r)));
            Load(DataProvider.GetProductFiles(), r => catalog.ProductFiles.Add(EntityFactory.CreateProductFile(r)));
            Load(DataProvider.GetProductVariants(), r => catalog.ProductVariants.Add(EntityFactory.CreateProductVariant(r)));
            Load(DataProvider.GetProductVariantOptions(), r => EntityFactory.UpdateProductVariantOptions(r, catalog));
            Load(DataProvider.GetProductVariantLocalOptions(), r => EntityFactory.UpdateProductVariantLocalOptions(r, catalog));
            Load(DataProvider.GetProductVariantWholesalePrices(), r => EntityFactory.UpdateProductVariantWholesalePrices(r, catalog));
            Load(DataProvider.GetRelatedProducts(), r => catalog.RelatedProducts.Add(EntityFactory.CreateRelatedProduct(r)));
            Load(DataProvider.GetBundleProducts(), r => catalog.BundleProducts.Add(EntityFactory.CreateBundleProduct(r)));
            Load(DataProvider.GetLocalOptionGroups(), r => catalog.LocalOptionGroups.Add(EntityFactory.CreateLocalOptionGroup(r)));
            Load(DataProvider.GetLocalOptions(), r => catalog.LocalOptions.Add(EntityFactory.CreateLocalOption(r)));
            Load(DataProvider.GetNotSynchronizedOrders(), r => catalog.Orders.Add(EntityFactory.CreateOrder(r)));
            return catalog;
        }

        /// <summary>
        /// Writes what came from the shop and is not saved yet: customers and addresses, new
        /// orders as documents, changed orders as a status update. Each gets Saved.
        /// </summary>
        public void SaveCatalog(Catalog catalog)
        {
            // Each loop iterates a copy of its list, so it does not depend on the collection
            // staying unchanged while the provider writes. The test is exact equality, so a state
            // that carries extra flags, such as Saved added after an earlier write, no longer
            // matches, and that entity is skipped.
            foreach (Customer customer in catalog.Customers.ToArray())
                if (customer.State == EntityState.NewInObviZa || customer.State == EntityState.ModifiedInObviZa)
                {
                    DataProvider.SaveCustomer(customer);
                    // The flag is added rather than replacing the state, so the entity still shows
                    // whether it was new or modified.
                    customer.State |= EntityState.Saved;
                }
            foreach (CustomerAddress customerAddress in catalog.CustomerAddresses.ToArray())
                if (customerAddress.State == EntityState.NewInObviZa || customerAddress.State == EntityState.ModifiedInObviZa)
                {
                    DataProvider.SaveCustomerAddress(customerAddress);
                    customerAddress.State |= EntityState.Saved;
                }
            foreach (Order order in catalog.Orders.ToArray())
                if (order.State == EntityState.NewInObviZa || order.State == EntityState.ModifiedInObviZa)
                {
                    // A new order is written in full, while a modified one only gets its status
                    // updated. Either way, the order is then marked synchronized before Saved is
                    // added.
                    if (order.State == EntityState.NewInObviZa)
                        DataProvider.SaveOrder(order);
                    else
                        DataProvider.UpdateOrderStatus(order);
                    DataProvider.SetOrderSynchronized(order);
                    order.State |= EntityState.Saved;
                }
        }

        /// <summary>
        /// This fills one image's data separately from LoadCatalog; the factory gets the entity and
        /// each row of that reader.
        /// </summary>
        public void UpdateProductImageData(ProductImage productImage)
        {
            Load(DataProvider.GetProductImageData(productImage), r => EntityFactory.UpdateProductImageData(productImage, r));
        }

        public void UpdateProductVariantImageData(ProductVariant productVariant)
        {
            Load(DataProvider.GetProductVariantImageData(productVariant), r => EntityFactory.UpdateProductVariantImageData(productVariant, r));
        }

        /// <summary>
        /// Hands every row to the callback and disposes the reader afterwards, even when the
        /// callback throws. The callback must take what it needs from the current row, because the
        /// reader moves on and is closed after the loop. An empty reader never calls the callback.
        /// </summary>
        private static void Load(DbDataReader reader, Action<DbDataReader> row)
        {
            using (reader)
                while (reader.Read())
                    row(reader);
        }
    }
}
