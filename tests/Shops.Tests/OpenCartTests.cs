/*
 * Runs the OpenCart exchange and import servers against a StandIn started from opencart.py with a
 * fixed secret. Sends move warehouse goods into the shop's tables, while gets and imports bring
 * shop rows back into the warehouse. Tests seed shop rows with StandIn.Call "query" and read them
 * back with Rows ("select"). They read the warehouse through WhPro. A server is built with
 * Host.NewServer, started, driven by Host.Run with a run name, and stopped. Warehouse rows persist
 * between tests, so seeded order and product ids are random and the queries filter on them.
 */
using System;
using System.Data;
using System.Linq;
using JalreTia;
using Newtonsoft.Json.Linq;
using Telbebex.Common.CommonModule;
using Xunit;

namespace Shops.Tests
{
    /// <summary>025 "OpenCart Data Exchange (MSSQL)": the catalogue sent to the shop and its orders brought back.</summary>
    [Collection("Host")]
    public class OpenCartTests
    {
        private const string Type = "OpenCart Data Exchange (MSSQL)";
        /// <summary>
        /// Passed to the StandIn when it starts, and as the exchange's UserPassword through
        /// NewExchange; the seeding and reading calls send it as well.
        /// </summary>
        private const string Secret = "s3cret";

        private static StandIn NewShop()
        {
            // Every StandIn is started with --reset; the wrong-secret test expects oc_product to
            // be empty after its refused send.
            return new StandIn("opencart.py", "--database opencart_tests --secret " + Secret + " --reset");
        }

        /// <summary>
        /// The secret is a parameter so that WrongSecret_EndsTheSendWithAnErrorState can build an
        /// exchange with "wrong"; every other setting is fixed.
        /// </summary>
        private static DeviceServer NewExchange(StandIn shop, string secret)
        {
            return Host.NewServer(Type, s =>
            {
                // Host and port only, with no scheme, taken from the StandIn's Port.
                s.HTTPAddress = "127.0.0.1:" + shop.Port;
                s.GoodsGroupList = "Feed goods";
                s.GoodsGroupCodes = "'OBZ',";
                s.UserPassword = secret;
                s.GoodsIDField = GoodIDFields.Catalog1;
                s.MIPrice = MIPrices.PriceOut1;
                s.Usability = Usability.uAll;
                s.ServerObject = "1";
                s.DocumentType = MIOperation.Sale;
                // Names what a send carries; the send test checks that both manufacturers and
                // products arrive.
                s.DocumentTypesList = "Manufacturers;Products";
                s.StartTypeSendData = StartTypes.stManual;
                s.StartTypeGetData = StartTypes.stManual;
            });
        }

        /// <summary>
        /// Returns the "result" array of a select run through the StandIn; the tests cast each
        /// column value out of its rows.
        /// </summary>
        private static JArray Rows(StandIn shop, string sql)
        {
            return (JArray)shop.Call("select", Secret, sql)["result"];
        }

        /// <summary>
        /// Runs a query on the warehouse database and returns its first table; args fill the ?
        /// placeholders in order.
        /// </summary>
        private static DataTable WhPro(string sql, params object[] args)
        {
            return GlobalData.WHPro.dbApp.ExecuteDataset(sql, args).Tables[0];
        }

        [Fact]
        public void Send_PutsManufacturersAndGoodsWithPriceAndStockIntoTheShop()
        {
            int[] ids = Host.FeedGoods();
            using (StandIn shop = NewShop())
            {
                DeviceServer server = NewExchange(shop, Secret);
                server.StartWorking();
                Host.Run(server, "SendDataToERP");
                server.StopWorking();

                JArray makers = Rows(shop, "SELECT manufacturer_id, name FROM oc_manufacturer ORDER BY name");
                // Ordered by name, so makers[0] is Brewed and makers[1] is Leafy, which the
                // manufacturer check below relies on.
                Assert.Equal(new[] { "Brewed", "Leafy" }, makers.Select(m => (string)m["name"]).ToArray());
                JArray products = Rows(shop, "SELECT p.product_id, p.model, p.price, p.quantity, p.manufacturer_id, d.name, c.category_id FROM oc_product p " +
                                             "JOIN oc_product_description d ON d.product_id = p.product_id AND d.language_id = 1 " +
                                             "JOIN oc_product_to_category c ON c.product_id = p.product_id ORDER BY p.model");
                Assert.Equal(new[] { "OBZ1", "OBZ2" }, products.Select(p => (string)p["model"]).ToArray());
                Assert.Equal(ids, products.Select(p => (int)p["product_id"]).ToArray());
                Assert.Equal(new[] { "Green tea", "Black tea" }, products.Select(p => (string)p["name"]).ToArray());
                // Prices come back as text and are parsed with the invariant culture; OBZ1 must
                // read 3.2 and OBZ2 2.4.
                Assert.Equal(new[] { 3.2m, 2.4m }, products.Select(p => decimal.Parse((string)p["price"], System.Globalization.CultureInfo.InvariantCulture)).ToArray());
                Assert.Equal(new[] { 7, 0 }, products.Select(p => (int)p["quantity"]).ToArray());
                // With products ordered by model, OBZ1 (Green tea) must point at Leafy (makers[1])
                // and OBZ2 (Black tea) at Brewed (makers[0]).
                Assert.Equal(new[] { (string)makers[1]["manufacturer_id"], (string)makers[0]["manufacturer_id"] }, products.Select(p => (string)p["manufacturer_id"]).ToArray());
                // Every product's shop category must equal the warehouse ID of the OBZ goods
                // group, compared as a string.
                string group = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM goodsgroups WHERE Code = 'OBZ'").ToString();
                Assert.All(products, p => Assert.Equal(group, (string)p["category_id"]));
            }
        }

