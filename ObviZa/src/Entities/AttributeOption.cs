/*
 * Holds one selectable option of an attribute and supplies the string from which EntityBase
 * computes its hash.
 */
using System.Drawing;

namespace ObviZa.SynchronizationService.Entities
{
    public class AttributeOption : EntityBase<AttributeOption>
    {
        private string _AttributeId;
        private LocalizableString _DisplayText;
        private Color? _Color;
        private int? _SortIndex;

        public AttributeOption()
        {
            
        }

        public string AttributeId
        {
            get { return this._AttributeId; }
            set { this._AttributeId = value; }
        }

        public LocalizableString DisplayText
        {
            get { return this._DisplayText; }
            set { this._DisplayText = value; }
        }

        public Color? Color
        {
            get { return this._Color; }
            set { this._Color = value; }
        }

        public int? SortIndex
        {
            get { return this._SortIndex; }
            set { this._SortIndex = value; }
        }

        /// <summary>
        /// Component order is fixed. With AttributeId "a1", DisplayText holding en=Red, no Color,
        /// SortIndex 3, no CustomData and Timestamp "x", the string is "a1|[en, Red]||3||x",
        /// because the dictionary is joined as a collection of key/value pairs.
        /// </summary>
        protected override string GetHashString()
        {
            return GetHashString(AttributeId, DisplayText, Color, SortIndex);
        }
    }
}
