/*
 * Attaches one image to a product with a default flag and a sort position, and passes all four
 * properties to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class ProductImage : EntityBase<ProductImage>
    {
        public string ProductId { get; set; }
        public ImageInfo OriginalImage { get; set; }
        public bool? IsDefaultImage { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(ProductId, OriginalImage, IsDefaultImage, SortIndex);
        }
    }
}
