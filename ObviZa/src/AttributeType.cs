/*
 * Lists the kinds of value an attribute holds; the System_ members cover price, manufacturer and
 * category.
 */
namespace ObviZa.SynchronizationService
{   
    public enum AttributeType
    {
        Text = 0,
        Select = 1,
        MultipleSelect = 2,
        LocalizableText = 3,
        RadioButtons = 4,
        Checkbox = 5,
        System_Price = 6,
        System_Manufacturer = 7,
        System_Category = 8
    }
}
