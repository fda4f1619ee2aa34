namespace ObviZa.SynchronizationService.Entities
{
    /// <summary>
    /// Represents a single option purchased in an order
    /// </summary>
    public class OrderItemOption
    {
        /// <summary>
        /// Gets or sets the option id.
        /// </summary>
        /// <value>The option id.</value>
        public int OptionId { get; set; }

        /// <summary>
        /// Gets or sets the option group type.
        /// </summary>
        /// <value>The option group type.</value>
        public OptionGroupType GroupType { get; set; }

        /// <summary>
        /// Gets or sets the name of the option group.
        /// </summary>
        /// <value>The name of the option group.</value>
        public string GroupName { get; set; }

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the price modifier type.
        /// </summary>
        /// <value>The price modifier type.</value>
        public OptionPriceModifierType? PriceModifierType { get; set; }

        /// <summary>
        /// Gets or sets the price modifier value.
        /// </summary>
        /// <value>The price modifier value.</value>
        public decimal? PriceModifierValue { get; set; }
        
        /// <summary>
        /// Gets or sets actual option price in default currency.
        /// </summary>
        /// <value>The price.</value>
        public decimal Price { get; set; }

        /// <summary>
        /// Gets or sets actual option price in customer selected currency.
        /// </summary>
        /// <value>The customer currency price.</value>
        public decimal CustomerCurrencyPrice { get; set; }

        /// <summary>
        /// Gets or sets the user text.
        /// </summary>
        /// <value>The user text.</value>
        public string UserText { get; set; }

        /// <summary>
        /// Gets or sets the custom data.
        /// </summary>
        /// <value>The custom data.</value>
        public string CustomData { get; set; }
    }
}
