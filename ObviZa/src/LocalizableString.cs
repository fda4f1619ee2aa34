/*
 * Maps culture names to texts and compares instances by their rendered text. ToString writes
 * ";culture=text" for each entry in enumeration order, and both Equals and GetHashCode are derived
 * from that string.
 */
using System.Collections.Generic;
using System.Text;

namespace ObviZa.SynchronizationService
{
    public class LocalizableString : Dictionary<string, string>
    {
        public LocalizableString()
        {

        }

        public LocalizableString(string culture, string value)
        {
            this.Add(culture, value);
        }

        new public void Add(string culture, string value)
        {
            base.Add(culture, value);
        }

        /// <summary>
        /// Only objects of exactly this type can be equal. Two instances count as equal when their
        /// rendered strings produce the same int hash.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null || obj.GetType() != this.GetType())
            {
                return false;
            }
            return this.GetHashCode() == obj.GetHashCode();
        }

        public override int GetHashCode()
        {
            return ToString().GetHashCode();
        }

        /// <summary>
        /// Entries en=Red then de=Rot render as ";en=Red;de=Rot", and an empty instance renders as
        /// an empty string.
        /// </summary>
        public override string ToString()
        {
            var result = new StringBuilder();
            foreach (var keyValuePair in this)
            {
                result.Append(';');
                result.Append(keyValuePair.Key);
                result.Append('=');
                result.Append(keyValuePair.Value);
            }
            return result.ToString();
        }

        new public string this[string culture]
        {
            get { return base[culture]; }
            set { base[culture] = value; }
        }
    }
}
