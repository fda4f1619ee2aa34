/*
 * Two-way synchronization of customer addresses between the local Catalog and the ObviZa SOAP
 * service, built on the SynchronizationStrategy base class. CreateSyncInfo sends each address's
 * local id and hash, and ApplySyncResults hands every returned result to the base
 * ApplySyncResponse helper. It then fetches full ObviZa data for addresses left NewInObviZa or
 * ModifiedInObviZa, copies it in, links those addresses to local customers, removes addresses
 * whose customer cannot be matched, and saves the catalog. CreateModifyOperations builds an
 * insert, update or delete request for each address that needs one, and ApplyModifyResults passes
 * the service's per-operation results back to the base class.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using ObviZa.SynchronizationService.ObviZaService;
using ObviZa.SynchronizationService.Entities;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// The four type arguments are the SOAP sync info, sync result, operation and operation result
    /// types that the overrides below take and return.
    /// </summary>
    public class CustomerAddressesSynchronizationStrategy : SynchronizationStrategy<
        scSoapApiCustomerAddressSyncInfo,
        scSoapApiCustomerAddressSyncInfoResult,
        scSoapApiCustomerAddressOperation,
        scSoapApiCustomerAddressOperationResult
    >
    {
        /// <summary>
        /// The adapter stored here serves both Get calls and the catalog save in ApplySyncResults;
        /// the two flags are read by the base class.
        /// </summary>
        public CustomerAddressesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            this.ObviZaAdapter = obviZaAdapter;
            this.SetModifiedInObviZaOnUpdate = true;
            this.SetNewInObviZaOnDelete = true;
        }

        /// <summary>
        /// Produces one entry per catalog address, pairing its local Id with its current
        /// GetHashCode; an empty catalog gives an empty array, not null.
        /// </summary>
        public override scSoapApiCustomerAddressSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            List<scSoapApiCustomerAddressSyncInfo> syncInfos = new List<scSoapApiCustomerAddressSyncInfo>();
            foreach (CustomerAddress customerAddress in catalog.CustomerAddresses)
            {
                syncInfos.Add(new scSoapApiCustomerAddressSyncInfo
                {
                    CustomerAddressSyncId = customerAddress.Id,
                    HashCode = customerAddress.GetHashCode()
                });
            }
            return syncInfos.ToArray();
        }

        /// <summary>
        /// A null or empty response returns at once, so no Get request is sent and the catalog is
        /// not saved.
        /// </summary>
        public override void ApplySyncResults(Catalog catalog, scSoapApiCustomerAddressSyncInfoResult[] response)
        {
            if (response == null || response.Length == 0) return;

            foreach (scSoapApiCustomerAddressSyncInfoResult syncResponse in response)
            {
                // Each result carries the local sync id, the ObviZa id, the operation and the
                // hash, and the base helper applies them to the matching address.
                ApplySyncResponse(
                    catalog.CustomerAddresses,
                    syncResponse.CustomerAddressSyncId,
                    syncResponse.CustomerAddressId,
                    syncResponse.Operation,
                    syncResponse.HashCode
                );
            }
            // Indexes are rebuilt before FindByObviZaId runs below, so lookups see the ObviZa
            // ids just assigned by the sync responses.
            catalog.CustomerAddresses.RebuildIndexes();

            //Fill in potentially new customer address info
            CustomerAddress[] newInOrModifiedInObviZaCustomerAddresses = 
                catalog.CustomerAddresses.Where(c => c.State == EntityState.NewInObviZa || c.State == EntityState.ModifiedInObviZa)
                                         .ToArray();
            // Only addresses that the sync step left NewInObviZa or ModifiedInObviZa need their
            // data fetched; when there are none, nothing is requested and nothing is saved.
            if (newInOrModifiedInObviZaCustomerAddresses.Length > 0)
            {
                // Holds each address that still has no local CustomerId after filling, keyed to
                // the ObviZa customer key returned with it; the second Get query is built from
                // these values.
                Dictionary<CustomerAddress, int> customerAddressCustomerIdsMap = new Dictionary<CustomerAddress, int>();

                //Map customer addresses to their real ObviZa id's (result will contain CustomerKey.Item information)
                scSoapApiGetRequest getCustomerAddressesRequest = new scSoapApiGetRequest();
                getCustomerAddressesRequest.CustomerAddressSelector = new scSoapApiCustomerAddressSelector();
                // Each selected address must have an ObviZa id by this point, since reading .Value
                // on a null id throws InvalidOperationException.
                if (newInOrModifiedInObviZaCustomerAddresses.Length > 0)
                    getCustomerAddressesRequest.CustomerAddressSelector.CustomerAddressId = newInOrModifiedInObviZaCustomerAddresses.Select(c => c.ObviZaId.Value).ToArray();
                // One Get call fetches every selected address at once.
                scSoapApiGetResponse getCustomerAddressesResponse = ObviZaAdapter.Get(getCustomerAddressesRequest);
                if (getCustomerAddressesResponse.CustomerAddress != null)
                {
                    foreach (scSoapApiCustomerAddress scCustomerAddress in getCustomerAddressesResponse.CustomerAddress)
                    {
                        // Works only because the indexes were rebuilt above; otherwise ids
                        // assigned by this run would not be found.
                        CustomerAddress customerAddress = catalog.CustomerAddresses.FindByObviZaId(scCustomerAddress.CustomerAddressId);
                        if (customerAddress != null)
                        {
                            // Filling may already set CustomerId when the customer's ObviZa id is
                            // known locally; only addresses still lacking one go into the map.
                            FillCustomerAddress(catalog, customerAddress, scCustomerAddress);
                            //Try to link customer addresses to appropriate customers
                            if (string.IsNullOrEmpty(customerAddress.CustomerId))
                            {
                                // A null key adds nothing to the map. Dictionary.Add throws
                                // ArgumentException if the same address comes back twice in the
                                // response.
                                int? customerKey = (int?) scCustomerAddress.CustomerKey.Item;
                                if (customerKey.HasValue) customerAddressCustomerIdsMap.Add(customerAddress, customerKey.Value);
                            }
                        }
                        else
                        {
                            // Addresses the service returns but the catalog does not hold are
                            // logged and skipped, not created.
                            Log.Warn("Failed to apply get results because customer address with ObviZaId='{0}' was not found.", scCustomerAddress.CustomerAddressId);
                        }
                    }
                }

                //Do additional 'get customer' queries to find linked customer info
                if (customerAddressCustomerIdsMap.Count > 0)
                {
                    // The request variable is reused for a customer query, now using the customer
                    // selector instead of the address one.
                    getCustomerAddressesRequest = new scSoapApiGetRequest();
                    getCustomerAddressesRequest.CustomerSelector = new scSoapApiCustomerSelector();
                    // Distinct asks for each customer only once; for example, the map {A1→7, A2→7,
                    // A3→9} requests customers [7, 9].
                    getCustomerAddressesRequest.CustomerSelector.CustomerId = customerAddressCustomerIdsMap.Values.Distinct().ToArray();
                    getCustomerAddressesResponse = ObviZaAdapter.Get(getCustomerAddressesRequest);
                    if (getCustomerAddressesResponse.Customer != null)
                    {
                        foreach (scSoapApiCustomer scCustomer in getCustomerAddressesResponse.Customer)
                        {
                            // Starts as null, so a returned customer without sync info falls into
                            // the removal branch below.
                            Customer customer = null;
                            // A shop customer is matched to the catalog through its sync id,
                            // because the catalog has no ObviZa id for it yet.
                            if (scCustomer.CustomerSyncInfo != null) customer = catalog.Customers.FindById(scCustomer.CustomerSyncInfo.CustomerSyncId);
                            if (customer != null) //Set customer id for customer address
                            {
                                // Every address mapped to this ObviZa customer gets the local
                                // customer's Id; with the example map, customer 7 sets both A1 and
                                // A2.
                                foreach (var pair in customerAddressCustomerIdsMap.Where(pair => pair.Value == scCustomer.CustomerId))
                                {
                                    pair.Key.CustomerId = customer.Id;
                                }
                            }
                            else //Remove "orphan" customer address
                            { 
                                // Addresses whose customer has no local match are removed from the
                                // catalog. Addresses whose customer is missing from the response
                                // keep an empty CustomerId.
                                foreach (var pair in customerAddressCustomerIdsMap.Where(pair => pair.Value == scCustomer.CustomerId))
                                {
                                    // Safe to remove inside the loop, because the loop walks the
                                    // map, not catalog.CustomerAddresses.
                                    catalog.CustomerAddresses.Remove(pair.Key);
                                }
                            }
                        }
                    }
                }

                // The catalog is saved once, after all filling, linking and removals are done.
                ObviZaAdapter.DataAdapter.SaveCatalog(catalog);
            }
        }
        
        /// <summary>
        /// Only addresses returned by ForSynchronization are considered, and those for which no
        /// operation applies are left out of the array.
        /// </summary>
        public override scSoapApiCustomerAddressOperation[] CreateModifyOperations(Catalog catalog)
        {
            List<scSoapApiCustomerAddressOperation> modifyOperations = new List<scSoapApiCustomerAddressOperation>();
            foreach (CustomerAddress customerAddress in catalog.CustomerAddresses.ForSynchronization())
            {
                scSoapApiCustomerAddressOperation modifyOperation = CreateModifyOperation(catalog, customerAddress);
                if (modifyOperation != null) modifyOperations.Add(modifyOperation);
            }
            return modifyOperations.ToArray();
        }

        /// <summary>
        /// Each result's status code and message go to the base helper together with the ids and
        /// operation, so success or failure is recorded on the matching address.
        /// </summary>
        public override void ApplyModifyResults(Catalog catalog, scSoapApiCustomerAddressOperationResult[] response)
        {
            if (response == null || response.Length == 0) return;

            foreach (scSoapApiCustomerAddressOperationResult operationResponse in response)
            {
                ApplyModifyResponse(
                    catalog.CustomerAddresses,
                    operationResponse.CustomerAddressSyncId,
                    operationResponse.CustomerAddressId,
                    operationResponse.Operation,
                    operationResponse.OperationStatusCode,
                    operationResponse.OperationStatusMessage
                );
            }
        }

        /// <summary>
        /// Returns null when the base class finds no operation for the address's current state.
        /// </summary>
        protected virtual scSoapApiCustomerAddressOperation CreateModifyOperation(Catalog catalog, CustomerAddress customerAddress)
        {
            scSoapApiOperationType? operationType = GetEntityModifyOperationType(customerAddress);
            if (!operationType.HasValue) return null;

            // When the address has no ObviZa id, CustomerAddressId is 0 and its Specified flag is
            // false, so the serialized request leaves the id out; the sync info always carries the
            // local Id and the current hash.
            scSoapApiCustomerAddressOperation modifyOperation = new scSoapApiCustomerAddressOperation
            {
                CustomerAddress = new scSoapApiCustomerAddress
                {
                    CustomerAddressId = customerAddress.ObviZaId ?? 0,
                    CustomerAddressIdSpecified = customerAddress.ObviZaId.HasValue,
                    CustomerAddressSyncInfo = new scSoapApiCustomerAddressSyncInfo
                    {
                        CustomerAddressSyncId = customerAddress.Id,
                        HashCode = customerAddress.GetHashCode()
                    }
                },
                Operation = operationType.Value
            };

            // Delete operations carry only the ids and sync info; the address fields are sent only
            // for insert and update.
            if ((operationType == scSoapApiOperationType.INSERT) ||
                (operationType == scSoapApiOperationType.UPDATE))
            {
                modifyOperation.CustomerAddress.CustomerKey = new scSoapApiCustomerKey { Item = customerAddress.CustomerId };
                modifyOperation.CustomerAddress.CustomerAddressFirstName = customerAddress.FirstName;
                modifyOperation.CustomerAddress.CustomerAddressLastName = customerAddress.LastName;
                modifyOperation.CustomerAddress.CustomerAddressPhone = customerAddress.Phone;
                modifyOperation.CustomerAddress.CustomerAddressFax = customerAddress.Fax;
                modifyOperation.CustomerAddress.CustomerAddressCompany = customerAddress.Company;
                modifyOperation.CustomerAddress.CustomerAddressLine1 = customerAddress.AddressLine1;
                modifyOperation.CustomerAddress.CustomerAddressLine2 = customerAddress.AddressLine2;
                modifyOperation.CustomerAddress.CustomerAddressCity = customerAddress.City;
                modifyOperation.CustomerAddress.CustomerAddressStateCode = customerAddress.StateCode;
                modifyOperation.CustomerAddress.CustomerAddressCountryCode = customerAddress.CountryCode;
                modifyOperation.CustomerAddress.CustomerAddressVatNumber = customerAddress.VatNumber;
                // The nullable default flags are sent only when set; otherwise their Specified
                // flags stay false and the fields are omitted.
                if (customerAddress.IsDefaultBillingAddress.HasValue)
                {
                    modifyOperation.CustomerAddress.CustomerAddressIsDefaultBillingSpecified = true;
                    modifyOperation.CustomerAddress.CustomerAddressIsDefaultBilling = customerAddress.IsDefaultBillingAddress.Value;
                }
                if (customerAddress.IsDefaultShippingAddress.HasValue)
                {
                    modifyOperation.CustomerAddress.CustomerAddressIsDefaultShippingSpecified = true;
                    modifyOperation.CustomerAddress.CustomerAddressIsDefaultShipping = customerAddress.IsDefaultShippingAddress.Value;
                }
                modifyOperation.CustomerAddress.CustomerAddressCustomData = customerAddress.CustomData;
            }

            return modifyOperation;
        }

        /// <summary>
        /// Overwrites every local field with the ObviZa values, so local edits to these fields are
        /// replaced by what the service returned.
        /// </summary>
        protected virtual void FillCustomerAddress(Catalog catalog, CustomerAddress customerAddress, scSoapApiCustomerAddress scCustomerAddress)
        {
            // The customer is first looked up by ObviZa id; if that fails, ApplySyncResults tries
            // the sync id query instead.
            int? customerId = (int?) scCustomerAddress.CustomerKey.Item;
            if (customerId != null) FillCustomerAddressCustomerId(catalog, customerAddress, customerId.Value);

            customerAddress.FirstName = scCustomerAddress.CustomerAddressFirstName;
            customerAddress.LastName = scCustomerAddress.CustomerAddressLastName;
            customerAddress.Phone = scCustomerAddress.CustomerAddressPhone;
            customerAddress.Fax = scCustomerAddress.CustomerAddressFax;
            customerAddress.Company = scCustomerAddress.CustomerAddressCompany;
            customerAddress.AddressLine1 = scCustomerAddress.CustomerAddressLine1;
            customerAddress.AddressLine2 = scCustomerAddress.CustomerAddressLine2;
            customerAddress.City = scCustomerAddress.CustomerAddressCity;
            customerAddress.StateCode = scCustomerAddress.CustomerAddressStateCode;
            customerAddress.CountryCode = scCustomerAddress.CustomerAddressCountryCode;
            customerAddress.VatNumber = scCustomerAddress.CustomerAddressVatNumber;
            // An unspecified flag becomes null rather than false, matching how
            // CreateModifyOperation sends only flags that have a value.
            customerAddress.IsDefaultBillingAddress = (scCustomerAddress.CustomerAddressIsDefaultBillingSpecified ? scCustomerAddress.CustomerAddressIsDefaultBilling : (bool?)null);
            customerAddress.IsDefaultShippingAddress = (scCustomerAddress.CustomerAddressIsDefaultShippingSpecified ? scCustomerAddress.CustomerAddressIsDefaultShipping : (bool?)null);
            customerAddress.CustomData = scCustomerAddress.CustomerAddressCustomData;
        }

        /// <summary>
        /// Leaves CustomerId untouched when no catalog customer has this ObviZa id;
        /// ApplySyncResults then tries to link it through the customer's sync id.
        /// </summary>
        protected virtual void FillCustomerAddressCustomerId(Catalog catalog, CustomerAddress customerAddress, int customerObviZaId)
        {
            Customer customer = catalog.Customers.FindByObviZaId(customerObviZaId);
            if (customer != null) customerAddress.CustomerId = customer.Id;
        }
    }
}
