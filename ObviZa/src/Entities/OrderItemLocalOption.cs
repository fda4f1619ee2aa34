/*
 * Carries one option chosen on an order item as plain settable data. It does not derive from
 * EntityBase, so it has no hash or state.
 */
namespace ObviZa.SynchronizationService.Entities
{
    public class OrderItemLocalOption
    {
        public int LocalOptionId { get; set; }
        public OptionGroupType GroupType { get; set; }
        public string GroupName { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Both price modifier members are nullable and may be absent, while Price always holds a
        /// value, 0 by default.
        /// </summary>
        public OptionPriceModifierType? PriceModifierType { get; set; }
        public decimal? PriceModifierValue { get; set; }
        public decimal Price { get; set; }
        public decimal CustomerCurrencyPrice { get; set; }
        public string UserText { get; set; }
        public string CustomData { get; set; }
    }
}
