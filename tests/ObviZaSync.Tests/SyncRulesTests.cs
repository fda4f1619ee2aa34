using System.Linq;
using ObviZa.SynchronizationService;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;
using Warehouse.ObviZaSynchronization.Data.Adapters;
using Xunit;

namespace ObviZaSync.Tests
{
    /// <summary>
    /// The rules a sync run rests on, through the program's adapter (WarehouseObviZaAdapter) and its strategies.
    /// </summary>
    public class SyncRulesTests
    {
        /// <summary>The program's adapter with its request splitting in reach.</summary>
        private class Adapter : WarehouseObviZaAdapter
        {
            public scSoapApiModifyRequest[] Split(scSoapApiModifyRequest request, int chunkSize)
            {
                return SplitModifyRequest(request, chunkSize);
            }
        }

        private static Catalog Goods(decimal blackTeaPrice)
        {
            var catalog = new Catalog();
            catalog.Products.Add(new Product { Id = "1", Code = "OZS1", Name = new LocalizableString("bg", "Green tea"), Price = 3m });
            catalog.Products.Add(new Product { Id = "2", Code = "OZS2", Name = new LocalizableString("bg", "Black tea"), Price = blackTeaPrice });
            return catalog;
        }

        /// <summary>
        /// The shop compares each entity's hash with the one it holds: goods loaded again unchanged carry the same
        /// hash, changed goods another; the one the shop then reports changed is the only one modify() sends.
        /// </summary>
        [Fact]
        public void OnlyGoodsWhoseHashChangedAreSent()
        {
            var strategy = new Adapter().ProductsStrategy;
            Catalog catalog = Goods(3.5m);
            scSoapApiProductSyncInfo[] before = strategy.CreateSyncInfo(Goods(3m)), now = strategy.CreateSyncInfo(catalog);
            Assert.Equal(before[0].HashCode, now[0].HashCode);
            Assert.NotEqual(before[1].HashCode, now[1].HashCode);

            strategy.ApplySyncResults(catalog, new[] { new scSoapApiProductSyncInfoResult { Operation = scSoapApiOperationType.UPDATE, ProductId = 7, ProductSyncId = "2", HashCode = before[1].HashCode } });
            scSoapApiProductOperation sent = Assert.Single(strategy.CreateModifyOperations(catalog));
            Assert.Equal(scSoapApiOperationType.UPDATE, sent.Operation);
            Assert.Equal(7, sent.Product.ProductId);
            Assert.Equal(now[1].HashCode, sent.Product.ProductSyncInfo.HashCode);

            // Each hashed value keeps its place: a stock of 5 that falls to 1, beside a price of 5 and a weight of 1,
            // is a change too.
            Catalog stock5 = Goods(5m), stock1 = Goods(5m);
            stock5.Products[1].Weight = stock1.Products[1].Weight = 1m;
            stock5.Products[1].Quantity = 5m;
            stock1.Products[1].Quantity = 1m;
            Assert.NotEqual(strategy.CreateSyncInfo(stock5)[1].HashCode, strategy.CreateSyncInfo(stock1)[1].HashCode);
        }

        /// <summary>
        /// modify() goes out in requests of ModifyChunkSize operations per kind; product image deletes follow
        /// in one request, each other image alone without partial success; chunk size 0 sends the request whole.
        /// </summary>
        [Fact]
        public void ModifyRequestIsSplitByModifyChunkSize()
        {
            var request = new scSoapApiModifyRequest
            {
                AllowPartialSuccess = true,
                ProductOperation = Enumerable.Range(0, 5).Select(i => new scSoapApiProductOperation { Operation = scSoapApiOperationType.INSERT }).ToArray(),
                CategoryOperation = Enumerable.Range(0, 2).Select(i => new scSoapApiCategoryOperation { Operation = scSoapApiOperationType.INSERT }).ToArray(),
                ProductImageOperation = new[] { scSoapApiOperationType.DELETE, scSoapApiOperationType.INSERT, scSoapApiOperationType.DELETE, scSoapApiOperationType.UPDATE }
                    .Select(o => new scSoapApiProductImageOperation { Operation = o }).ToArray(),
            };
            var adapter = new Adapter();
            var chunks = adapter.Split(request, 2).Select(c => string.Format("{0} {1} {2} {3}", (c.ProductOperation ?? new scSoapApiProductOperation[0]).Length,
                (c.CategoryOperation ?? new scSoapApiCategoryOperation[0]).Length, (c.ProductImageOperation ?? new scSoapApiProductImageOperation[0]).Length, c.AllowPartialSuccess));
            Assert.Equal(new[] { "2 2 0 True", "2 0 0 True", "1 0 0 True", "0 0 2 True", "0 0 1 False", "0 0 1 False" }, chunks.ToArray());
            Assert.Same(request, Assert.Single(adapter.Split(request, 0)));
        }
    }
}
