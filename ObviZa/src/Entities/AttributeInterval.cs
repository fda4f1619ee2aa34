/*
 * Describes one named numeric range, From to To, of the attribute that AttributeId names, and
 * passes all five properties to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class AttributeInterval : EntityBase<AttributeInterval>
    {
        public string AttributeId { get; set; }
        public LocalizableString Name { get; set; }
        public decimal? From { get; set; }
        public decimal? To { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(AttributeId, Name, From, To, SortIndex);
        }
    }
}
