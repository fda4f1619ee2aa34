/*
 * Records that one product is related to another, with an optional sort position; these three
 * values are what GetHashString passes to the base hash builder.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class RelatedProduct : EntityBase<RelatedProduct>
    {
        public string ProductId { get; set; }
        public string RelatedProductId { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(ProductId, RelatedProductId, SortIndex);
        }
    }
}
