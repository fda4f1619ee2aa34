/*
 * Lets an integer driver id be shown and chosen in a property grid by driver name. All three
 * operations read the current device server's DriversList, an id-to-name dictionary. ConvertTo
 * maps an id to its name, ConvertFrom searches the names for the id, and GetStandardValues offers
 * the ids as an exclusive drop-down list that the grid displays through ConvertTo.
 */
using System;
using System.Globalization;
using System.ComponentModel;
using System.Collections.Generic;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using System.Windows.Forms;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// A custom converter to display drivers' names instead of their ids in property grid.
    /// </summary>
    class DMDriverTypeConverter : Int32Converter
    {
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
        {
            if (value == null)
                return null;

            DeviceServer curDeviceServer = GlobalData.ServerManager.GetCurrentServer();
            string name = null;

            if (curDeviceServer != null)
            {
                // An id missing from the list leaves name null, as does having no current server,
                // so the grid shows no text for it.
                curDeviceServer.DriversList.TryGetValue((int) value, out name);
            }

            return name;
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            DeviceServer curDeviceServer = GlobalData.ServerManager.GetCurrentServer();
            
            if (curDeviceServer != null)
            {
                // A linear search returns the first id whose name equals the text; with no server
                // or no match the result is null.
                foreach (KeyValuePair<int, string> pair in curDeviceServer.DriversList)
                {
                    if (pair.Value == (string)value)
                    {
                        return pair.Key;
                    }
                }
            }

            return null;
        }

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType)
        {
            return srcType == typeof(string);
        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return true;
        }

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            DeviceServer curDeviceServer = GlobalData.ServerManager.GetCurrentServer();
            StandardValuesCollection result = null;

            if (curDeviceServer != null)
            {
                // The ids, not the names, become the standard values, and each is rendered through
                // ConvertTo; with no current server null is returned instead of a collection.
                result = new StandardValuesCollection(curDeviceServer.DriversList.Keys);
            }

            return result;
        }
    }
}
