/*
 * Holds one choice within an option group: its name, a price modifier given as type and value, a
 * required flag and a sort position. All six go to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class Option : EntityBase<Option>
    {
        public string OptionGroupId { get; set; }
        public LocalizableString Name { get; set; }
        public OptionPriceModifierType? PriceModifierType { get; set; }
        public decimal? PriceModifierValue { get; set; }
        public bool? IsRequired { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(OptionGroupId, Name, PriceModifierType, PriceModifierValue, IsRequired, SortIndex);
        }
    }
}
