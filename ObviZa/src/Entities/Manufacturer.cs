/*
 * Holds a manufacturer's localized name and description, image and sort position, and passes all
 * four to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class Manufacturer : EntityBase<Manufacturer>
    {
        public LocalizableString Name { get; set; }
        public LocalizableString Description { get; set; }
        public ImageInfo Image { get; set; }
        public int? SortIndex { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(Name, Description, Image, SortIndex);
        }
    }
}
