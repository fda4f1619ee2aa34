/*
 * Plain data carrier for one line of an order. It does not derive from EntityBase, so it has no
 * hash or state tracking of its own.
 */
namespace ObviZa.SynchronizationService.Entities
{
    public class OrderItem
    {
        public int Id { get; set; }
        public int OrderId { get; set; }
        public int? ParentOrderItemId { get; set; }
        public string CategoryName { get; set; }
        public string ProductCode { get; set; }
        public string ProductName { get; set; }
        public int Quantity { get; set; }
        public decimal Price { get; set; }
        public decimal Discount { get; set; }
        public decimal CustomerCurrencyDiscount { get; set; }
        public decimal Total { get; set; }
        /// <summary>
        /// Items can nest through this array, so any walk over an order has to recurse into it.
        /// </summary>
        public OrderItem[] BundledItems { get; set; }
        public OrderItemOption[] Options { get; set; }
        public OrderItemLocalOption[] LocalOptions { get; set; }
    }
}
