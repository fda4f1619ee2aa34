/*
 * Attribute validation kinds; None is zero, so it is the default value.
 */
namespace ObviZa.SynchronizationService
{
    public enum AttributeValidator
    {
        None = 0,
        Number = 1,
        ISBN = 2,
        GTIN = 3,
        ManufacturerSKU = 4
    }
}
