/*
 * Holds one in-memory list per kind of synchronized entity, from manufacturers to orders, each
 * reachable as a typed property or through GetEntityList by a CatalogContents value. The
 * constructor and Reset both find the lists by walking the public properties with reflection, so
 * every property whose type implements IEntityList is created and reset together. GetEntityList,
 * by contrast, is a hand-written switch. HasUpdates combines the two by turning a set of
 * CatalogContents flags into lists and asking each one whether it has pending changes.
 */
using ObviZa.SynchronizationService.Entities;
using System;
using System.Reflection;

namespace ObviZa.SynchronizationService
{
    public class Catalog
    {
        #region Properties
        /// <summary>
        /// Each list is assigned by the constructor; a setter that stores null in any of these
        /// properties makes Reset throw when it reaches that property.
        /// </summary>
        public EntityList<Manufacturer> Manufacturers { get; set; }
        public EntityList<Category> Categories { get; set; }
        public EntityList<CustomerGroup> CustomerGroups { get; set; }
        public EntityList<Customer> Customers { get; set; }
        public EntityList<CustomerAddress> CustomerAddresses { get; set; }
        public EntityList<OptionGroup> OptionGroups { get; set; }
        public EntityList<Option> Options { get; set; }
        public EntityList<ProductClass> ProductClasses { get; set; }
        public EntityList<Entities.Attribute> Attributes { get; set; }
        public EntityList<AttributeOption> AttributeOptions { get; set; }
        public EntityList<AttributeInterval> AttributeIntervals { get; set; }
        public EntityList<ProductClassXAttribute> ProductClassXAttributes { get; set; }
        public EntityList<Product> Products { get; set; }
        public EntityList<ProductAttributeValue> ProductAttributeValues { get; set; }
        public EntityList<ProductImage> ProductImages { get; set; }
        public EntityList<ProductFile> ProductFiles { get; set; }
        public EntityList<ProductVariant> ProductVariants { get; set; }
        public EntityList<RelatedProduct> RelatedProducts { get; set; }
        public EntityList<BundleProduct> BundleProducts { get; set; }
        public EntityList<LocalOptionGroup> LocalOptionGroups { get; set; }
        public EntityList<LocalOption> LocalOptions { get; set; }
        public EntityList<Order> Orders { get; set; }
        #endregion

        #region Construction
        public Catalog()
        {
            // An empty type array makes GetConstructor look up the public parameterless
            // constructor, so every IEntityList property type needs one.
            Type[] constructorArgumentTypes = new Type[] { };
            foreach (PropertyInfo property in typeof(Catalog).GetProperties())
            {
                // Properties are picked by type, not by name, so a new EntityList property is
                // created here and reset in Reset without further code, but GetEntityList still
                // needs its own case for it.
                if (typeof(IEntityList).IsAssignableFrom(property.PropertyType))
                {
                    property.SetValue(this, property.PropertyType.GetConstructor(constructorArgumentTypes).Invoke(null), null);
                }
            }
        }
        #endregion

        #region Methods
        public IEntityList GetEntityList(CatalogContents contents)
        {
            switch (contents)
            {
                case CatalogContents.Manufacturers: return this.Manufacturers;
                case CatalogContents.Categories: return this.Categories;
                case CatalogContents.CustomerGroups: return this.CustomerGroups;
                case CatalogContents.Customers: return this.Customers;
                case CatalogContents.CustomerAddresses: return this.CustomerAddresses;
                case CatalogContents.OptionGroups: return this.OptionGroups;
                case CatalogContents.Options: return this.Options;
                case CatalogContents.ProductClasses: return this.ProductClasses;
                case CatalogContents.Attributes: return this.Attributes;
                case CatalogContents.AttributeOptions: return this.AttributeOptions;
                case CatalogContents.AttributeIntervals: return this.AttributeIntervals;
                case CatalogContents.ProductClassXAttributes: return this.ProductClassXAttributes;
                case CatalogContents.Products: return this.Products;
                case CatalogContents.ProductAttributeValues: return this.ProductAttributeValues;
                case CatalogContents.ProductImages: return this.ProductImages;
                case CatalogContents.ProductFiles: return this.ProductFiles;
                case CatalogContents.ProductVariants: return this.ProductVariants;
                case CatalogContents.RelatedProducts: return this.RelatedProducts;
                case CatalogContents.BundleProducts: return this.BundleProducts;
                case CatalogContents.LocalOptionGroups: return this.LocalOptionGroups;
                case CatalogContents.LocalOptions: return this.LocalOptions;
                case CatalogContents.Orders: return this.Orders;
            }
            // A CatalogContents value with no case, such as a combination of several flags, yields
            // null, which HasUpdates skips.
            return null;
        }
        public bool HasUpdates(CatalogContents contents)
        {
            foreach (CatalogContents contentsItem in Enum.GetValues(typeof(CatalogContents)))
            {
                // contents is treated as a bit set: for example Customers | Orders selects every
                // defined value sharing a bit with it, and the first selected list that has
                // updates ends the loop with true.
                if ((contents & contentsItem) > 0)
                {
                    IEntityList list = this.GetEntityList(contentsItem);
                    if (list != null && list.HasUpdates)
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        public void Reset()
        {
            foreach (PropertyInfo property in typeof(Catalog).GetProperties())
            {
                if (typeof(IEntityList).IsAssignableFrom(property.PropertyType))
                {
                    IEntityList list = (IEntityList)property.GetValue(this, null);
                    // Unlike HasUpdates, this takes no selection and covers every list property at
                    // once.
                    list.ResetToSynchronized();
                }
            }
        }
        #endregion
    }
}
