/*
 * Describes one file attached to a product: its URI, original and localized display names, size,
 * extension and sort position. It passes all seven properties to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class ProductFile : EntityBase<ProductFile>
    {
        public string ProductId { get; set; }
        public string FileUri { get; set; }
        public string OriginalName { get; set; }
        public LocalizableString DisplayName { get; set; }
        public int? FileSize { get; set; }
        public string Extension { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(ProductId, FileUri, OriginalName, DisplayName, FileSize, Extension, SortIndex);
        }
    }
}
