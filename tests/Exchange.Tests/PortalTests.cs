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

        private DeviceServer ValroRex(bool send)
        {
            int port = fx.Web;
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
            string code = "V" + Uniq();
            int acct = Data.Sale(Data.Partner(code, bulstat: "1" + DateTime.Now.Ticks % 100000000), 2, 5.5, 3, 1.8);
            Data.Invoice(acct, "55" + acct);

            ExchangeFixture.RunOnce(ValroRex(true));

            XElement invoice = Directory.GetFiles(Path.Combine(fx.Work, "web", "valrorex"), "*.xml").Select(f => XDocument.Load(f))
                .SelectMany(d => d.Descendants("invoice")).Single(i => i.Element("head").Element("name_c").Value == "Shop " + code);
            Assert.Equal(new[] { "1001:2.000", "1002:3.000" }, invoice.Element("body").Elements("row").Select(r => r.Element("codeprod").Value + ":" + r.Element("quantity").Value));
            Assert.Equal("16.40", invoice.Element("footer").Element("totalinvoice").Value);
            Assert.StartsWith("ProcessedIR", Data.Note(acct));
        }
        [Fact]
        public void ValroRex_DownloadsTheSuppliersInvoicesAsDeliveries()
        {
            string number = "INV" + Uniq(), supplier = "7" + DateTime.Now.Ticks % 10000000;
            string kept = Path.Combine(fx.Work, "web", "valrorex");
            int port = fx.Web;
            foreach (string f in Directory.GetFiles(kept)) File.Delete(f);
            File.WriteAllText(Path.Combine(kept, "0000.xml"),
                "<invoices><invocelist><invoice><head><id>" + number + "</id><date>2026-12-14</date><releasedate>2026-12-14</releasedate>" +
                "<fiscalcode_f>" + supplier + "</fiscalcode_f><VATcode_f>BG" + supplier + "</VATcode_f><name_f>Supplier " + supplier + "</name_f>" +
                "<address_f>3 Depot St,Varna</address_f><fiscalcode_c>123456789</fiscalcode_c><name_c>Demo Company Ltd</name_c></head><body>" +
                "<row><rownumber>1</rownumber><barcodeprod>3800000000011</barcodeprod><codeprod>1001</codeprod><nameprod>Coffee 250 g</nameprod><quantity>5</quantity><um>PCE</um><priceperunit>3.50</priceperunit><VATrate>20</VATrate><amountVAT>3.50</amountVAT><amount>17.50</amount><totalamount>21.00</totalamount></row>" +
                "<row><rownumber>2</rownumber><barcodeprod>3800000000028</barcodeprod><codeprod>1002</codeprod><nameprod>Tea 100 g</nameprod><quantity>10</quantity><um>PCE</um><priceperunit>1.00</priceperunit><VATrate>20</VATrate><amountVAT>2.00</amountVAT><amount>10.00</amount><totalamount>12.00</totalamount></row>" +
                "</body><footer><totalamount>27.50</totalamount><totalamountVAT>5.50</totalamountVAT><totalinvoice>33.00</totalinvoice></footer></invoice></invocelist></invoices>");

            ExchangeFixture.RunOnce(ValroRex(false));

            var rows = Data.WH.dbApp.ExecuteDataset("SELECT GoodID, Qtty, PriceIn, PartnerID FROM operations WHERE OperType = 1 AND Note = ? ORDER BY GoodID", "Purchase " + number).Tables[0];
            Assert.Equal(new[] { "1:5", "2:10" }, rows.Rows.Cast<System.Data.DataRow>().Select(r => r["GoodID"] + ":" + Convert.ToDouble(r["Qtty"])));
            Assert.Equal(4.2, Convert.ToDouble(rows.Rows[0]["PriceIn"]), 3);
            Assert.Equal("Supplier " + supplier, Data.WH.dbApp.ExecuteScalar("SELECT Company FROM partners WHERE ID = ?", rows.Rows[0]["PartnerID"]));
            string request = File.ReadAllText(Directory.GetFiles(Path.Combine(fx.Work, "web", "requests"), "*_XML_downloadinvoices.xml").Max());
            Assert.Contains("%3cusername%3eshop%3c%2fusername%3e", request);
            Assert.Equal(DateTime.Now.ToString("dd-MM-yyyy"), GlobalData.GetApplicationProperty("ValroRexPeriod", ""));
        }
    }
}
