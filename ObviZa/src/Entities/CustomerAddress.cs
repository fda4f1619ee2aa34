/*
 * Holds one address belonging to the customer that CustomerId names: contact names, company, phone
 * and fax, street, city, state and country codes, VAT number, and two default-address flags. All
 * fourteen properties go to the base hash string helper.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class CustomerAddress : EntityBase<CustomerAddress>
    {
        public string CustomerId { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Company { get; set; }
        public string Phone { get; set; }
        public string Fax { get; set; }
        public string AddressLine1 { get; set; }
        public string AddressLine2 { get; set; }
        public string City { get; set; }
        public string StateCode { get; set; }
        public string CountryCode { get; set; }
        public string VatNumber { get; set; }
        /// <summary>
        /// These flags are nullable, so an address with no value given differs from one marked
        /// false.
        /// </summary>
        public bool? IsDefaultBillingAddress { get; set; }
        public bool? IsDefaultShippingAddress { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(CustomerId, FirstName, LastName, Company, Phone, Fax, AddressLine1, AddressLine2, City, StateCode, CountryCode, VatNumber, IsDefaultBillingAddress, IsDefaultShippingAddress);
        }
    }
}
