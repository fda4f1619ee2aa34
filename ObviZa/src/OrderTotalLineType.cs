/*
 * Kinds of line in an order's totals; SubTotal is zero and therefore the default.
 */
namespace ObviZa.SynchronizationService
{
    public enum OrderTotalLineType
    {
        SubTotal = 0,
        Shipping = 1,
        Surchange = 2,
        Discount = 3,
        Coupon = 4,
        Tax = 5,
        Points = 6,
        Other = 7
    }
}
