/*
 * Runs the "ObviZa Data Exchange(XML)" server end to end against a StandIn built by NewShop. Each
 * test creates a server section through Host.NewServer with NewExchange's settings, starts it and
 * drives one named run with Host.Run. The send test reads the feed.xml found in the StandIn's
 * folder afterwards. The get test writes orders.xml into that folder first, then checks the
 * warehouse database, the StandIn's status.log and calls.log, and the ObvizaLastOrderNumber
 * property. All of these are shared through GlobalData, so each test sets up the rows and
 * properties it depends on.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using Telbebex.Common.CommonModule;
using Xunit;

namespace Shops.Tests
{
    /// <summary>029 "ObviZa Data Exchange(XML)": the XML feed posted to the shop and the shop's orders brought back.</summary>
    [Collection("Host")]
    public class ObviZaTests
    {
        /// <summary>
        /// Host.NewServer writes this as the section's ServerType.
        /// </summary>
        private const string Type = "ObviZa Data Exchange(XML)";
        /// <summary>
        /// Every element the send test reads from feed.xml is in this namespace; a lookup by bare
        /// name would find nothing.
        /// </summary>
        private static readonly XNamespace Dealer = "http://schemas.obviza.com/dealer/v1";

        private static StandIn NewShop()
        {
            // The login and secret given here are the ones NewExchange writes as UserLogin and
            // UserPassword, so the exchange and the StandIn agree.
            return new StandIn("obviza.py", "--username shop --secret s3cret");
        }

        private static DeviceServer NewExchange(StandIn shop, string serverObject)
        {
            // Only serverObject varies: the working tests pass "1", and SaleWithoutObject passes
            // an empty string to show that a sale exchange will not start without one.
            return Host.NewServer(Type, s =>
            {
                s.GoodsGroupList = "Feed goods";
                s.GoodsGroupCodes = "'OBZ',";
                s.HTTPAddress = shop.Url;
                s.UserLogin = "shop";
                s.UserPassword = "s3cret";
                s.DocumentType = MIOperation.Sale;
                s.ServerObject = serverObject;
                // StringOption0 comes back as the currencycode attribute of each ProductPrice in
                // the feed.
                s.StringOption0 = "BGN";
                s.MIPrice = MIPrices.PriceOut1;
                s.GoodsIDField = GoodIDFields.Catalog1;
                s.Usability = Usability.AllProducts;
                s.StartTypeSendData = StartTypes.OnlyGet;
                s.StartTypeGetData = StartTypes.OnlySend;
            });
        }

        /// <summary>
        /// Builds one order element by plain concatenation with no escaping, so the values passed
        /// must not hold XML markup characters; shipping and billing names are the same and the pay
        /// total is always 0.
        /// </summary>
        private static string Order(int id, string email, string first, string last, string lines)
        {
            return "<Order><OrderID>" + id + "</OrderID><OrderCustomerEmail>" + email + "</OrderCustomerEmail>" +
                   "<OrderShippingFirstName>" + first + "</OrderShippingFirstName><OrderShippingLastName>" + last + "</OrderShippingLastName>" +
                   "<OrderShippingAddress1>1 Shop Street</OrderShippingAddress1><OrderShippingCity>Sofia</OrderShippingCity>" +
                   "<OrderBillingFirstName>" + first + "</OrderBillingFirstName><OrderBillingLastName>" + last + "</OrderBillingLastName>" +
                   "<OrderTotalPayAmount>0</OrderTotalPayAmount><OrderItems>" + lines + "</OrderItems></Order>";
        }

        /// <summary>
        /// Quantity and price are passed as text, so the test controls their exact form; they use a
        /// decimal point, which the get test reads under a comma culture.
        /// </summary>
        private static string Line(string code, string qtty, string price)
        {
            return "<OrderItem><OrderItemProductCode>" + code + "</OrderItemProductCode><OrderItemQty>" + qtty + "</OrderItemQty><OrderItemPrice>" + price + "</OrderItemPrice></OrderItem>";
        }

        [Fact]
        public void Send_PostsTheFeedOfTheGoodsWithPriceStockBrandAndCategory()
        {
            // The returned ids are expected as the feed's ProductID values, in the same order as
            // the codes OBZ1 and OBZ2.
            int[] ids = Host.FeedGoods();
            using (StandIn shop = NewShop())
            {
                DeviceServer server = NewExchange(shop, "1");
                server.StartWorking();
                Assert.True(server.Started);
                Host.Run(server, "SendDataToERP");
                server.StopWorking();

                // The feed is read from the StandIn's folder only after StopWorking, once the send
                // run has finished.
                XDocument feed = XDocument.Load(Path.Combine(shop.Folder, "feed.xml"));
                Assert.Equal(Dealer + "Response", feed.Root.Name);
                XElement[] products = feed.Root.Element(Dealer + "Products").Elements(Dealer + "Product").ToArray();
                Assert.Equal(new[] { "OBZ1", "OBZ2" }, products.Select(p => (string)p.Element(Dealer + "ProductCode")).ToArray());
                Assert.Equal(ids.Select(i => i.ToString()), products.Select(p => (string)p.Element(Dealer + "ProductID")));
                Assert.Contains("Green tea", products[0].Element(Dealer + "ProductName").Value);
                Assert.Contains("Black tea", products[1].Element(Dealer + "ProductName").Value);
                // Parsed with the invariant culture because the feed's numbers use a decimal point
                // whatever the thread's culture; the first product must read 3.2 and the second
                // 2.4.
                Assert.Equal(new[] { 3.2, 2.4 }, products.Select(p => double.Parse(p.Element(Dealer + "ProductPrice").Value, System.Globalization.CultureInfo.InvariantCulture)));
                Assert.Equal("BGN", (string)products[0].Element(Dealer + "ProductPrice").Attribute("currencycode"));
                Assert.Equal(new[] { 7.0, 0.0 }, products.Select(p => double.Parse(p.Element(Dealer + "ProductQuantity").Value, System.Globalization.CultureInfo.InvariantCulture)));
                // Single throws unless exactly one Categories element exists anywhere under the
                // root.
                Assert.Contains("Feed goods", feed.Root.Descendants(Dealer + "Categories").Single().Value);
                Assert.Contains("Leafy", feed.Root.Element(Dealer + "Brands").Value);
                Assert.Contains("Brewed", feed.Root.Element(Dealer + "Brands").Value);
            }
        }

        [Fact]
        public void Get_SavesTheOrdersOfAKnownAndANewCustomerAsSalesAndMarksThemDone()
        {
            // Random order numbers keep this run's sales apart from rows that earlier runs left in
            // the same database, because every later query filters Note on "Document" plus the
            // order number; the three are consecutive, so third is the last one saved.
            int first = new Random().Next(100000, 900000), second = first + 1, third = first + 2;
            string known = "known" + first + "@example.com", fresh = "new" + first + "@example.com";
            GlobalData.WHPro.partners.Partner = new TPartner { Code = "K" + first, Company = "Known customer " + first, email = known, GroupID = 1 };
            Assert.True(GlobalData.WHPro.partners.Add());
            int knownID = GlobalData.WHPro.partners.Partner.ID;
            // No "ObviZa" partner group yet: the first new customer creates it.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE partners SET GroupID = 1 WHERE GroupID IN (SELECT ID FROM partnersgroups WHERE Name = 'ObviZa')");
            // The partners were moved to group 1 just above, so this delete leaves none of them
            // pointing at a group that no longer exists.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("DELETE FROM partnersgroups WHERE Name = 'ObviZa'");
            // Inserts a partners group coded AAB named Shops only when the lookup returns null.
            if (GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM partnersgroups WHERE Code = 'AAB'") == null)
                GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO partnersgroups (Code, Name) VALUES ('AAB', 'Shops')");
            // Starting from 0 makes the first poll take all three orders; the property must end at
            // third.
            GlobalData.UpdateProperty("ObvizaLastOrderNumber", "0");
            // A partner without an e-mail, which an order without one must leave as it is.
            GlobalData.WHPro.partners.Partner = new TPartner { Code = "B" + first, Company = "Blank " + first, email = "", GroupID = 1 };
            Assert.True(GlobalData.WHPro.partners.Add());
            // Snapshot of every partner with an empty e-mail, taken before the run, so that each
            // Company can be compared after it.
            DataTable blank = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Company FROM partners WHERE eMail = '' ORDER BY ID").Tables[0];

            using (StandIn shop = NewShop())
            {
                File.WriteAllText(Path.Combine(shop.Folder, "orders.xml"), "<Orders>" +
                    Order(first, known, "Ann", "Known", Line("1001", "2", "5.5") + Line("1002-BIG", "1", "1.8")) +
                    Order(second, fresh, "Bob", "New", Line("1002", "3", "1.8")) +
                    Order(third, "", "Cy", "Nomail", Line("1002", "1", "1.8")) + "</Orders>");
                DeviceServer server = NewExchange(shop, "1");
                server.StartWorking();
                // The shop's amounts have a decimal point on a machine whose numbers have a comma.
                System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("bg-BG");
                // Good 1's third barcode holds good 2's code, which the order lines give.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET Barcode3 = '41002' WHERE ID = 1");
                // The culture and Barcode3 are restored in finally, so a failing run leaves
                // neither to the tests that run after it.
                try
                {
                    Host.Run(server, "GetDataFromERP");
                }
                finally
                {
                    System.Threading.Thread.CurrentThread.CurrentCulture = culture;
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET Barcode3 = '' WHERE ID = 1");
                }
                server.StopWorking();

                DataTable sale1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, Qtty, PriceOut, PartnerID FROM operations WHERE OperType = 2 AND Note LIKE ? ORDER BY GoodID", "Document" + first + ";%").Tables[0];
                Assert.Equal(new[] { 1, 2 }, sale1.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
                Assert.Equal(new[] { 2.0, 1.0 }, sale1.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
                Assert.Equal(new[] { 5.5, 1.8 }, sale1.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["PriceOut"])));
                Assert.All(sale1.Rows.Cast<DataRow>(), r => Assert.Equal(knownID, Convert.ToInt32(r["PartnerID"])));
                // The LEFT JOIN keeps the row even when the partner has no group, so a missing
                // group fails the GroupName check instead of returning no rows.
                DataTable sale2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.GoodID, o.Qtty, p.Company, p.GroupID, g.Name AS GroupName FROM operations o JOIN partners p ON p.ID = o.PartnerID " +
                                                                        "LEFT JOIN partnersgroups g ON g.ID = p.GroupID WHERE o.OperType = 2 AND o.Note LIKE ?", "Document" + second + ";%").Tables[0];
                Assert.Equal(1, sale2.Rows.Count);
                Assert.Equal(2, Convert.ToInt32(sale2.Rows[0]["GoodID"]));
                Assert.Equal(3.0, Convert.ToDouble(sale2.Rows[0]["Qtty"]));
                Assert.Equal("Bob New", sale2.Rows[0]["Company"]);
                Assert.Equal("ObviZa", sale2.Rows[0]["GroupName"]);
                // The order without an e-mail makes its own partner and touches no other.
                Assert.Equal("Cy Nomail", GlobalData.WHPro.dbApp.ExecuteScalar("SELECT p.Company FROM operations o JOIN partners p ON p.ID = o.PartnerID WHERE o.OperType = 2 AND o.Note LIKE ?", "Document" + third + ";%"));
                // Each snapshot partner must still carry its old Company, so the order without an
                // e-mail was not matched to any of them.
                Assert.All(blank.Rows.Cast<DataRow>(), r => Assert.Equal(r["Company"], GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Company FROM partners WHERE ID = ?", r["ID"])));
                // status.log must hold exactly one line per order, each order number followed by
                // 5, in order.
                Assert.Equal(new[] { first + " 5", second + " 5", third + " 5" }, File.ReadAllLines(Path.Combine(shop.Folder, "status.log")));
                Assert.Equal(third.ToString(), GlobalData.GetApplicationProperty("ObvizaLastOrderNumber", "0"));

                // The next poll asks only for orders after the last one saved: nothing comes again.
                Host.Run(server, "GetDataFromERP");
                Assert.Equal(3, File.ReadAllLines(Path.Combine(shop.Folder, "status.log")).Length);
                // The last call in calls.log asks for orders after third, the
                // ObvizaLastOrderNumber saved by the first poll.
                Assert.EndsWith("getorders " + third, File.ReadAllLines(Path.Combine(shop.Folder, "calls.log")).Last());
            }
        }

        [Fact]
        public void SaleWithoutObject_IsRefusedAtStart()
        {
            using (StandIn shop = NewShop())
            {
                DeviceServer server = NewExchange(shop, "");
                server.StartWorking();

                // StartWorking returns without throwing; the refusal shows only in Started and
                // ServerActiveState.
                Assert.False(server.Started);
                Assert.Equal(ServerActiveState.Error, server.ServerActiveState);
            }
        }
    }
}
