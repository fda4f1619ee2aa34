using System;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// A custom attribute to link type with its instances' names properties.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface)]
    public class GlobalizedTypeAttribute:Attribute
    {
        /// <summary>
        /// No default is set, so BaseName is null until assigned.
        /// </summary>
        private string baseName;
        /// <summary>
        /// ObjectPropertyName to use as TypeConverter.
        /// </summary>
        public string BaseName
        {
            get { return this.baseName; }
            set { this.baseName = value; }
        }
    }
}
