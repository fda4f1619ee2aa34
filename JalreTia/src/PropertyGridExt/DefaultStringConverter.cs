/*
 * Shows a null or empty string property as "<Default>" in the property grid and returns any other
 * value unchanged.
 */
using System;
using System.ComponentModel;

namespace JalreTia.PropertyGridExt
{
    class DefaultStringConverter : StringConverter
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
            // A null value passes the first comparison and is caught by the null check, so both
            // null and "" display as <Default>.
            if(((string)value == "") || (value == null) || (value.ToString().Length == 0))
                return "<Default>";
            return value;
        }
    }
}
