/*
 * Describes one purchasable variant of a product, with its own code, price, weight, quantity,
 * default flag and image. It also holds the option ids, local option ids and wholesale prices that
 * set it apart, and passes all ten properties to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class ProductVariant : EntityBase<ProductVariant>
    {
        public string ProductId { get; set; }
        public string Code { get; set; }
        public decimal? Price { get; set; }
        public decimal? Weight { get; set; }
        public decimal? Quantity { get; set; }
        public bool? IsDefault { get; set; }
        public ImageInfo OriginalImage { get; set; }
        /// <summary>
        /// The three lists start empty, not null, on a new instance. OptionIds and LocalOptionIds
        /// refer to the two separate option kinds.
        /// </summary>
        public List<string> OptionIds { get; set; } = new List<string>();
        public List<string> LocalOptionIds { get; set; } = new List<string>();
        public List<CustomerGroupPrice> WholesalePrices { get; set; } = new List<CustomerGroupPrice>();
        protected override string GetHashString()
        {
            return GetHashString(ProductId, Code, Price, Weight, Quantity, IsDefault, OriginalImage, OptionIds, LocalOptionIds, WholesalePrices);
        }
    }
}
