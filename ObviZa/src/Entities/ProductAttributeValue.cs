/*
 * Holds one value of a product attribute, which may be a plain string, an option id, a list of
 * values or a localizable string, and feeds all of these with the product and attribute ids into
 * the base class hash string. A change to any one of them therefore changes the array that
 * GetHashString hands to the base helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class ProductAttributeValue : EntityBase<ProductAttributeValue>
    {
        private string productId;
        private string attributeId;
        private string value;
        private string attributeOptionId;
        private List<string> multiValues;
        private LocalizableString localizableValue;

        public ProductAttributeValue()
            : base()
        {
            // The list starts empty rather than null, so GetHashString sees an empty string for it
            // unless a caller later sets MultiValues to null.
            MultiValues = new List<string>();
        }

        public string ProductId
        {
            get { return productId; }
            set { productId = value; }
        }

        public string AttributeId
        {
            get { return attributeId; }
            set { attributeId = value; }
        }

        public string Value
        {
            get { return value; }
            set { this.value = value; }
        }

        public string AttributeOptionId
        {
            get { return attributeOptionId; }
            set { attributeOptionId = value; }
        }

        public List<string> MultiValues
        {
            get { return multiValues; }
            set { multiValues = value; }
        }

        public LocalizableString LocalizableValue
        {
            get { return localizableValue; }
            set { localizableValue = value; }
        }

        protected override string GetHashString()
        {
            // The list is flattened into one comma-joined string before hashing: items "red" and
            // "blue" give "red,blue", an empty list gives an empty string, and a null list stays
            // null.
            string multiValuesString = MultiValues == null ? null : String.Join(",", MultiValues.ToArray());

            return GetHashString(new Object[] { ProductId, AttributeId, Value, AttributeOptionId, LocalizableValue, multiValuesString });
        }
    }
}
