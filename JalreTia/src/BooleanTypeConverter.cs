/*
 * Shows bool values in the property grid as localized Yes or No and parses them back: ConvertFrom
 * gives true for the localized Yes or the literal "true", and false for any other string.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace JalreTia
{
    class BooleanTypeConverter : BooleanConverter
    {
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destType)
        {
            if ((bool)value == false)
                return GlobalData.TranslateManager.Localize("No");
            return GlobalData.TranslateManager.Localize("Yes");
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            return ((string)value == GlobalData.TranslateManager.Localize("Yes") || ((string)value) == "true");  
        }
    }
}
