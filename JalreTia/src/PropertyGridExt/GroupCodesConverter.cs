/*
 * Shows a semicolon-separated list as its number of entries, while conversion from text is left to
 * StringConverter.
 */
using System;
using System.ComponentModel;

namespace JalreTia.PropertyGridExt
{
    class GroupCodesConverter : StringConverter
    {
        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            return base.ConvertFrom(context, culture, value);
        }

        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            string[] ss = value.ToString().Split(new char[] { ';' });
            // This counts pieces minus one, so "A;B;" shows "2" and an empty string shows "0".
            return (ss.Length - 1).ToString("0");
        }
    }
}
