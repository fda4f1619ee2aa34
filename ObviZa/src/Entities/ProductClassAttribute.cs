/*
 * Holds one product class attribute: its owning class id, localizable name, optional type,
 * validator and sort index, and custom data.
 */
namespace ObviZa.SynchronizationService.Entities
{
    public class ProductClassAttribute : EntityBase<ProductClassAttribute>
    {
        public string ProductClassId
        {
            get;
            set;
        }

        public LocalizableString Name
        {
            get;
            set;
        }

        public ProductClassAttributeType? Type
        {
            get;
            set;
        }

        public ProductClassAttributeValidator? Validator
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
        /// All six properties, the nullable ones included, are passed to the base GetHashString as
        /// the values its hash string is built from.
        /// </summary>
        protected override string GetHashString()
        {
            return GetHashString(ProductClassId, Name, Type, Validator, SortIndex, CustomData);
        }

        #endregion
    }
}
