namespace ObviZa.SynchronizationService.Entities
{
    /// <summary>
    /// Represents a product price defined for certain customer group
    /// </summary>
    public class CustomerGroupPrice
    {
        /// <summary>
        /// Gets or sets the customer group id.
        /// </summary>
        /// <value>The customer group id.</value>
        public string CustomerGroupId { get; set; }

        /// <summary>
        /// Gets or sets the price.
        /// </summary>
        /// <value>The price.</value>
        public decimal? Price { get; set; }
    }
}
