using System;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Marks whether a setting may be shown in the property grid; the grid shows it only where the
    /// plug-in's matching _X switch is on as well.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class VisibleAttribute : Attribute
    {
        public bool Visible { get; private set; }
        public bool ReadOnly { get; private set; }
        public bool Required { get; private set; }

        public VisibleAttribute(bool visible, bool readOnly, bool required)
        {
            Visible = visible;
            ReadOnly = readOnly;
            Required = required;
        }
    }

    /// <summary>
    /// How a plug-in shows one setting: its order, whether it is shown and whether it can be edited.
    /// Plug-ins add these to DeviceServer.AttributesList.
    /// </summary>
    public class PropertyAttributes
    {
        public string Name { get; private set; }
        public int Order { get; set; }
        public bool IsBrowsable { get; set; }
        public bool IsReadOnly { get; set; }

        public PropertyAttributes(string propertyName)
        {
            Name = propertyName;
            IsBrowsable = true;
        }
    }

    /// <summary>
    /// Names the driver list that a DriverID setting chooses from.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class MIDriverIDAttribute : Attribute
    {
        public string Name { get; private set; }
        public bool Visible { get; private set; }
        public bool ReadOnly { get; private set; }
        public string TargetProperty { get; private set; }
        public bool Required { get; private set; }

        public MIDriverIDAttribute(string name, bool visible, bool readOnly, string targetProperty, bool required)
        {
            Name = name;
            Visible = visible;
            ReadOnly = readOnly;
            TargetProperty = targetProperty;
            Required = required;
        }
    }
}
