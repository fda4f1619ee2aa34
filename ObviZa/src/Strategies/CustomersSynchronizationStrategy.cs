/*
 * Synchronizes customers between the local catalog and the shop's SOAP API through the steps of
 * SynchronizationStrategy: a sync-info round that pairs local ids with hash codes, and a modify
 * round that sends insert, update or delete operations. After the sync results are applied,
 * customers still marked New are looked up in the shop by email to get their shop id. Customers
 * marked as new or modified on the shop side are then fetched by shop id and copied into the
 * catalog, which is saved afterwards. Outgoing operations carry customer fields only for inserts
 * and updates.
 */
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ObviZa.SynchronizationService.Strategies
{
    public class CustomersSynchronizationStrategy : SynchronizationStrategy<scSoapApiCustomerSyncInfo, scSoapApiCustomerSyncInfoResult, scSoapApiCustomerOperation, scSoapApiCustomerOperationResult>
    {
        #region Construction
        public CustomersSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            this.ObviZaAdapter = obviZaAdapter;
            this.SetModifiedInObviZaOnUpdate = true;
            this.SetNewInObviZaOnDelete = true;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Builds one entry for each customer in the catalog, with no filtering by state, pairing
        /// its local Id with its current hash code.
        /// </summary>
        public override scSoapApiCustomerSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            List<scSoapApiCustomerSyncInfo> result = new List<scSoapApiCustomerSyncInfo>();
            foreach (Customer customer in catalog.Customers)
            {
                result.Add(new scSoapApiCustomerSyncInfo()
                {
                    CustomerSyncId = customer.Id,
                    HashCode = customer.GetHashCode()
                });
            }
            return result.ToArray();
        }
        public override void ApplySyncResults(Catalog catalog, scSoapApiCustomerSyncInfoResult[] response)
        {
            // A null or empty response returns before the email and id lookups below, so those
            // lookups run only when at least one sync result arrived.
            if (response == null || response.Length == 0)
            {
                return;
            }
            foreach (scSoapApiCustomerSyncInfoResult syncInfo in response)
            {
                this.ApplySyncResponse<Customer>(catalog.Customers, syncInfo.CustomerSyncId, syncInfo.CustomerId, syncInfo.Operation, syncInfo.HashCode);
            }
            // Indexes are rebuilt here because the results above may have changed shop ids, which
            // FindByObviZaId relies on below.
            catalog.Customers.RebuildIndexes();

            // Customers still New after the sync results are matched to shop customers by email;
            // those without an email are left out of the request.
            Customer[] newCustomers = catalog.Customers.Where((c) => c.State == EntityState.New).ToArray();
            if (newCustomers.Length > 0)
            {
                scSoapApiGetRequest omgGetAll = new scSoapApiGetRequest();
                omgGetAll.CustomerSelector = new scSoapApiCustomerSelector();
                if (newCustomers.Length > 0)
                {
                    omgGetAll.CustomerSelector.CustomerEmail = newCustomers.Where(c => !String.IsNullOrEmpty(c.Email)).Select(c => c.Email).ToArray();
                }

                scSoapApiGetResponse scOrderAllResult = this.ObviZaAdapter.Get(omgGetAll);
                if (scOrderAllResult.Customer != null)
                {
                    foreach (scSoapApiCustomer scCustomer in scOrderAllResult.Customer)
                    {
                        // A linear search on Email takes the first local customer with that
                        // address; a match gets the shop id and moves to Modified, which keeps it
                        // out of the id-based fetch below.
                        Customer customer = catalog.Customers.FirstOrDefault(c => c.Email == scCustomer.CustomerEmail);
                        if (customer != null)
                        {
                            customer.ObviZaId = scCustomer.CustomerId;
                            customer.State = EntityState.Modified;
                        }
                        else
                        {
                            Log.Warn("Failed to apply get results because customer with Email='{0}' was not found.", scCustomer.CustomerEmail);
                        }
                    }
                }
            }

            // Customers in NewInObviZa or ModifiedInObviZa are fetched in full by shop id, so each
            // must already have an ObviZaId; otherwise .Value throws InvalidOperationException.
            Customer[] obviZasCustomers = catalog.Customers.Where((c) => c.State == EntityState.NewInObviZa || c.State == EntityState.ModifiedInObviZa).ToArray();
            if (obviZasCustomers.Length > 0)
            {
                scSoapApiGetRequest omgGetAll = new scSoapApiGetRequest();
                omgGetAll.CustomerSelector = new scSoapApiCustomerSelector();
                if (obviZasCustomers.Length > 0)
                {
                    omgGetAll.CustomerSelector.CustomerId = obviZasCustomers.Select(c => c.ObviZaId.Value).ToArray();
                }

                scSoapApiGetResponse scOrderAllResult = this.ObviZaAdapter.Get(omgGetAll);
                if (scOrderAllResult.Customer != null)
                {
                    foreach (scSoapApiCustomer scCustomer in scOrderAllResult.Customer)
                    {
                        Customer customer = catalog.Customers.FindByObviZaId(scCustomer.CustomerId);
                        if (customer != null)
                        {
                            this.FillCustomer(customer, scCustomer);
                        }
                        else
                        {
                            Log.Warn("Failed to apply get results because customer with ObviZaId='{0}' was not found.", scCustomer.CustomerId);
                        }
                    }
                }

                // The catalog is saved only when this second fetch ran, so shop ids assigned in
                // the email step alone are not saved here.
                this.ObviZaAdapter.DataAdapter.SaveCatalog(catalog);
            }
        }
        public override scSoapApiCustomerOperation[] CreateModifyOperations(Catalog catalog)
        {
            List<scSoapApiCustomerOperation> result = new List<scSoapApiCustomerOperation>();
            // ForSynchronization supplies the candidate customers; any customer for which no
            // operation is built returns null and is dropped.
            foreach (Customer customer in catalog.Customers.ForSynchronization())
            {
                scSoapApiCustomerOperation operation = this.CreateModifyOperation(catalog, customer);
                if (operation != null)
                {
                    result.Add(operation);
                }
            }
            return result.ToArray();
        }
        public override void ApplyModifyResults(Catalog catalog, scSoapApiCustomerOperationResult[] response)
        {
            if (response == null || response.Length == 0)
            {
                return;
            }
            foreach (scSoapApiCustomerOperationResult operationResult in response)
            {
                // Each result goes to ApplyModifyResponse with its local sync id, shop id,
                // operation, status code and message; nothing else happens after the loop.
                this.ApplyModifyResponse<Customer>(catalog.Customers, operationResult.CustomerSyncId, operationResult.CustomerId, operationResult.Operation, operationResult.OperationStatusCode, operationResult.OperationStatusMessage);
            }
        }

        protected virtual scSoapApiCustomerOperation CreateModifyOperation(Catalog catalog, Customer customer)
        {
            scSoapApiOperationType? operationType = this.GetEntityModifyOperationType(customer);
            // Without an operation type no operation is built, and CreateModifyOperations skips
            // the customer.
            if (operationType == null)
            {
                return null;
            }
            // Without a shop id, CustomerId is 0 and CustomerIdSpecified is false, which tells the
            // SOAP serializer to leave the id out; the sync info repeats the local Id and hash
            // code as in CreateSyncInfo.
            scSoapApiCustomerOperation result = new scSoapApiCustomerOperation()
            {
                Customer = new scSoapApiCustomer()
                {
                    CustomerId = customer.ObviZaId.HasValue ? customer.ObviZaId.Value : 0,
                    CustomerIdSpecified = customer.ObviZaId.HasValue,
                    CustomerSyncInfo = new scSoapApiCustomerSyncInfo()
                    {
                        CustomerSyncId = customer.Id,
                        HashCode = customer.GetHashCode(),
                    }
                },
                Operation = operationType.Value
            };
            // Only inserts and updates carry field data; any other operation, such as a delete,
            // sends just the id and the sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                result.Customer.CustomerEmail = customer.Email;
                if (!string.IsNullOrEmpty(customer.CustomerGroupId))
                {
                    result.Customer.CustomerGroupKey = new scSoapApiCustomerGroupKey() { Item = customer.CustomerGroupId };
                }
                result.Customer.CustomerPassword = customer.Password;
                // Bonus points are never sent from here; they only come inward through
                // FillCustomer.
                result.Customer.CustomerBonusPointsSpecified = false;
                // The assignment inside the condition sets CustomerStatusSpecified to whether a
                // local status exists, and converts it only then; a status other than Active or
                // Disabled throws from ToCustomerStatus and aborts the whole
                // CreateModifyOperations call.
                if ((result.Customer.CustomerStatusSpecified = customer.Status != null))
                {
                    result.Customer.CustomerStatus = this.ToCustomerStatus(customer.Status.Value);
                }
                result.Customer.CustomerCustomData = customer.CustomData;
                if (!string.IsNullOrEmpty(customer.ReferrerCustomerId))
                {
                    result.Customer.CustomerReferrerKey = new scSoapApiCustomerKey() { Item = customer.ReferrerCustomerId };
                }
            }

            return result;
        }
        protected virtual void FillCustomer(Customer customer, scSoapApiCustomer scCustomer)
        {
            // Copies shop values without touching State; a missing group key becomes an empty
            // string, a key whose Item is not a string becomes null through the as cast, and
            // unspecified points or status become null.
            customer.Email = scCustomer.CustomerEmail;
            customer.CustomerGroupId = (scCustomer.CustomerGroupKey != null) ? scCustomer.CustomerGroupKey.Item as string : String.Empty;
            customer.Points = scCustomer.CustomerBonusPointsSpecified ? (int?)scCustomer.CustomerBonusPoints : null;
            // The shop status is cast by its underlying value rather than mapped by name as in
            // ToCustomerStatus, so both enums must number their members alike.
            customer.Status = scCustomer.CustomerStatusSpecified ? (CustomerStatus?)scCustomer.CustomerStatus : null;
        }

        private scSoapApiCustomerStatus ToCustomerStatus(CustomerStatus value)
        {
            switch (value)
            {
                case CustomerStatus.Active: return scSoapApiCustomerStatus.ACTIVE;
                case CustomerStatus.Disabled: return scSoapApiCustomerStatus.DISABLED;
                default: throw new NotSupportedException("Not supported CustomerStatus: " + value);
            }
        }
        #endregion
    }
}
