/*
 * Holds one catalog attribute's settings: its code, localized name and unit, type and validator,
 * filtering, search, compare and display flags, and sort position. It hands the base class the
 * values for its hash string.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class Attribute : EntityBase<Attribute>
    {
        public string Code { get; set; }
        public LocalizableString Name { get; set; }
        public LocalizableString Unit { get; set; }
        public AttributeType? Type { get; set; }
        public AttributeValidator? Validator { get; set; }
        public bool? IsFilterable { get; set; }
        public AttributeFilterWidget? FilterWidget { get; set; }
        public bool? FilterWidgetShowCounts { get; set; }
        public bool? FilterWidgetHideIrrelevant { get; set; }
        public bool? IsSearchable { get; set; }
        public bool? IsComparable { get; set; }
        public bool? ApplyToAllProducts { get; set; }
        public bool? ShowAfterDescription { get; set; }
        public bool? ShowInTab { get; set; }
        public int? SortIndex { get; set; }
        /// <summary>
        /// Passes every property declared here, in declaration order, to the base helper. A
        /// property added to the class must also be added to this call to be passed along.
        /// </summary>
        protected override string GetHashString()
        {
            return GetHashString(Code, Name, Unit, Type, Validator, IsFilterable, FilterWidget, FilterWidgetShowCounts, FilterWidgetHideIrrelevant, IsSearchable, IsComparable, ApplyToAllProducts, ShowAfterDescription, ShowInTab, SortIndex);
        }
    }
}
