/*
 * Describes an option group that belongs to one product, with a localizable name, an optional type
 * and an optional sort position, and gives the base entity class the values its hash string is
 * computed from.
 */
using System;

namespace ObviZa.SynchronizationService.Entities
{
    public class LocalOptionGroup : EntityBase<LocalOptionGroup>
    {
        #region Private fields
        private string m_ProductId;
        private LocalizableString m_Name;
        private OptionGroupType? m_Type;
        private int? m_SortIndex;
        #endregion

        #region Properties
        public string ProductId { get => m_ProductId; set => m_ProductId = value; }
        public LocalizableString Name { get => m_Name; set => m_Name = value; }
        public OptionGroupType? Type { get => m_Type; set => m_Type = value; }
        public int? SortIndex { get => m_SortIndex; set => m_SortIndex = value; }
        #endregion

        #region Construction
        public LocalOptionGroup()
            : base()
        { }
        #endregion

        #region Methods
        /// <summary>
        /// The hash string is built from all four own properties; a property added later is left
        /// out of it unless it is listed here too.
        /// </summary>
        protected override string GetHashString()
        {
            return this.GetHashString(
                this.ProductId,
                this.Name,
                this.Type,
                this.SortIndex
            );
        }
        #endregion
    }
}
