using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Exchange.Tests
{
    /// <summary>021 ValroRex electronic invoices (HTTP portal) and 027 Revenue Georgia (SOAP services).</summary>
    [Collection("Exchange")]
    public class PortalTests
    {
        private readonly ExchangeFixture fx;
        public PortalTests(ExchangeFixture fx) { this.fx = fx; }

        private static string Uniq() { return Guid.NewGuid().ToString("N").Substring(0, 6); }

        private DeviceServer ValroRex(bool send, int port = 0)
        {
            if (port == 0) port = fx.Web;
            return ExchangeFixture.NewServer("ValroRex Electronic Invoices", s =>
            {
                s.Interface = Interfaces.INET;
                s.HTTPAddress = "http://127.0.0.1:" + port + "/valrorex";
                s.GlobalExchangeFolder = Path.Combine(fx.Work, "valrorex" + Uniq());
                s.UserLogin = "shop";
                s.UserPassword = "secret";
                s.ServerObject = "Main store";
                s.StartTypeSendData = send ? StartTypes.Immediately : StartTypes.NeverRun;
                s.StartTypeGetData = send ? StartTypes.NeverRun : StartTypes.Immediately;
            });
        }

        [Fact]
        public void ValroRex_UploadsTheInvoicesToThePortal()
        {
            var g = Data.Goods();
            string code = "V" + Uniq();
            int acct = Data.Sale(Data.Partner(code, bulstat: "1" + DateTime.Now.Ticks % 100000000), g, 2, 5.5, 3, 1.8);
            Data.Invoice(acct, "55" + acct);

            ExchangeFixture.RunOnce(ValroRex(true));

            XElement invoice = Directory.GetFiles(Path.Combine(fx.Work, "web", "valrorex"), "*.xml").Select(f => XDocument.Load(f))
                .SelectMany(d => d.Descendants("invoice")).Single(i => i.Element("head").Element("name_c").Value == "Shop " + code);
            Assert.Equal(new[] { g[0].Code + ":2.000", g[1].Code + ":3.000" }.OrderBy(x => x), invoice.Element("body").Elements("row").Select(r => r.Element("codeprod").Value + ":" + r.Element("quantity").Value).OrderBy(x => x));
            Assert.Equal("16.40", invoice.Element("footer").Element("totalinvoice").Value);
            Assert.StartsWith("ProcessedIR", Data.Note(acct));

            // An upload that fails (no portal on the port) leaves the invoice to be sent again.
            int failed = Data.Sale(Data.Partner(code, bulstat: "1" + DateTime.Now.Ticks % 100000000), g, 1, 5.5, 1, 1.8);
            Data.Invoice(failed, "55" + failed);
            ExchangeFixture.RunOnce(ValroRex(true, 1));
            Assert.DoesNotContain("ProcessedIR", Data.Note(failed));
        }
        [Fact]
        public void ValroRex_DownloadsTheSuppliersInvoicesAsDeliveries()
        {
            var g = Data.Goods();
            string number = "INV" + Uniq(), supplier = "7" + DateTime.Now.Ticks % 10000000;
            string kept = Path.Combine(fx.Work, "web", "valrorex");
            int port = fx.Web;
            foreach (string f in Directory.GetFiles(kept)) File.Delete(f);
            File.WriteAllText(Path.Combine(kept, "0000.xml"),
                "<invoices><invocelist><invoice><head><id>" + number + "</id><date>2026-12-14</date><releasedate>2026-12-14</releasedate>" +
                "<fiscalcode_f>" + supplier + "</fiscalcode_f><VATcode_f>BG" + supplier + "</VATcode_f><name_f>Supplier " + supplier + "</name_f>" +
                "<address_f>3 Depot St,Varna</address_f><fiscalcode_c>123456789</fiscalcode_c><name_c>Demo Company Ltd</name_c></head><body>" +
                "<row><rownumber>1</rownumber><barcodeprod>" + g[0].Bar + "</barcodeprod><codeprod>" + g[0].Code + "</codeprod><nameprod>" + g[0].Name + "</nameprod><quantity>5</quantity><um>PCE</um><priceperunit>3.50</priceperunit><VATrate>20</VATrate><amountVAT>3.50</amountVAT><amount>17.50</amount><totalamount>21.00</totalamount></row>" +
                "<row><rownumber>2</rownumber><barcodeprod>" + g[1].Bar + "</barcodeprod><codeprod>" + g[1].Code + "</codeprod><nameprod>" + g[1].Name + "</nameprod><quantity>10</quantity><um>PCE</um><priceperunit>1.00</priceperunit><VATrate>20</VATrate><amountVAT>2.00</amountVAT><amount>10.00</amount><totalamount>12.00</totalamount></row>" +
                "</body><footer><totalamount>27.50</totalamount><totalamountVAT>5.50</totalamountVAT><totalinvoice>33.00</totalinvoice></footer></invoice></invocelist></invoices>");

            ExchangeFixture.RunOnce(ValroRex(false));

            var rows = Data.WH.dbApp.ExecuteDataset("SELECT GoodID, Qtty, PriceIn, PartnerID FROM operations WHERE OperType = 1 AND Note = ? ORDER BY GoodID", "Purchase " + number).Tables[0];
            Assert.Equal(new[] { g[0].ID + ":5", g[1].ID + ":10" }, rows.Rows.Cast<System.Data.DataRow>().Select(r => r["GoodID"] + ":" + Convert.ToDouble(r["Qtty"])));
            Assert.Equal(4.2, Convert.ToDouble(rows.Rows[0]["PriceIn"]), 3);
            Assert.Equal("Supplier " + supplier, Data.WH.dbApp.ExecuteScalar("SELECT Company FROM partners WHERE ID = ?", rows.Rows[0]["PartnerID"]));
            string request = File.ReadAllText(Directory.GetFiles(Path.Combine(fx.Work, "web", "requests"), "*_XML_downloadinvoices.xml").Max());
            Assert.Contains("%3cusername%3eshop%3c%2fusername%3e", request);
            Assert.Equal(DateTime.Now.ToString("dd-MM-yyyy"), GlobalData.GetApplicationProperty("ValroRexPeriod", ""));
        }
        private DeviceServer Revenue(bool send)
        {
            int port = fx.Web;
            return ExchangeFixture.NewServer("Revenue Georgia Electronic Invoices/WayBills", s =>
            {
                s.Interface = Interfaces.WebService;
                s.HTTPAddress = "http://127.0.0.1:" + port + "/revenue";
                s.GlobalExchangeFolder = Path.Combine(fx.Work, "revenue" + Uniq());
                s.UserLogin = "shop";
                s.UserPassword = "secret";
                s.StringOption0 = "service";
                s.StringOption1 = "servicepw";
                s.ServerObject = "Main store";
                s.StartTypeSendData = send ? StartTypes.OnStart : StartTypes.Manually;
                s.StartTypeGetData = send ? StartTypes.Manually : StartTypes.OnStart;
            });
        }

        [Fact]
        public void Revenue_SendsTheWaybillAndTheInvoiceToTheTaxService()
        {
            var g = Data.Goods();
            string code = "R" + Uniq(), tin = (20000000 + DateTime.Now.Ticks % 10000000).ToString();
            int acct = Data.Sale(Data.Partner(code, bulstat: tin), g, 2, 5.5, 3, 1.8);
            Data.Invoice(acct, "66" + acct);

            ExchangeFixture.RunOnce(Revenue(true), 300);

            string kept = Path.Combine(fx.Work, "web", "revenue");
            XElement waybill = Directory.GetFiles(kept, "save_waybill_*.xml").Select(f => XElement.Parse(File.ReadAllText(f)))
                .Single(w => w.Element("BUYER_NAME").Value == "Shop " + code);
            Assert.Equal(new[] { g[0].Name + ":2", g[1].Name + ":3" }.OrderBy(x => x), waybill.Descendants("GOODS").Select(x => x.Element("W_NAME").Value.Trim() + ":" + Convert.ToDouble(x.Element("QUANTITY").Value)).OrderBy(x => x));
            Assert.Equal("101", waybill.Element("SELER_UN_ID").Value);
            string saved = Directory.GetFiles(kept, "save_invoice_*.xml").Where(f => !f.Contains("_desc_"))
                .Single(f => XElement.Parse(File.ReadAllText(f)).Elements().Any(e => e.Name.LocalName == "buyer_un_id" && e.Value == tin));
            string record = Path.GetFileNameWithoutExtension(saved).Substring(13).TrimStart('0');
            var lines = Directory.GetFiles(kept, "save_invoice_desc_*.xml").OrderBy(f => f).Select(f => XElement.Parse(File.ReadAllText(f)))
                .Where(d => d.Elements().Any(e => e.Name.LocalName == "invois_id" && e.Value == record)).ToList();
            Assert.Equal(new[] { g[0].Name, g[1].Name }.OrderBy(x => x), lines.Select(d => d.Elements().Single(e => e.Name.LocalName == "goods").Value.Trim()).OrderBy(x => x));
            Assert.StartsWith("ProcessedRevenueINVOICE", Data.Note(acct));
        }
        [Fact]
        public void Revenue_ReadsTheBuyersWaybillsAsDeliveriesOnce()
        {
            var g = Data.Goods();
            int port = fx.Web;
            string tin = (30000000 + DateTime.Now.Ticks % 10000000).ToString(), number = "WB" + Uniq(), newCode = "G" + Uniq();
            File.WriteAllText(Path.Combine(fx.Work, "web", "revenue", "buyer", number + ".xml"),
                "<WAYBILL><ID>" + (int.Parse(tin) % 1000000 + 1000000) + "</ID><TYPE>2</TYPE><CREATE_DATE>2026-12-10T10:00:00</CREATE_DATE><SELLER_TIN>" + tin + "</SELLER_TIN>" +
                "<SELLER_NAME>Supplier " + tin + "</SELLER_NAME><SELER_UN_ID>" + tin + "</SELER_UN_ID><FULL_AMOUNT>40</FULL_AMOUNT><WAYBILL_NUMBER>" + number + "</WAYBILL_NUMBER>" +
                "<GOODS_LIST><GOODS><ID>" + g[0].Code + "</ID><W_NAME>" + g[0].Name + "</W_NAME><QUANTITY>5</QUANTITY><PRICE>4</PRICE><BAR_CODE>" + g[0].Bar + "</BAR_CODE></GOODS>" +
                "<GOODS><ID>" + newCode + "</ID><W_NAME>Sugar " + newCode + "</W_NAME><QUANTITY>7</QUANTITY><PRICE>2.5</PRICE><BAR_CODE>99" + tin + "</BAR_CODE></GOODS></GOODS_LIST></WAYBILL>");

            var server = Revenue(false);
            ExchangeFixture.RunOnce(server);
            // On a MySQL database the supplier is found again by its tax number.
            server.StartWorking();
            GlobalData.WHPro.config.DatabaseType = Telbebex.Common.TDBAccessType.MySql;
            try
            {
                ExchangeFixture.PumpUntil(() => !server.Started, 60);
            }
            finally
            {
                GlobalData.WHPro.config.DatabaseType = Telbebex.Common.TDBAccessType.SQL;
                if (server.Started) server.StopWorking();
            }

            var rows = Data.WH.dbApp.ExecuteDataset("SELECT goods.Code, operations.Qtty, operations.PartnerID FROM operations, goods WHERE goods.ID = operations.GoodID AND OperType = 1 AND Note = ? ORDER BY operations.ID", "Document" + number + ";").Tables[0];
            Assert.Equal(new[] { g[0].Code + ":5", newCode + ":7" }, rows.Rows.Cast<System.Data.DataRow>().Select(r => r["Code"] + ":" + Convert.ToDouble(r["Qtty"])));
            Assert.Equal("Supplier " + tin, Data.WH.dbApp.ExecuteScalar("SELECT Company FROM partners WHERE ID = ?", rows.Rows[0]["PartnerID"]));
            Assert.Equal(1, Convert.ToInt32(Data.WH.dbApp.ExecuteScalar("SELECT COUNT(*) FROM goods WHERE Code = ?", newCode)));
            Assert.Equal(1, Convert.ToInt32(Data.WH.dbApp.ExecuteScalar("SELECT COUNT(*) FROM partners WHERE Bulstat = ?", tin)));
            Assert.True(File.ReadAllText(Directory.GetFiles(Path.Combine(fx.Work, "web", "requests"), "*_get_buyer_waybills.xml").Max()).Contains("<create_date_s>2026-12-09"));
        }
    }
}
