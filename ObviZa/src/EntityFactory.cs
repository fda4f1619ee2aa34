/*
 * Turns data-reader rows into catalog entities by reflection, and attaches child rows such as
 * option groups, wholesale prices and variant options to entities already held in a catalog.
 * Create<T> walks the row's columns, renames each through the alias table or the ImageUri rule,
 * and hands it to SetMember, which finds a writable property or public field and stores Convert's
 * result. The Update...ImageData methods run against a reader row after the entity exists, copying
 * binary ImageData into the ImageInfo that Convert built from the URI column. The catalog
 * Update... methods need the parent entity already in the catalog, or the row is dropped.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Reflection;
using ObviZa.SynchronizationService.Entities;

namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Builds entities from the rows of an IDataProvider: each column fills the property of the
    /// same name (case ignored); an ...ImageUri column fills the image, a text column meant for a
    /// LocalizableString goes in under Culture.
    /// </summary>
    public class EntityFactory : IEntityFactory
    {
        /// <summary>
        /// Checked before the ImageUri rule and with case ignored, so a column named groupid also
        /// lands on CustomerGroupId; two columns that map to Image both write it, the later one
        /// winning.
        /// </summary>
        private static readonly Dictionary<string, string> ColumnAliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "GroupID", "CustomerGroupId" }, { "CategoryImageUri", "Image" }, { "ManufacturerImageUri", "Image" },
        };

        /// <summary>
        /// Culture tag given to every LocalizableString that Convert builds; set it before reading
        /// rows, since values already built keep the tag they got.
        /// </summary>
        public string Culture { get; set; } = "bg";

        /// <summary>
        /// Needs a public parameterless constructor; each NULL column and each column with no
        /// matching member leaves the entity's constructor default, and when two columns resolve to
        /// the same member the later column in the reader wins.
        /// </summary>
        public T Create<T>(DbDataReader reader) where T : new()
        {
            T entity = new T();
            for (int i = 0; i < reader.FieldCount; i++)
            {
                string name = reader.GetName(i);
                object value = reader.GetValue(i);
                // Skipping DBNull keeps nullable members null and others at their defaults, rather
                // than passing DBNull on to Convert.
                if (value == null || value is DBNull) continue;
                string alias;
                if (ColumnAliases.TryGetValue(name, out alias)) name = alias;
                else if (name.Equals("ImageUri", StringComparison.OrdinalIgnoreCase)) name = typeof(T).GetProperty("OriginalImage") != null ? "OriginalImage" : "Image";
                SetMember(entity, name, value);
            }
            return entity;
        }

        protected virtual void SetMember(object entity, string name, object value)
        {
            // IgnoreCase lets a PRODUCTID column fill ProductId; Public and Instance must be in
            // the mask too, or no member is found.
            const BindingFlags flags = BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase;
            PropertyInfo property = entity.GetType().GetProperty(name, flags);
            // Fields are only tried when no property matches, so a property hides a field of the
            // same name.
            FieldInfo field = property == null ? entity.GetType().GetField(name, flags) : null;
            Type type = property != null ? property.PropertyType : field != null ? field.FieldType : null;
            // Unknown columns and properties without a setter are skipped without error, so extra
            // columns in a query do no harm.
            if (type == null || (property != null && !property.CanWrite)) return;
            object converted = Convert(value, type);
            if (property != null) property.SetValue(entity, converted, null); else field.SetValue(entity, converted);
        }

        protected virtual object Convert(object value, Type type)
        {
            // Nullable members convert to their underlying type: an int? SortIndex receives a
            // boxed int, which SetValue stores into the nullable.
            Type target = Nullable.GetUnderlyingType(type) ?? type;
            // Strings are trimmed, so a padded value "AB  " becomes "AB".
            if (target == typeof(string)) return System.Convert.ToString(value).Trim();
            if (target == typeof(LocalizableString)) return new LocalizableString(Culture, System.Convert.ToString(value).Trim());
            // An empty URI gives no ImageInfo at all, so a later UpdateImageData call finds null
            // and attaches no bytes.
            if (target == typeof(ImageInfo)) return string.IsNullOrEmpty(System.Convert.ToString(value)) ? null : new ImageInfo { ImageUri = System.Convert.ToString(value) };
            // Enums need a numeric value: 2 becomes the enum value 2, not checked against the
            // defined members, while a name string such as "Active" makes ToInt32 throw
            // FormatException.
            if (target.IsEnum) return Enum.ToObject(target, System.Convert.ToInt32(value));
            // Booleans pass through an int: 0 is false and any other number true; a bool value
            // also works, but the string "true" throws FormatException.
            if (target == typeof(bool)) return System.Convert.ToBoolean(System.Convert.ToInt32(value));
            // Everything else converts with invariant culture, so the string "1.5" becomes decimal
            // 1.5 on any machine; a decimal 2.5 sent to an int member becomes 2, as Convert rounds
            // half to even.
            return System.Convert.ChangeType(value, target, System.Globalization.CultureInfo.InvariantCulture);
        }

        private static string Text(DbDataReader reader, string column)
        {
            // GetOrdinal fails when the column is absent, so callers must select every column they
            // name here.
            int ordinal = reader.GetOrdinal(column);
            // NULL gives null rather than an empty string; any other value is trimmed.
            return reader.IsDBNull(ordinal) ? null : System.Convert.ToString(reader.GetValue(ordinal)).Trim();
        }

        private static decimal? Number(DbDataReader reader, string column)
        {
            int ordinal = reader.GetOrdinal(column);
            // NULL stays null, so a missing price is not read as 0.
            return reader.IsDBNull(ordinal) ? (decimal?)null : System.Convert.ToDecimal(reader.GetValue(ordinal));
        }

        private static void UpdateImageData(ImageInfo image, DbDataReader reader)
        {
            // Image is null when the entity's URI column was empty or NULL, and then no bytes are
            // attached.
            if (image == null) return;
            // Matches ImageData by name with case ignored; the value must be a byte array or the
            // cast throws, and if several such columns are non-null the last one wins.
            for (int i = 0; i < reader.FieldCount; i++)
                if (reader.GetName(i).Equals("ImageData", StringComparison.OrdinalIgnoreCase) && !reader.IsDBNull(i))
                {
                    image.ImageData = (byte[])reader.GetValue(i);
                    // A NULL ImageData leaves ImageData and HasImageData as they were.
                    image.HasImageData = true;
                }
        }

        public Manufacturer CreateManufacturer(DbDataReader reader) { return Create<Manufacturer>(reader); }
        public void UpdateManufacturerImageData(Manufacturer manufacturer, DbDataReader reader) { UpdateImageData(manufacturer.Image, reader); }
        public Category CreateCategory(DbDataReader reader) { return Create<Category>(reader); }
        public void UpdateCategoryImageData(Category category, DbDataReader reader) { UpdateImageData(category.Image, reader); }
        public CustomerGroup CreateCustomerGroup(DbDataReader reader) { return Create<CustomerGroup>(reader); }
        public Customer CreateCustomer(DbDataReader reader) { return Create<Customer>(reader); }
        public CustomerAddress CreateCustomerAddress(DbDataReader reader) { return Create<CustomerAddress>(reader); }
        public OptionGroup CreateOptionGroup(DbDataReader reader) { return Create<OptionGroup>(reader); }
        public Option CreateOption(DbDataReader reader) { return Create<Option>(reader); }
        public ProductClass CreateProductClass(DbDataReader reader) { return Create<ProductClass>(reader); }
        public Entities.Attribute CreateAttribute(DbDataReader reader) { return Create<Entities.Attribute>(reader); }
        public AttributeOption CreateAttributeOption(DbDataReader reader) { return Create<AttributeOption>(reader); }
        public AttributeInterval CreateAttributeInterval(DbDataReader reader) { return Create<AttributeInterval>(reader); }
        public ProductClassXAttribute CreateProductClassXAttribute(DbDataReader reader) { return Create<ProductClassXAttribute>(reader); }
        public Product CreateProduct(DbDataReader reader) { return Create<Product>(reader); }
        public ProductAttributeValue CreateProductAttributeValue(DbDataReader reader) { return Create<ProductAttributeValue>(reader); }

        /// <summary>
        /// Each row adds one option group id to its product without a duplicate check, so a
        /// repeated row adds the id twice; a row whose product is not in the catalog is ignored, so
        /// products must be loaded first.
        /// </summary>
        public void UpdateProductOptionGroups(DbDataReader reader, Catalog catalog)
        {
            Product product = catalog.Products.FindById(Text(reader, "ProductId"));
            if (product != null) product.OptionGroupIds.Add(Text(reader, "OptionGroupId"));
        }

        public void UpdateProductWholesalePrices(DbDataReader reader, Catalog catalog)
        {
            Product product = catalog.Products.FindById(Text(reader, "ProductId"));
            // CustomerGroupId is trimmed text and Price stays null when the column is NULL.
            if (product != null) product.WholesalePrices.Add(new CustomerGroupPrice { CustomerGroupId = Text(reader, "CustomerGroupId"), Price = Number(reader, "Price") });
        }

        public ProductImage CreateProductImage(DbDataReader reader) { return Create<ProductImage>(reader); }
        /// <summary>
        /// Product images and variants keep their bytes in OriginalImage, while manufacturers and
        /// categories use Image.
        /// </summary>
        public void UpdateProductImageData(ProductImage productImage, DbDataReader reader) { UpdateImageData(productImage.OriginalImage, reader); }
        public void UpdateProductVariantImageData(ProductVariant productVariant, DbDataReader reader) { UpdateImageData(productVariant.OriginalImage, reader); }
        public ProductFile CreateProductFile(DbDataReader reader) { return Create<ProductFile>(reader); }
        public ProductVariant CreateProductVariant(DbDataReader reader) { return Create<ProductVariant>(reader); }

        public void UpdateProductVariantOptions(DbDataReader reader, Catalog catalog)
        {
            ProductVariant variant = catalog.ProductVariants.FindById(Text(reader, "ProductVariantId"));
            // Keyed by ProductVariantId, so variants must already be in catalog.ProductVariants or
            // the row is dropped; repeated rows add the id again.
            if (variant != null) variant.OptionIds.Add(Text(reader, "OptionId"));
        }

        public void UpdateProductVariantLocalOptions(DbDataReader reader, Catalog catalog)
        {
            ProductVariant variant = catalog.ProductVariants.FindById(Text(reader, "ProductVariantId"));
            if (variant != null) variant.LocalOptionIds.Add(Text(reader, "LocalOptionId"));
        }

        public void UpdateProductVariantWholesalePrices(DbDataReader reader, Catalog catalog)
        {
            ProductVariant variant = catalog.ProductVariants.FindById(Text(reader, "ProductVariantId"));
            // Same shape as the product wholesale price rows, attached to the variant instead.
            if (variant != null) variant.WholesalePrices.Add(new CustomerGroupPrice { CustomerGroupId = Text(reader, "CustomerGroupId"), Price = Number(reader, "Price") });
        }

        public RelatedProduct CreateRelatedProduct(DbDataReader reader) { return Create<RelatedProduct>(reader); }
        public BundleProduct CreateBundleProduct(DbDataReader reader) { return Create<BundleProduct>(reader); }
        public LocalOptionGroup CreateLocalOptionGroup(DbDataReader reader) { return Create<LocalOptionGroup>(reader); }
        public LocalOption CreateLocalOption(DbDataReader reader) { return Create<LocalOption>(reader); }
        public Order CreateOrder(DbDataReader reader) { return Create<Order>(reader); }
    }
}
