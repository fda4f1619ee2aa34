/*
 * Holds a customer's email, group, password, status, points and referrer, and passes all six to
 * the base hash string helper, so the password is among its inputs.
 */
using System;
using System.Collections.Generic;

namespace ObviZa.SynchronizationService.Entities
{
    public class Customer : EntityBase<Customer>
    {
        public string Email { get; set; }
        public string CustomerGroupId { get; set; }
        public string Password { get; set; }
        public CustomerStatus? Status { get; set; }
        public int? Points { get; set; }
        public string ReferrerCustomerId { get; set; }
        protected override string GetHashString()
        {
            return GetHashString(Email, CustomerGroupId, Password, Status, Points, ReferrerCustomerId);
        }
    }
}
