/*
 * Makes the property grid show any collection value as the fixed localized text "< Collection...
 * >", whatever the value holds. Conversion is offered only to string.
 */
using System;
using System.ComponentModel;

namespace JalreTia
{
    class CollectionTypeConverter : TypeConverter
    {
        // Override the CanConvertTo method of TypeConverter.
        public override bool CanConvertTo(ITypeDescriptorContext context, System.Type destType)
        {
            return destType == typeof(string);
        }

        // Override the ConvertTo method of TypeConverter.
        public override object ConvertTo(ITypeDescriptorContext context,
            System.Globalization.CultureInfo culture, object value, System.Type destType)
        {
            return "< " + GlobalData.TranslateManager.Localize("Collection") + "... >";
        }
    }

}
