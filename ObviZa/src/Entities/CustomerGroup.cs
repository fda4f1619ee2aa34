/*
 * Holds a customer group's localized name and sort position, and passes both to the base class's
 * hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class CustomerGroup : EntityBase<CustomerGroup>
    {
        public LocalizableString Name { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(Name, SortIndex);
        }
    }
}
