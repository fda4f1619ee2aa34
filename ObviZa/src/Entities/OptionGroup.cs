/*
 * Holds an option group's name and type, both passed to the hash helper; Type alone is not
 * nullable.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class OptionGroup : EntityBase<OptionGroup>
    {
        public LocalizableString Name { get; set; }
        public OptionGroupType Type { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(Name, Type);
        }
    }
}
