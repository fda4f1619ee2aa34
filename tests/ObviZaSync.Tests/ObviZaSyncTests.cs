/*
 * Runs the ObviZa synchronization program end to end against a Python SOAP shop script and checks
 * both the script's files and the Warehouse Pro database. Seed puts fixed goods, a group, a lot
 * and customers in place, and FreePort picks a port. Shop starts the script on that port and waits
 * until it reports ready. Run copies the program and its .config under a port-specific name,
 * points the copy at that port and sync mode, and runs it under Mono. Tests then read state.json
 * and calls.log from the script's folder, and kill the script when done.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using JalreTia;
using Xunit;

namespace ObviZaSync.Tests
{
    /// <summary>
    /// Runs ObviZaSynchronization.exe as its README says, with a copy of its .config naming the shop at a free
    /// port where each test starts stubs/shops/obviza_soap.py, on goods, a group and customers of the tests' own.
    /// </summary>
    public class ObviZaSyncTests
    {
        /// <summary>
        /// The test binaries' folder, which also holds the program and its .config.
        /// </summary>
        private static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// The parent of Bin, where the stubs folder is looked up.
        /// </summary>
        private static readonly string Root = Path.GetFullPath(Path.Combine(Bin, ".."));

        /// <summary>
        /// Opens the database and fails the test unless Init returns Normal.
        /// </summary>
        private static WarehousePro Database()
        {
            var wh = new WarehousePro();
            Assert.Equal(WhProInitResult.Normal, wh.Init());
            return wh;
        }

        /// <summary>Group OZS "Sync goods" with OZS1 "Green tea" and OZS2 "Black tea", 5 of each in store (a lot: a variant each);
        /// customers OZSC1, OZSC2 with e-mail and card.</summary>
        private static int Seed(WarehousePro wh)
        {
            // The group and the lot are created only when missing, then looked up again for their
            // IDs. Goods and customers are deleted and inserted anew on each call, so their IDs
            // change between runs and earlier runs' edits are undone.
            var db = wh.dbApp;
            if (db.ExecuteScalar("SELECT ID FROM goodsgroups WHERE Code = 'OZS'") == null)
                db.ExecuteNonQuery("INSERT INTO goodsgroups (Name, Code) VALUES ('Sync goods', 'OZS')");
            int group = Convert.ToInt32(db.ExecuteScalar("SELECT ID FROM goodsgroups WHERE Code = 'OZS'"));
            if (db.ExecuteScalar("SELECT ID FROM lots WHERE SerialNo = 'OZS'") == null)
                db.ExecuteNonQuery("INSERT INTO lots (SerialNo, Location) VALUES ('OZS', 'A1')");
            int lot = Convert.ToInt32(db.ExecuteScalar("SELECT ID FROM lots WHERE SerialNo = 'OZS'"));
            foreach (var good in new[] { new[] { "OZS1", "Green tea" }, new[] { "OZS2", "Black tea" } })
            {
                // Store rows are removed before the goods they refer to.
                db.ExecuteNonQuery("DELETE FROM store WHERE GoodID IN (SELECT ID FROM goods WHERE Code = ?)", good[0]);
                db.ExecuteNonQuery("DELETE FROM goods WHERE Code = ?", good[0]);
                db.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Catalog1, Catalog2, Name, Name2, Measure1, Ratio, PriceOut1, PriceOut2, Description, IsVeryUsed, GroupID, Deleted) " +
                                   "VALUES (?, ?, 'Leafy', 'Tea', ?, ?, 'pcs', 1, 3, 3.2, 'Loose leaf', -1, ?, 0)", good[0], good[0] + "00", good[1], good[1], group);
                // Adds one store row of 5 per good in object 1, tied to the OZS lot.
                db.ExecuteNonQuery("INSERT INTO store (ObjectID, GoodID, Qtty, Price, Lot, LotID, LotOrder) SELECT 1, ID, 5, 1, 'OZS', ?, 1 FROM goods WHERE Code = ?", lot, good[0]);
            }
            foreach (var partner in new[] { "OZSC1", "OZSC2" })
            {
                // Deletes by code or by e-mail, which also removes a partner that has the e-mail
                // under another code.
                db.ExecuteNonQuery("DELETE FROM partners WHERE Code = ? OR eMail = ?", partner, partner.ToLower() + "@example.com");
                db.ExecuteNonQuery("INSERT INTO partners (Code, Company, MOL, City, Address, eMail, CardNumber, PriceGroup) VALUES (?, ?, 'Ivan', 'Sofia', '1 Main St', ?, ?, 1)",
                                   partner, partner + " Ltd", partner.ToLower() + "@example.com", "card" + partner);
            }
            // Returns the group ID, which is passed to the program as -groups:.
            return group;
        }

        /// <summary>
        /// Asks the system for a free port by binding port 0, then releases it at once. The port is
        /// then used by the shop script or, in the last test, by nothing at all.
        /// </summary>
        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static Process Shop(string folder, int port)
        {
            var shop = Process.Start(new ProcessStartInfo("python3", string.Format("\"{0}\" --port {1} --folder \"{2}\" --username shop --password s3cret",
                Path.Combine(Root, "stubs", "shops", "obviza_soap.py"), port, folder)) { UseShellExecute = false, RedirectStandardOutput = true });
            // Blocks until the script prints its first line. Any first line other than "ready"
            // fails the test before the program runs.
            Assert.Equal("ready", shop.StandardOutput.ReadLine());
            return shop;
        }

        /// <summary>The program under another name in bin/, so that it reads the test's copy of its .config.</summary>
        private static string Run(int group, int port, string syncMode = "ReturnNonSynced", int exitCode = 0)
        {
            // The copy's name carries the port, so each copy reads its own .config.
            string exe = Path.Combine(Bin, "ObviZaSynchronization." + port + ".exe");
            File.Copy(Path.Combine(Bin, "ObviZaSynchronization.exe"), exe, true);
            // The .config copy swaps the default address port 8092 for the script's port, and the
            // ReturnNonSynced mode for the requested one.
            File.WriteAllText(exe + ".config", File.ReadAllText(Path.Combine(Bin, "ObviZaSynchronization.exe.config"))
                .Replace("127.0.0.1:8092", "127.0.0.1:" + port).Replace("syncMode=\"ReturnNonSynced\"", "syncMode=\"" + syncMode + "\""));
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" -groups:" + group)
            {
                WorkingDirectory = Bin, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            };
            // MONO_IOMAP=all makes Mono resolve file paths regardless of case or separator style.
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            try
            {
                using (var program = Process.Start(psi))
                {
                    // Both streams are read to the end before waiting. The combined text becomes
                    // the failure message when the exit code differs.
                    string output = program.StandardOutput.ReadToEnd() + program.StandardError.ReadToEnd();
                    // Allows the program 120000 ms, which is two minutes, to end.
                    Assert.True(program.WaitForExit(120000), "the program did not end");
                    Assert.True(program.ExitCode == exitCode, output);
                    return output;
                }
            }
            finally
            {
                // The copies are removed even when an assertion fails.
                File.Delete(exe);
                File.Delete(exe + ".config");
            }
        }

        [Fact]
        public void SendsTheCatalogAndOnSecondRunOnlyWhatChanged()
        {
            var wh = Database();
            int group = Seed(wh);
            string folder = Path.Combine(Path.GetTempPath(), "obviza-sync-" + Guid.NewGuid().ToString("N"));
            int port = FreePort();
            using (var shop = Shop(folder, port))
                try
                {
                    // The first run sends everything. Afterwards state.json holds an entry keyed
                    // by each good's ID, the goods' names and both customers' e-mails.
                    Run(group, port);
                    string state = File.ReadAllText(Path.Combine(folder, "state.json"));
                    int[] goods = wh.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE Code IN ('OZS1', 'OZS2') ORDER BY Code").Tables[0].Rows
                                    .Cast<System.Data.DataRow>().Select(r => Convert.ToInt32(r["ID"])).ToArray();
                    foreach (int id in goods)
                        Assert.Contains("\"" + id + "\": {", state);
                    Assert.Contains("Green tea", state);
                    Assert.Contains("ozsc1@example.com", state);
                    Assert.Contains("ozsc2@example.com", state);

                    // Only OZS1 changes: it gets a new name and a store quantity of 7 instead of
                    // 5.
                    wh.dbApp.ExecuteNonQuery("UPDATE goods SET Name = 'Green tea, large' WHERE Code = 'OZS1'");
                    wh.dbApp.ExecuteNonQuery("UPDATE store SET Qtty = 7 WHERE GoodID IN (SELECT ID FROM goods WHERE Code = 'OZS1')");
                    // calls.log is removed so it holds only the second run's calls.
                    File.Delete(Path.Combine(folder, "calls.log"));
                    Run(group, port);
                    string calls = File.ReadAllText(Path.Combine(folder, "calls.log"));
                    // Exactly one product call must appear, an UPDATE with the new name, along
                    // with exactly one variant call with quantity 7. Unchanged customers produce
                    // no customer call.
                    var products = Regex.Matches(calls, "<ProductOperation[ >].*?</ProductOperation>").Cast<Match>().Select(m => m.Value).ToArray();
                    Assert.Single(products);
                    Assert.Contains("<Operation>UPDATE</Operation>", products[0]);
                    Assert.Contains("Green tea, large", products[0]);
                    var variants = Regex.Matches(calls, "<ProductVariantOperation[ >].*?</ProductVariantOperation>").Cast<Match>().Select(m => m.Value).ToArray();
                    Assert.Contains("<ProductVariantQuantity>7</ProductVariantQuantity>", Assert.Single(variants));
                    Assert.DoesNotContain("<CustomerOperation", calls);
                }
                finally
                {
                    // Stops the script whether or not the assertions pass.
                    shop.Kill();
                }
        }

        [Fact]
        public void OrderPlacedInTheShopComesBackAsSale()
        {
            var wh = Database();
            int group = Seed(wh);
            // A random order id is used, and any earlier operations with its note are removed, so
            // only this run's rows are counted.
            int orderId = new Random().Next(100000, 999999);
            wh.dbApp.ExecuteNonQuery("DELETE FROM operations WHERE Note LIKE ?", "Document" + orderId + ";%");
            string folder = Path.Combine(Path.GetTempPath(), "obviza-sync-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            // The script's orders.xml holds one order from customer OZSC1: 2 × OZS1 and 1 × OZS2
            // at 3.20 each, 9.60 in all.
            File.WriteAllText(Path.Combine(folder, "orders.xml"),
                "<Orders><Order><OrderId>" + orderId + "</OrderId><OrderStatus>1</OrderStatus><OrderCustomerEmail>ozsc1@example.com</OrderCustomerEmail><OrderTotal>9.60</OrderTotal>" +
                "<OrderBillingAddress><AddressFirstName>Ivan</AddressFirstName><AddressCompany>OZSC1 Ltd</AddressCompany><AddressCity>Sofia</AddressCity></OrderBillingAddress>" +
                "<OrderItems><OrderItemId>1</OrderItemId><OrderItemPrice>3.20</OrderItemPrice><OrderItemCustomerCurrencyPrice>3.20</OrderItemCustomerCurrencyPrice><OrderItemQty>2</OrderItemQty><OrderItemProductCode>OZS1</OrderItemProductCode></OrderItems>" +
                "<OrderItems><OrderItemId>2</OrderItemId><OrderItemPrice>3.20</OrderItemPrice><OrderItemCustomerCurrencyPrice>3.20</OrderItemCustomerCurrencyPrice><OrderItemQty>1</OrderItemQty><OrderItemProductCode>OZS2</OrderItemProductCode></OrderItems>" +
                "</Order></Orders>");
            int port = FreePort();
            using (var shop = Shop(folder, port))
                try
                {
                    // The program's output must report the one saved order.
                    Assert.Contains("1 orders saved", Run(group, port));
                    // Rows are found by the note "Document", the order id and ";", and are sorted
                    // by code.
                    var rows = wh.dbApp.ExecuteDataset("SELECT g.Code, o.Qtty, o.OperType FROM operations o, goods g WHERE g.ID = o.GoodID AND o.Note LIKE ? ORDER BY g.Code",
                                                       new object[] { "Document" + orderId + ";%" }).Tables[0].Rows.Cast<System.Data.DataRow>()
                                 .Select(r => r["Code"] + " " + Convert.ToDouble(r["Qtty"]) + " " + r["OperType"]).ToArray();
                    // Each order item becomes an operation of type 2 with the ordered quantity.
                    Assert.Equal(new[] { "OZS1 2 2", "OZS2 1 2" }, rows);
                    // state.json must list the order id first under synced_orders, written as
                    // two-space indented JSON.
                    Assert.Contains("\"synced_orders\": [\n  " + orderId, File.ReadAllText(Path.Combine(folder, "state.json")));
                }
                finally
                {
                    shop.Kill();
                }
        }

        /// <summary>
        /// What the shop holds and Warehouse Pro no longer sends (goods deleted, a partner removed): with
        /// syncMode ReturnSyncedOnly it stays as it is; with ReturnNonSynced the goods are deleted in the shop
        /// and the customer comes back as a new partner, partner 1 untouched.
        /// </summary>
        [Fact]
        public void SyncModeDecidesWhetherWhatOnlyTheShopHoldsComesBack()
        {
            var wh = Database();
            int group = Seed(wh);
            // Partner 1 is created if missing, so its e-mail can be compared before and after the
            // runs.
            if (wh.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE ID = 1") == null)
                wh.dbApp.ExecuteNonQuery("INSERT INTO partners (ID, Code, Company, eMail) VALUES (1, 'OZSP1', 'Retail', '')");
            string folder = Path.Combine(Path.GetTempPath(), "obviza-sync-" + Guid.NewGuid().ToString("N"));
            string calls = Path.Combine(folder, "calls.log");
            int port = FreePort();
            using (var shop = Shop(folder, port))
                try
                {
                    // The first run syncs all the seeded goods and customers to the shop.
                    Run(group, port);
                    wh.dbApp.ExecuteNonQuery("UPDATE goods SET Deleted = 1 WHERE Code = 'OZS2'");
                    wh.dbApp.ExecuteNonQuery("DELETE FROM partners WHERE Code = 'OZSC2'");
                    // Partner 1's e-mail is kept to show that the last run leaves it as it was.
                    object partner1 = wh.dbApp.ExecuteScalar("SELECT eMail FROM partners WHERE ID = 1");

                    File.Delete(calls);
                    // With ReturnSyncedOnly no DELETE is sent and the removed customer is not
                    // brought back.
                    Run(group, port, "ReturnSyncedOnly");
                    Assert.DoesNotContain("<Operation>DELETE</Operation>", File.ReadAllText(calls));
                    Assert.Null(wh.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = 'ozsc2@example.com'"));

                    File.Delete(calls);
                    Run(group, port, "ReturnNonSynced");
                    // With ReturnNonSynced the only product call is a DELETE.
                    var products = Regex.Matches(File.ReadAllText(calls), "<ProductOperation[ >].*?</ProductOperation>").Cast<Match>().Select(m => m.Value).ToArray();
                    Assert.Contains("<Operation>DELETE</Operation>", Assert.Single(products));
                    // The customer comes back as a partner found by e-mail, with an ID other than
                    // 1.
                    object partner = wh.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = 'ozsc2@example.com'");
                    Assert.NotNull(partner);
                    Assert.NotEqual(1, Convert.ToInt32(partner));
                    Assert.Equal(partner1, wh.dbApp.ExecuteScalar("SELECT eMail FROM partners WHERE ID = 1"));
                }
                finally
                {
                    shop.Kill();
                }
        }

        /// <summary>The shop unreachable: the run stops at its first call with the connection error, exit code 1.</summary>
        [Fact]
        public void UnreachableShopStopsTheRun()
        {
            // A fresh free port with no script started. Run expects exit code 1 and returns the
            // output.
            string output = Run(Seed(Database()), FreePort(), exitCode: 1);
            // EndpointNotFoundException in the output, together with no "Synchronization done",
            // shows the run stopped at its first call.
            Assert.Contains("EndpointNotFoundException", output);
            Assert.DoesNotContain("Synchronization done", output);
        }
    }
}