        [Fact]
        public void Get_SavesTheOrdersOfAKnownAndANewCustomerAsSalesAndMarksThem()
        {
            // Random order numbers keep this run's sales apart from those of earlier runs, since
            // the sales are found by Note "Document" plus the number.
            int first = new Random().Next(100000, 900000), second = first + 1;
            string known = "known" + first + "@example.com", fresh = "new" + first + "@example.com";
            TPartner partner = new TPartner { Code = "K" + first, Company = "Known customer " + first, email = known, GroupID = 1 };
            GlobalData.WHPro.partners.Partner = partner;
            Assert.True(GlobalData.WHPro.partners.Add());
            int knownID = GlobalData.WHPro.partners.Partner.ID;

            using (StandIn shop = NewShop())
            {
                // All four statements go in one query call, joined by "|". Order first has two
                // lines, 1001 at 2 × 5.5 = 11 and 1002 at 2 × 1.8 = 3.6, totalling 14.6. Order
                // second has one 1002 line totalling 3.6. Both start with order_status_id 1.
                shop.Call("query", Secret, string.Join("|",
                    "INSERT INTO `oc_order`(order_id, customer_id, firstname, lastname, email, payment_firstname, payment_lastname, payment_city, total, order_status_id, date_added) " +
                    "VALUES (" + first + ", 1, 'Ann', 'Known', '" + known + "', 'Ann', 'Known', 'Sofia', 14.6, 1, NOW())",
                    "INSERT INTO `oc_order`(order_id, customer_id, firstname, lastname, email, payment_firstname, payment_lastname, payment_city, total, order_status_id, date_added) " +
                    "VALUES (" + second + ", 2, 'Bob', 'New', '" + fresh + "', 'Bob', 'New', 'Plovdiv', 3.6, 1, NOW())",
                    "INSERT INTO oc_order_product(order_id, product_id, name, model, quantity, price, total) VALUES " +
                    "(" + first + ", 1, 'Coffee 250 g', '1001', 2, 5.5, 11), (" + first + ", 2, 'Tea 100 g', '1002', 2, 1.8, 3.6), (" + second + ", 2, 'Tea 100 g', '1002', 2, 1.8, 3.6)",
                    "INSERT INTO oc_order_total(order_id, code, title, value) VALUES (" + first + ", 'total', 'Total', 14.6), (" + second + ", 'total', 'Total', 3.6)"));
                DeviceServer server = NewExchange(shop, Secret);
                server.StartWorking();
                Host.Run(server, "GetDataFromERP");
                server.StopWorking();

                // Order first's lines must be saved as goods 1 and 2 at prices 5.5 and 1.8, both
                // under the partner added above with the known e-mail.
                DataTable sale1 = WhPro("SELECT GoodID, Qtty, PriceOut, PartnerID FROM operations WHERE OperType = 2 AND Note LIKE ? ORDER BY GoodID", "Document" + first + ";%");
                Assert.Equal(new[] { 1, 2 }, sale1.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])).ToArray());
                Assert.Equal(new[] { 5.5, 1.8 }, sale1.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["PriceOut"])).ToArray());
                Assert.All(sale1.Rows.Cast<DataRow>(), r => Assert.Equal(knownID, Convert.ToInt32(r["PartnerID"])));
                // Order second's e-mail matches no partner, so the saved partner must carry that
                // e-mail and the Company "Bob New" built from the order's names.
                DataTable sale2 = WhPro("SELECT o.GoodID, o.Qtty, p.Company, p.eMail FROM operations o JOIN partners p ON p.ID = o.PartnerID WHERE o.OperType = 2 AND o.Note LIKE ?", "Document" + second + ";%");
                Assert.Equal(1, sale2.Rows.Count);
                Assert.Equal(fresh, sale2.Rows[0]["eMail"]);
                Assert.Equal("Bob New", sale2.Rows[0]["Company"]);
                // After the get, both orders read status 2, where they were inserted with 1.
                Assert.Equal(new[] { "2", "2" }, Rows(shop, "SELECT order_status_id FROM `oc_order` ORDER BY order_id").Select(o => (string)o["order_status_id"]).ToArray());

                // An order whose status update was lost comes again and is not saved twice.
                shop.Call("query", Secret, "UPDATE `oc_order` SET order_status_id = 1 WHERE order_id = " + first);
                Host.Run(server, "GetDataFromERP");
                // Still the two rows of order first's two lines, not four, although the order was
                // read again.
                Assert.Equal(2, WhPro("SELECT ID FROM operations WHERE OperType = 2 AND Note LIKE ?", "Document" + first + ";%").Rows.Count);
                Assert.Equal("2", (string)Rows(shop, "SELECT order_status_id FROM `oc_order` WHERE order_id = " + first)[0]["order_status_id"]);
            }
        }

        [Fact]
        public void Import_BringsTheShopsNewGoodsWithTheirCategoryAndManufacturer()
        {
            // Category ids lie 200000 above the product ids, so 700000–799999 and 900000–999999
            // never overlap.
            int product = new Random().Next(700000, 800000), category = product + 200000;
            using (StandIn shop = NewShop())
            {
                // Two products: IMP with an EAN and manufacturer 7 (Acme), and IMQ with an empty
                // EAN and manufacturer 0, both in the new category. The doubled quote in Mate
                // d''Or is SQL escaping for one quote.
                shop.Call("query", Secret, string.Join("|",
                    "INSERT INTO oc_manufacturer(manufacturer_id, name) VALUES (7, 'Acme')",
                    "INSERT INTO oc_category(category_id, parent_id) VALUES (" + category + ", 0)",
                    "INSERT INTO oc_category_description(category_id, language_id, name) VALUES (" + category + ", 1, 'Imported " + category + "')",
                    "INSERT INTO oc_product(product_id, model, ean, price, manufacturer_id, minimum) VALUES (" + product + ", 'IMP" + product + "', '4000000000001', 9.9, 7, 1), (" + (product + 1) + ", 'IMQ" + product + "', '', 4.5, 0, 1)",
                    "INSERT INTO oc_product_description(product_id, language_id, name) VALUES (" + product + ", 1, 'Rooibos'), (" + (product + 1) + ", 1, 'Mate d''Or')",
                    "INSERT INTO oc_product_to_category(product_id, category_id) VALUES (" + product + ", " + category + "), (" + (product + 1) + ", " + category + ")"));
                // The import uses its own server type and manual start types instead of
                // NewExchange.
                DeviceServer server = Host.NewServer("OpenCart Import (MSSQL)", s =>
                {
                    s.HTTPAddress = "127.0.0.1:" + shop.Port;
                    s.UserPassword = Secret;
                    s.BoolOption3 = true;
                    s.ServerObject = "1";
                    s.Usability = Usability.All;
                    s.StartTypeSendData = StartTypes.Manually;
                    s.StartTypeGetData = StartTypes.Manually;
                });
                server.StartWorking();
                Host.Run(server, "GetDataFromERP");
                server.StopWorking();

                // Goods are looked up by the shop's product ids, so the import must keep those ids
                // as warehouse IDs.
                DataTable goods = WhPro("SELECT ID, Code, Name, PriceOut1, BarCode1, Catalog1, GroupID, Description FROM goods WHERE ID IN (?, ?) ORDER BY ID", product, product + 1);
                Assert.Equal(new[] { "IMP" + product, "IMQ" + product }, goods.Rows.Cast<DataRow>().Select(r => r["Code"].ToString()));
                Assert.Equal(new[] { "Rooibos", "Mate d'Or" }, goods.Rows.Cast<DataRow>().Select(r => r["Name"].ToString()));
                Assert.Equal(new[] { 9.9, 4.5 }, goods.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["PriceOut1"])));
                // The product with manufacturer 0 gets a single space in Catalog1, and both
                // products get a single space in Description.
                Assert.Equal(new[] { "Acme", " " }, goods.Rows.Cast<DataRow>().Select(r => r["Catalog1"].ToString()));
                Assert.Equal("4000000000001", goods.Rows[0]["BarCode1"]);
                // GroupID must be the shop's category id itself, and the goods group with that id
                // must carry the category's name.
                Assert.All(goods.Rows.Cast<DataRow>(), r => Assert.Equal(category, Convert.ToInt32(r["GroupID"])));
                Assert.All(goods.Rows.Cast<DataRow>(), r => Assert.Equal(" ", r["Description"]));
                Assert.Equal("Imported " + category, WhPro("SELECT Name FROM goodsgroups WHERE ID = ?", category).Rows[0]["Name"]);
            }
        }

        [Fact]
        public void WrongSecret_EndsTheSendWithAnErrorState()
        {
            using (StandIn shop = NewShop())
            {
                DeviceServer server = NewExchange(shop, "wrong");
                server.StartWorking();
                Host.Run(server, "SendDataToERP");

                // The state is read while the server still works, before StopWorking.
                Assert.Equal(ServerActiveState.saError, server.ServerActiveState);
                server.StopWorking();
                // After the refused send, no product has reached the shop's table.
                Assert.Empty(Rows(shop, "SELECT product_id FROM oc_product"));
            }
        }
    }
}
