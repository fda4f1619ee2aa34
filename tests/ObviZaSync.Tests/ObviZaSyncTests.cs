using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using JalreTia;
using Xunit;

namespace ObviZaSync.Tests
{
    /// <summary>
    /// Runs ObviZaSynchronization.exe as its README says (its .config names the shop at 127.0.0.1:8092, where
    /// each test starts stubs/shops/obviza_soap.py) on goods, a group and customers of the tests' own.
    /// </summary>
    public class ObviZaSyncTests
    {
        private static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        private static readonly string Root = Path.GetFullPath(Path.Combine(Bin, ".."));

        private static WarehousePro Database()
        {
            var wh = new WarehousePro();
            Assert.Equal(WhProInitResult.Normal, wh.Init());
            return wh;
        }

        /// <summary>Group OZS "Sync goods" with OZS1 "Green tea" and OZS2 "Black tea"; customers OZSC1, OZSC2 with e-mail and card.</summary>
        private static int Seed(WarehousePro wh)
        {
            var db = wh.dbApp;
            if (db.ExecuteScalar("SELECT ID FROM goodsgroups WHERE Code = 'OZS'") == null)
                db.ExecuteNonQuery("INSERT INTO goodsgroups (Name, Code) VALUES ('Sync goods', 'OZS')");
            int group = Convert.ToInt32(db.ExecuteScalar("SELECT ID FROM goodsgroups WHERE Code = 'OZS'"));
            foreach (var good in new[] { new[] { "OZS1", "Green tea" }, new[] { "OZS2", "Black tea" } })
            {
                db.ExecuteNonQuery("DELETE FROM goods WHERE Code = ?", good[0]);
                db.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Catalog1, Catalog2, Name, Name2, Measure1, Ratio, PriceOut1, PriceOut2, Description, IsVeryUsed, GroupID, Deleted) " +
                                   "VALUES (?, ?, 'Leafy', 'Tea', ?, ?, 'pcs', 1, 3, 3.2, 'Loose leaf', -1, ?, 0)", good[0], good[0] + "00", good[1], good[1], group);
            }
            foreach (var partner in new[] { "OZSC1", "OZSC2" })
            {
                db.ExecuteNonQuery("DELETE FROM partners WHERE Code = ?", partner);
                db.ExecuteNonQuery("INSERT INTO partners (Code, Company, MOL, City, Address, eMail, CardNumber, PriceGroup) VALUES (?, ?, 'Ivan', 'Sofia', '1 Main St', ?, ?, 1)",
                                   partner, partner + " Ltd", partner.ToLower() + "@example.com", "card" + partner);
            }
            return group;
        }

        private static Process Shop(string folder)
        {
            var shop = Process.Start(new ProcessStartInfo("python3", string.Format("\"{0}\" --port 8092 --folder \"{1}\" --username shop --password s3cret",
                Path.Combine(Root, "stubs", "shops", "obviza_soap.py"), folder)) { UseShellExecute = false, RedirectStandardOutput = true });
            Assert.Equal("ready", shop.StandardOutput.ReadLine());
            return shop;
        }

        private static string Run(int group)
        {
            var psi = new ProcessStartInfo("mono", "ObviZaSynchronization.exe -groups:" + group)
            {
                WorkingDirectory = Bin, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var program = Process.Start(psi))
            {
                string output = program.StandardOutput.ReadToEnd() + program.StandardError.ReadToEnd();
                Assert.True(program.WaitForExit(120000), "the program did not end");
                Assert.True(program.ExitCode == 0, output);
                return output;
            }
        }

        [Fact]
        public void SendsTheCatalogAndOnSecondRunOnlyWhatChanged()
        {
            var wh = Database();
            int group = Seed(wh);
            string folder = Path.Combine(Path.GetTempPath(), "obviza-sync-" + Guid.NewGuid().ToString("N"));
            using (var shop = Shop(folder))
                try
                {
                    Run(group);
                    string state = File.ReadAllText(Path.Combine(folder, "state.json"));
                    int[] goods = wh.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE Code IN ('OZS1', 'OZS2') ORDER BY Code").Tables[0].Rows
                                    .Cast<System.Data.DataRow>().Select(r => Convert.ToInt32(r["ID"])).ToArray();
                    foreach (int id in goods)
                        Assert.Contains("\"" + id + "\": {", state);
                    Assert.Contains("Green tea", state);
                    Assert.Contains("ozsc1@example.com", state);
                    Assert.Contains("ozsc2@example.com", state);

                    wh.dbApp.ExecuteNonQuery("UPDATE goods SET Name = 'Green tea, large' WHERE Code = 'OZS1'");
                    File.Delete(Path.Combine(folder, "calls.log"));
                    Run(group);
                    string calls = File.ReadAllText(Path.Combine(folder, "calls.log"));
                    var products = Regex.Matches(calls, "<ProductOperation[ >].*?</ProductOperation>").Cast<Match>().Select(m => m.Value).ToArray();
                    Assert.Single(products);
                    Assert.Contains("<Operation>UPDATE</Operation>", products[0]);
                    Assert.Contains("Green tea, large", products[0]);
                    Assert.DoesNotContain("<CustomerOperation", calls);
                }
                finally
                {
                    shop.Kill();
                }
        }

        [Fact]
        public void OrderPlacedInTheShopComesBackAsSale()
        {
            var wh = Database();
            int group = Seed(wh);
            int orderId = new Random().Next(100000, 999999);
            wh.dbApp.ExecuteNonQuery("DELETE FROM operations WHERE Note LIKE ?", "Document" + orderId + ";%");
            string folder = Path.Combine(Path.GetTempPath(), "obviza-sync-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "orders.xml"),
                "<Orders><Order><OrderId>" + orderId + "</OrderId><OrderStatus>1</OrderStatus><OrderCustomerEmail>ozsc1@example.com</OrderCustomerEmail><OrderTotal>9.60</OrderTotal>" +
                "<OrderBillingAddress><AddressFirstName>Ivan</AddressFirstName><AddressCompany>OZSC1 Ltd</AddressCompany><AddressCity>Sofia</AddressCity></OrderBillingAddress>" +
                "<OrderItems><OrderItemId>1</OrderItemId><OrderItemPrice>3.20</OrderItemPrice><OrderItemCustomerCurrencyPrice>3.20</OrderItemCustomerCurrencyPrice><OrderItemQty>2</OrderItemQty><OrderItemProductCode>OZS1</OrderItemProductCode></OrderItems>" +
                "<OrderItems><OrderItemId>2</OrderItemId><OrderItemPrice>3.20</OrderItemPrice><OrderItemCustomerCurrencyPrice>3.20</OrderItemCustomerCurrencyPrice><OrderItemQty>1</OrderItemQty><OrderItemProductCode>OZS2</OrderItemProductCode></OrderItems>" +
                "</Order></Orders>");
            using (var shop = Shop(folder))
                try
                {
                    Assert.Contains("1 orders saved", Run(group));
                    var rows = wh.dbApp.ExecuteDataset("SELECT g.Code, o.Qtty, o.OperType FROM operations o, goods g WHERE g.ID = o.GoodID AND o.Note LIKE ? ORDER BY g.Code",
                                                       new object[] { "Document" + orderId + ";%" }).Tables[0].Rows.Cast<System.Data.DataRow>()
                                 .Select(r => r["Code"] + " " + Convert.ToDouble(r["Qtty"]) + " " + r["OperType"]).ToArray();
                    Assert.Equal(new[] { "OZS1 2 2", "OZS2 1 2" }, rows);
                    Assert.Contains("\"synced_orders\": [\n  " + orderId, File.ReadAllText(Path.Combine(folder, "state.json")));
                }
                finally
                {
                    shop.Kill();
                }
        }
    }
}
