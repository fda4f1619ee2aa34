/*
 * Mirrors Option field for field, but belongs to a local option group through LocalOptionGroupId
 * instead of an option group. All six properties go to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class LocalOption : EntityBase<LocalOption>
    {
        public string LocalOptionGroupId { get; set; }
        public LocalizableString Name { get; set; }
        public OptionPriceModifierType? PriceModifierType { get; set; }
        public decimal? PriceModifierValue { get; set; }
        public bool? IsRequired { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(LocalOptionGroupId, Name, PriceModifierType, PriceModifierValue, IsRequired, SortIndex);
        }
    }
}
