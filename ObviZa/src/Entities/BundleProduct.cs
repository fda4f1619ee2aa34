/*
 * Links a bundle product to one sub-product with a quantity, and passes all three values to the
 * base class's hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class BundleProduct : EntityBase<BundleProduct>
    {
        public string ProductId { get; set; }
        public string SubProductId { get; set; }
        public decimal? Quantity { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(ProductId, SubProductId, Quantity);
        }
    }
}
