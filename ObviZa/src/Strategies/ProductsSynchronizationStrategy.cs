/*
 * Builds the product payloads for a sync exchange with the shop web service and feeds the
 * service's answers back into the catalog. CreateSyncInfo sends each product's Id with a hash, and
 * ApplySyncResults hands each returned id, operation and hash to ApplySyncResponse.
 * CreateModifyOperations then turns the products chosen by ForSynchronization into insert, update
 * or other requests. ApplyModifyResults passes each returned status to ApplyModifyResponse so the
 * catalog records the outcome.
 */
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// Maps products onto the shop web service the same way as manufacturers: hash comparison
    /// first, then insert, update or delete requests, then recording returned ids and statuses.
    /// </summary>
    public class ProductsSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductSyncInfo,
                                                                        scSoapApiProductSyncInfoResult,
                                                                        scSoapApiProductOperation,
                                                                        scSoapApiProductOperationResult>
    {
        public ProductsSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiProductSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            // The hash comes from Product.GetHashCode, so it reflects local changes only as far as
            // that override covers the product's fields.
            return catalog.Products.Select(e => new scSoapApiProductSyncInfo { ProductSyncId = e.Id, HashCode = e.GetHashCode() }).ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiProductSyncInfoResult[] response)
        {
            // A null or empty response leaves the catalog untouched.
            if (response == null || response.Length == 0)
                return;

            foreach (var responseEntity in response)
                ApplySyncResponse(catalog.Products, responseEntity.ProductSyncId, responseEntity.ProductId, responseEntity.Operation, responseEntity.HashCode);
        }

        public override scSoapApiProductOperation[] CreateModifyOperations(Catalog catalog)
        {
            var modifyOperations = new List<scSoapApiProductOperation>();
            // Products that need no change yield null and are dropped, so the array can be empty
            // but never holds nulls.
            foreach (var entity in catalog.Products.ForSynchronization())
            {
                var modifyOperation = CreateModifyOperation(catalog, entity);
                if (modifyOperation != null)
                    modifyOperations.Add(modifyOperation);
            }
            return modifyOperations.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            foreach (var responseEntity in response)
                ApplyModifyResponse(catalog.Products, responseEntity.ProductSyncId, responseEntity.ProductId, responseEntity.Operation, responseEntity.OperationStatusCode, responseEntity.OperationStatusMessage);
        }

        protected virtual scSoapApiProductOperation CreateModifyOperation(Catalog catalog, Product product)
        {
            var operationType = GetEntityModifyOperationType(product);
            // A null operation type means the product needs no request at all.
            if (!operationType.HasValue)
                return null;

            // A product with no ObviZaId is sent as ProductId 0 with ProductIdSpecified false. The
            // nested sync info carries the local Id, so results can be matched back to this
            // product.
            var operation = new scSoapApiProductOperation
            {
                Product = new scSoapApiProduct
                {
                    ProductId = product.ObviZaId ?? 0,
                    ProductIdSpecified = product.ObviZaId != null,
                    ProductSyncInfo = new scSoapApiProductSyncInfo { ProductSyncId = product.Id, HashCode = product.GetHashCode() }
                },
                Operation = operationType.Value
            };

            // For any other operation type the request carries only the id and sync info, with no
            // product fields.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                var soap = operation.Product;
                if (!string.IsNullOrEmpty(product.ProductClassId)) soap.ProductClassKey = new scSoapApiProductClassKey { Item = product.ProductClassId };
                if (!string.IsNullOrEmpty(product.CategoryId)) soap.CategoryKey = new scSoapApiCategoryKey { Item = product.CategoryId };
                if (!string.IsNullOrEmpty(product.ManufacturerId)) soap.ManufacturerKey = new scSoapApiManufacturerKey { Item = product.ManufacturerId };
                soap.ProductCode = product.Code;
                soap.ProductName = ConvertToMultilanguageText(product.Name);
                soap.ProductDescription = ConvertToMultilanguageText(product.Description);
                // The assignment inside each condition sets the Specified flag to whether a value
                // exists. For example, a null Price gives ProductPriceSpecified false and leaves
                // ProductPrice at its default.
                if (soap.ProductIsActiveSpecified = product.IsActive != null) soap.ProductIsActive = product.IsActive.Value;
                if (soap.ProductPriceSpecified = product.Price != null) soap.ProductPrice = product.Price.Value;
                if (soap.ProductWeightSpecified = product.Weight != null) soap.ProductWeight = product.Weight.Value;
                if (soap.ProductQuantitySpecified = product.Quantity != null) soap.ProductQuantity = product.Quantity.Value;
                // Option group keys are always sent whole, so an empty OptionGroupIds list sends
                // an empty array.
                soap.OptionGroupKey = product.OptionGroupIds.Select(id => new scSoapApiOptionGroupKey { Item = id }).ToArray();
                soap.ProductWholesalePrice = ConvertToWholesalePrices(product.WholesalePrices);
                soap.ProductCustomData = product.CustomData;
            }

            return operation;
        }

        protected virtual scSoapApiWholesalePrice[] ConvertToWholesalePrices(List<CustomerGroupPrice> prices)
        {
            // Prices with no value are skipped. For example, two customer groups where one Price
            // is null give a one-element array.
            return prices.Where(p => p.Price != null).Select(p => new scSoapApiWholesalePrice
            {
                CustomerGroupKey = new scSoapApiCustomerGroupKey { Item = p.CustomerGroupId },
                Price = p.Price.Value
            }).ToArray();
        }
    }
}
