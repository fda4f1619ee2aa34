/*
 * Holds a product's class, code, localized name and description, category, manufacturer, active
 * flag, price, weight and quantity. It also holds its option group ids and customer-group
 * wholesale prices, and passes all twelve to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class Product : EntityBase<Product>
    {
        public string ProductClassId { get; set; }
        public string Code { get; set; }
        public LocalizableString Name { get; set; }
        public LocalizableString Description { get; set; }
        public string CategoryId { get; set; }
        public string ManufacturerId { get; set; }
        public bool? IsActive { get; set; }
        public decimal? Price { get; set; }
        public decimal? Weight { get; set; }
        public decimal? Quantity { get; set; }
        /// <summary>
        /// Both lists start empty on a new instance rather than null, though a setter can still
        /// assign null.
        /// </summary>
        public List<string> OptionGroupIds { get; set; } = new List<string>();
        public List<CustomerGroupPrice> WholesalePrices { get; set; } = new List<CustomerGroupPrice>();
        protected override string GetHashString()
        {
            return GetHashString(ProductClassId, Code, Name, Description, CategoryId, ManufacturerId, IsActive, Price, Weight, Quantity, OptionGroupIds, WholesalePrices);
        }
    }
}
