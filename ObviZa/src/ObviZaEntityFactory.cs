/*
 * Copies an order read from a SOAP reply into a local Order: its billing and shipping addresses
 * and a tree of order lines with their options and local options. FillOrder fills an existing
 * Order in place and calls CreateOrderItem for each line, which recurses into bundled lines and
 * carries the order id down to all of them. Null addresses and null arrays in the reply are
 * replaced by empty ones, so a reply lacking an address or an item list still fills the order.
 */
using System;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Builds local entities from what the shop's get() returns (the orders strategy).
    /// </summary>
    public class ObviZaEntityFactory
    {
        public virtual void FillOrder(Order order, scSoapApiOrder scOrder)
        {
            // The shop's numeric id is stored twice, as ObviZaId and as its decimal string in Id,
            // so order 1042 gets Id "1042".
            order.ObviZaId = scOrder.OrderId;
            order.Id = scOrder.OrderId.ToString();
            order.OrderStatusId = scOrder.OrderStatus;
            order.CustomerEmail = scOrder.OrderCustomerEmail;
            order.CustomerInstructions = scOrder.OrderCustomerInstructions;
            order.Total = scOrder.OrderTotal;
            // A missing billing address becomes an empty one, so every billing field is
            // overwritten with null rather than left as it was.
            scSoapApiOrderAddress billing = scOrder.OrderBillingAddress ?? new scSoapApiOrderAddress();
            order.BillingFirstName = billing.AddressFirstName;
            order.BillingLastName = billing.AddressLastName;
            order.BillingCompany = billing.AddressCompany;
            order.BillingPhone = billing.AddressPhone;
            order.BillingFax = billing.AddressFax;
            order.BillingAddress1 = billing.AddressStreet1;
            order.BillingCity = billing.AddressCity;
            order.BillingVatNumber = billing.AddressVatNumber;
            // Without a shipping address the goods go to the billing address.
            order.ShipToBillingAddress = scOrder.OrderShippingAddress == null ? 1 : 0;
            // Falling back to the billing object makes each shipping field equal its billing
            // counterpart when the reply has no shipping address.
            scSoapApiOrderAddress shipping = scOrder.OrderShippingAddress ?? billing;
            order.ShippingFirstName = shipping.AddressFirstName;
            order.ShippingLastName = shipping.AddressLastName;
            order.ShippingCompany = shipping.AddressCompany;
            order.ShippingPhone = shipping.AddressPhone;
            order.ShippingAddress1 = shipping.AddressStreet1;
            order.ShippingCity = shipping.AddressCity;
            // A null item array yields an empty Items array, never null.
            order.Items = (scOrder.OrderItems ?? new scSoapApiOrderItem[0]).Select(i => CreateOrderItem(scOrder.OrderId, i)).ToArray();
        }

        /// <summary>
        /// The order id comes from the enclosing order rather than from the wire item, and bundled
        /// lines recurse with that same id to whatever depth the reply nests them.
        /// </summary>
        protected virtual OrderItem CreateOrderItem(int orderId, scSoapApiOrderItem item)
        {
            // Price modifier types map by name with case ignored but underscores kept, so a wire
            // name must equal a local name apart from case; group types go through
            // ToOptionGroupType instead. Local options read the same wire fields as options,
            // taking OrderItemOptionId as their LocalOptionId.
            return new OrderItem
            {
                Id = item.OrderItemId,
                OrderId = orderId,
                CategoryName = item.OrderItemCategoryName,
                ProductCode = item.OrderItemProductCode,
                ProductName = item.OrderItemProductName,
                Quantity = item.OrderItemQty,
                Price = item.OrderItemPrice,
                Discount = item.OrderItemDiscount,
                CustomerCurrencyDiscount = item.OrderItemCustomerCurrencyDiscount,
                Total = item.OrderItemTotal,
                BundledItems = (item.OrderItemBundledItems ?? new scSoapApiOrderItem[0]).Select(i => CreateOrderItem(orderId, i)).ToArray(),
                Options = (item.OrderItemOptions ?? new scSoapApiOrderItemOption[0]).Select(o => new OrderItemOption
                {
                    OptionId = o.OrderItemOptionId,
                    GroupType = ToOptionGroupType(o.OrderItemOptionGroupType),
                    GroupName = o.OrderItemOptionGroupName,
                    Name = o.OrderItemOptionName,
                    PriceModifierType = (OptionPriceModifierType)Enum.Parse(typeof(OptionPriceModifierType), o.OrderItemOptionPriceModType.ToString(), true),
                    PriceModifierValue = o.OrderItemOptionPriceModValue,
                    Price = o.OrderItemOptionPrice,
                    CustomerCurrencyPrice = o.OrderItemOptionCustomerCurrencyPrice,
                    UserText = o.OrderItemOptionUserText,
                    CustomData = o.OrderItemOptionCustomData
                }).ToArray(),
                LocalOptions = (item.OrderItemLocalOptions ?? new scSoapApiOrderItemLocalOption[0]).Select(o => new OrderItemLocalOption
                {
                    LocalOptionId = o.OrderItemOptionId,
                    GroupType = ToOptionGroupType(o.OrderItemOptionGroupType),
                    GroupName = o.OrderItemOptionGroupName,
                    Name = o.OrderItemOptionName,
                    PriceModifierType = (OptionPriceModifierType)Enum.Parse(typeof(OptionPriceModifierType), o.OrderItemOptionPriceModType.ToString(), true),
                    PriceModifierValue = o.OrderItemOptionPriceModValue,
                    Price = o.OrderItemOptionPrice,
                    CustomerCurrencyPrice = o.OrderItemOptionCustomerCurrencyPrice,
                    UserText = o.OrderItemOptionUserText,
                    CustomData = o.OrderItemOptionCustomData
                }).ToArray()
            };
        }

        /// <summary>
        /// The wire and the local enums list the group types in other orders: map by name
        /// (PRICE_MODIFIER = PriceModifier).
        /// </summary>
        protected static OptionGroupType ToOptionGroupType(scSoapApiOrderItemOptionGroupType type)
        {
            // Underscores are stripped and case ignored before the lookup; a wire name with no
            // local match makes Enum.Parse throw ArgumentException, which stops FillOrder for the
            // whole order.
            return (OptionGroupType)Enum.Parse(typeof(OptionGroupType), type.ToString().Replace("_", ""), true);
        }
    }
}
