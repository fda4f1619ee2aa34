/*
 * Holds only a product class's localized name, which is all it passes to the base hash string
 * helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class ProductClass : EntityBase<ProductClass>
    {
        public LocalizableString Name { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(Name);
        }
    }
}
