/*
 * Holds one value of a product class attribute: its attribute id, localizable display text,
 * optional sort index and custom data.
 */
namespace ObviZa.SynchronizationService.Entities
{
    public class ProductClassAttributeValue : EntityBase<ProductClassAttributeValue>
    {
        public string ProductClassAttributeId
        {
            get;
            set;
        }

        public LocalizableString DisplayText
        {
            get;
            set;
        }

        public int? SortIndex
        {
            get;
            set;
        }

        public string CustomData
        {
            get;
            set;
        }

        #region Overrides

        /// <summary>
        /// These four properties are the values handed to the base GetHashString.
        /// </summary>
        protected override string GetHashString()
        {
            return GetHashString(ProductClassAttributeId, DisplayText, SortIndex, CustomData);
        }

        #endregion
    }
}
