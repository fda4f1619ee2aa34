/*
 * Holds an order's status, customer email and instructions, total, billing and shipping contact
 * fields, and its line items. None of its properties is nullable.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class Order : EntityBase<Order>
    {
        public int OrderStatusId { get; set; }
        public int OperationsLogId { get; set; }
        public string CustomerEmail { get; set; }
        public string CustomerInstructions { get; set; }
        public decimal Total { get; set; }
        public int ShipToBillingAddress { get; set; }
        public string BillingFirstName { get; set; }
        public string BillingLastName { get; set; }
        public string BillingCompany { get; set; }
        public string BillingPhone { get; set; }
        public string BillingFax { get; set; }
        public string BillingAddress1 { get; set; }
        public string BillingCity { get; set; }
        public string BillingVatNumber { get; set; }
        public string ShippingFirstName { get; set; }
        public string ShippingLastName { get; set; }
        public string ShippingCompany { get; set; }
        public string ShippingPhone { get; set; }
        public string ShippingAddress1 { get; set; }
        public string ShippingCity { get; set; }
        /// <summary>
        /// Unlike the list properties on other entities, this array has no initializer, so a new
        /// Order starts with null Items.
        /// </summary>
        public OrderItem[] Items { get; set; }
        /// <summary>
        /// Only OrderStatusId, CustomerEmail and Total are passed here. The billing and shipping
        /// fields, instructions, OperationsLogId and Items are not.
        /// </summary>
        protected override string GetHashString()
        {
            return GetHashString(OrderStatusId, CustomerEmail, Total);
        }
    }
}
