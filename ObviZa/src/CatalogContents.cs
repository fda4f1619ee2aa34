/*
 * Names each kind of catalog content as one bit, so a set of kinds is a bitwise OR of members and
 * membership is tested with a mask. Bits 0 through 21 are used, one per plural member. Each
 * singular member is an alias sharing its plural's value, not a bit of its own, so Enum.ToString
 * or GetName may give either spelling for the same value.
 */
using System;

namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// The kinds of catalog content a run synchronizes, one bit each. The singular names are the
    /// spelling 033's adapter uses; each shares the value of its plural.
    /// </summary>
    [Flags]
    public enum CatalogContents
    {
        /// <summary>
        /// Zero is the empty set. Any value contains zero, so HasFlag(None) is true for every
        /// value; test for None by equality instead.
        /// </summary>
        None = 0,
        Manufacturers = 1 << 0,
        Categories = 1 << 1,
        CustomerGroups = 1 << 2,
        Customers = 1 << 3,
        CustomerAddresses = 1 << 4,
        OptionGroups = 1 << 5,
        Options = 1 << 6,
        ProductClasses = 1 << 7,
        Attributes = 1 << 8,
        AttributeOptions = 1 << 9,
        AttributeIntervals = 1 << 10,
        ProductClassXAttributes = 1 << 11,
        Products = 1 << 12,
        ProductAttributeValues = 1 << 13,
        ProductImages = 1 << 14,
        ProductFiles = 1 << 15,
        ProductVariants = 1 << 16,
        RelatedProducts = 1 << 17,
        BundleProducts = 1 << 18,
        LocalOptionGroups = 1 << 19,
        LocalOptions = 1 << 20,
        Orders = 1 << 21,
        Manufacturer = Manufacturers, Category = Categories, CustomerGroup = CustomerGroups, Customer = Customers,
        CustomerAddress = CustomerAddresses, OptionGroup = OptionGroups, Option = Options, ProductClass = ProductClasses,
        Attribute = Attributes, AttributeOption = AttributeOptions, AttributeInterval = AttributeIntervals,
        ProductClassXAttribute = ProductClassXAttributes, Product = Products, ProductAttributeValue = ProductAttributeValues,
        ProductImage = ProductImages, ProductFile = ProductFiles, ProductVariant = ProductVariants,
        RelatedProduct = RelatedProducts, BundleProduct = BundleProducts, LocalOptionGroup = LocalOptionGroups,
        LocalOption = LocalOptions, Order = Orders,
        /// <summary>
        /// (1 &lt;&lt; 22) - 1 sets bits 0 through 21, exactly the 22 plural members, so All &amp;
        /// x equals x for any combination of them.
        /// </summary>
        All = (1 << 22) - 1,
    }
}
