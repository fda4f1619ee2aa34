/*
 * Offers a property grid drop-down of every encoding the runtime reports, each labelled as display
 * name, then name and code page in parentheses. Because the list is exclusive, the grid accepts
 * only these labels.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Collections.Generic;

namespace JalreTia.PropertyGridExt
{
    class EncodingTypeConverter : StringConverter
    {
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
            EncodingInfo[] allEncodings = Encoding.GetEncodings();
            List<string> resultEncodings = new List<string>();

            foreach (EncodingInfo ei in allEncodings)
            { 
                resultEncodings.Add(ei.DisplayName + " (" + ei.Name + ", " + ei.CodePage + ")");
            }

            // Sorting the combined label text orders the entries by display name first.
            resultEncodings.Sort();

            StandardValuesCollection result = new StandardValuesCollection(resultEncodings);

            return result;
        }
    }
}
