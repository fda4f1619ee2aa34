/*
 * Links a product class to an attribute with an optional sort position, and hashes all three
 * together with CustomData and Timestamp.
 */
namespace ObviZa.SynchronizationService.Entities
{
    public class ProductClassXAttribute : EntityBase<ProductClassXAttribute>
    {
        private int? _SortIndex;

        public ProductClassXAttribute()
        {

        }

        public string ProductClassId;
        public string AttributeId;

        public int? SortIndex
        {
            get { return this._SortIndex; }
            set { this._SortIndex = value; }
        }

        protected override string GetHashString()
        {
            // With "pc1", "at2" and every other component null, the hash string is "pc1|at2|||".
            return GetHashString(ProductClassId, AttributeId, SortIndex);
        }
    }
}
