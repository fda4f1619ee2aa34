/*
 * Builds the category payloads for a two-phase exchange with the ObviZa SOAP service, working from
 * the categories of a Catalog. CreateSyncInfo and ApplySyncResults handle the sync phase: they
 * send each category's Id with a hash and pass each reply item to the base class helper.
 * CreateModifyOperations and ApplyModifyResults handle the modify phase in the same way, building
 * one operation per category that needs one. All four methods hand catalog.Categories to inherited
 * helpers, and the base class decides which operation, if any, each category gets.
 */
using System.Collections.Generic;
using ObviZa.SynchronizationService.Entities;

namespace ObviZa.SynchronizationService.Strategies
{
    public class CategoriesSynchronizationStrategy : SynchronizationStrategy<ObviZaService.scSoapApiCategorySyncInfo, ObviZaService.scSoapApiCategorySyncInfoResult, ObviZaService.scSoapApiCategoryOperation, ObviZaService.scSoapApiCategoryOperationResult>
    {
        #region ctor

        public CategoriesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            // Stores the adapter in the property inherited from SynchronizationStrategy; this
            // class itself never reads it.
            ObviZaAdapter = obviZaAdapter;
        }

        #endregion

        #region Overridden methods

        public override ObviZaService.scSoapApiCategorySyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var result = new List<ObviZaService.scSoapApiCategorySyncInfo>();

            // Each category becomes a pair of its local Id and its GetHashCode value.
            // CreateModifyOperation sends the same pair, so both phases describe a category the
            // same way.
            foreach (var category in catalog.Categories)
                result.Add(new ObviZaService.scSoapApiCategorySyncInfo
                    {
                        CategorySyncId = category.Id,
                        HashCode = category.GetHashCode()
                    });

            return result.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, ObviZaService.scSoapApiCategorySyncInfoResult[] response)
        {
            // A null or empty reply returns without calling the base helper, so the catalog stays
            // unchanged.
            if (response == null || response.Length == 0)
                return;

            foreach (var item in response)
                ApplySyncResponse(catalog.Categories, item.CategorySyncId, item.CategoryId, item.Operation, item.HashCode);
        }

        public override ObviZaService.scSoapApiCategoryOperation[] CreateModifyOperations(Catalog catalog)
        {
            var result = new List<ObviZaService.scSoapApiCategoryOperation>();

            // Only categories returned by ForSynchronization are considered. A category whose
            // operation comes back null is left out of the array.
            var categoriesForSynchronization = catalog.Categories.ForSynchronization();
            foreach (var category in categoriesForSynchronization)
            {
                var categoryOperation = CreateModifyOperation(catalog, category);
                if (categoryOperation != null)
                    result.Add(categoryOperation);
            }

            return result.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, ObviZaService.scSoapApiCategoryOperationResult[] response)
        {
            if (response == null || response.Length == 0)
                return;

            foreach (var item in response)
                ApplyModifyResponse(catalog.Categories, item.CategorySyncId, item.CategoryId, item.Operation, item.OperationStatusCode, item.OperationStatusMessage);
        }

        #endregion

        #region Helpers

        protected virtual ObviZaService.scSoapApiCategoryOperation CreateModifyOperation(Catalog catalog, Category category)
        {
            // A null operation type means the category needs no change. Returning null here lets
            // the caller skip it.
            var operationType = GetEntityModifyOperationType(category);
            if (operationType == null)
                return null;

            // When the category has no ObviZaId, CategoryId is 0 and CategoryIdSpecified is false,
            // so the id is marked as absent rather than sent as a real 0.
            var result = new ObviZaService.scSoapApiCategoryOperation
                {
                    Category = new ObviZaService.scSoapApiCategory
                        {
                            CategoryId = category.ObviZaId ?? 0,
                            CategoryIdSpecified = category.ObviZaId.HasValue,

                            CategorySyncInfo = new ObviZaService.scSoapApiCategorySyncInfo
                                {
                                    CategorySyncId = category.Id,
                                    HashCode = category.GetHashCode()
                                },
                        },

                    Operation = operationType.Value,
                };

            // Only inserts and updates carry the category's content. Any other operation type
            // sends just the id and the sync info.
            if (operationType == ObviZaService.scSoapApiOperationType.INSERT ||
                operationType == ObviZaService.scSoapApiOperationType.UPDATE)
            {
                result.Category.CategoryName = ConvertToMultilanguageText(category.Name);
                result.Category.CategoryDescription = ConvertToMultilanguageText(category.Description);
                result.Category.CategoryParentKey = new ObviZaService.scSoapApiCategoryKey {
                                                        Item = category.ParentCategoryId
                                                    };
                result.Category.CategoryImage = ConvertToImage(category.Image);
                
                // Each nullable value is paired with its Specified flag. For example, a SortIndex
                // of null sets CategorySortSpecified to false and leaves CategorySort at its
                // default value.
                result.Category.CategoryIncludeProductsFromSubsSpecified = category.IncludeProductsFromSubs != null;
                if (category.IncludeProductsFromSubs != null)
                    result.Category.CategoryIncludeProductsFromSubs = category.IncludeProductsFromSubs.Value;

                result.Category.CategorySortSpecified = category.SortIndex != null;
                if (category.SortIndex != null)
                    result.Category.CategorySort = category.SortIndex.Value;
                    
                result.Category.CategoryCustomData = category.CustomData;
            }

            return result;
        }

        #endregion
    }
}
