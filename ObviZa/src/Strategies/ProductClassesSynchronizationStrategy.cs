/*
 * Maps the catalog's product classes to and from the ObviZa SOAP types in two rounds. In the
 * first, each class's Id and hash code are sent as sync info and the results are handed to
 * ApplySyncResponse. In the second, modify operations are built for the classes returned by
 * ForSynchronization, and their results go to ApplyModifyResponse. A product class carries only a
 * name and custom data, so this is the smallest of the strategies.
 */
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    public class ProductClassesSynchronizationStrategy : SynchronizationStrategy<scSoapApiProductClassSyncInfo, scSoapApiProductClassSyncInfoResult, scSoapApiProductClassOperation, scSoapApiProductClassOperationResult>
    {
        public ProductClassesSynchronizationStrategy(IObviZaAdapter obviZaAdapter)
        {
            // The adapter is kept on the base class property; this class adds no fields of its
            // own.
            ObviZaAdapter = obviZaAdapter;
        }

        public override scSoapApiProductClassSyncInfo[] CreateSyncInfo(Catalog catalog)
        {
            var result = new List<scSoapApiProductClassSyncInfo>();

            foreach (var productClass in catalog.ProductClasses)
            {
                // The same Id and hash go into each operation's sync info in
                // CreateModifyOperation, so both rounds describe a class the same way.
                result.Add(new scSoapApiProductClassSyncInfo { ProductClassSyncId = productClass.Id, HashCode = productClass.GetHashCode() });
            }

            return result.ToArray();
        }

        public override void ApplySyncResults(Catalog catalog, scSoapApiProductClassSyncInfoResult[] response)
        {
            // A null or empty response has nothing to apply, and the catalog is left unchanged.
            if (response == null || response.Length == 0) return;

            foreach (var responseItem in response)
            {
                // The sync id is the class's own Id as sent in CreateSyncInfo; it goes to the base
                // helper with the server id, operation, hash and the whole class collection.
                ApplySyncResponse(catalog.ProductClasses, responseItem.ProductClassSyncId, responseItem.ProductClassId, responseItem.Operation, responseItem.HashCode);
            }
        }

        public override scSoapApiProductClassOperation[] CreateModifyOperations(Catalog catalog)
        {
            var result = new List<scSoapApiProductClassOperation>();

            foreach (var productClass in catalog.ProductClasses.ForSynchronization())
            {
                var operation = CreateModifyOperation(catalog, productClass);

                // Classes for which the base class found nothing to do yield null and are left
                // out, so the array may be empty.
                if (operation != null) result.Add(operation);
            }

            return result.ToArray();
        }

        public override void ApplyModifyResults(Catalog catalog, scSoapApiProductClassOperationResult[] response)
        {
            if (response == null || response.Length == 0) return;

            foreach (var responseItem in response)
            {

                // Each result's status code and message go to the base helper along with the
                // class's Id and server id.
                ApplyModifyResponse(catalog.ProductClasses, responseItem.ProductClassSyncId, responseItem.ProductClassId, responseItem.Operation, responseItem.OperationStatusCode, responseItem.OperationStatusMessage);
            }
        }

        protected virtual scSoapApiProductClassOperation CreateModifyOperation(Catalog catalog, ProductClass productClass)
        {
            scSoapApiOperationType? operationType = GetEntityModifyOperationType(productClass);

            // No operation type means no change for this class; the caller drops the null.
            if (!operationType.HasValue) return null;

            // A class with no ObviZa id sends ProductClassId 0 with ProductClassIdSpecified false,
            // so the 0 is flagged as absent; ObviZaId 3 sends 3 with the flag true.
            var result = new scSoapApiProductClassOperation
            {
                Operation = operationType.Value,
                ProductClass = new scSoapApiProductClass
                {
                    ProductClassId = productClass.ObviZaId ?? 0,
                    ProductClassIdSpecified = productClass.ObviZaId.HasValue,
                    ProductClassSyncInfo = new scSoapApiProductClassSyncInfo { ProductClassSyncId = productClass.Id, HashCode = productClass.GetHashCode() }
                }
            };

            // Only INSERT and UPDATE send the name and custom data; any other operation type
            // carries just the id and sync info.
            if (operationType == scSoapApiOperationType.INSERT || operationType == scSoapApiOperationType.UPDATE)
            {
                result.ProductClass.ProductClassName = ConvertToMultilanguageText(productClass.Name);
                result.ProductClass.ProductClassCustomData = productClass.CustomData;
            }

            return result;
        }
    }
}
