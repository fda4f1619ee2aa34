/*
 * Converts enum values to and from display strings for a property grid, using each field's
 * DescriptionAttribute text when it has one and the field name otherwise. The enum type captured
 * in the constructor drives every lookup, so ConvertTo and ConvertFrom round-trip as long as no
 * two fields share a description.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;

namespace JalreTia
{
        /// <summary>
        /// A custom converter to display description attribute for enums instead of their values in property grid.
        /// </summary>
        class EnumTypeConverter : EnumConverter
        {
            private Type _enumType;

            public EnumTypeConverter(Type type)
                : base(type)
            {
                _enumType = type;
            }

            public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
            {
                return destType == typeof(string);
            }

            public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
            {
                // Finds the field by the value's name so its attributes can be read; a field Red
                // carrying Description "Deep red" makes this return "Deep red", and one without
                // the attribute returns "Red".
                FieldInfo fi = _enumType.GetField(Enum.GetName(_enumType, value));
                DescriptionAttribute dna = (DescriptionAttribute)Attribute.GetCustomAttribute(fi, typeof(DescriptionAttribute));

                if (dna != null)
                    return dna.Description;
                else
                    return value.ToString();
            }

            public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType)
            {
                return srcType == typeof(string);
            }

            public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
            {
                // Scans the type's public fields for a description equal to the input and parses
                // the first match's name; with no match the input is parsed as a plain member
                // name, and Enum.Parse throws if it is neither.
                foreach (FieldInfo fi in _enumType.GetFields())
                {
                    DescriptionAttribute dna = (DescriptionAttribute)Attribute.GetCustomAttribute(fi, typeof(DescriptionAttribute));
                    if (dna != null && (string)value == dna.Description)
                        return Enum.Parse(_enumType, fi.Name);
                }

                return Enum.Parse(_enumType, (string)value);
            }
        }
}
