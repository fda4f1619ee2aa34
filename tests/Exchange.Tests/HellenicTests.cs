using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Exchange.Tests
{
    /// <summary>019: BeldaTix (Hellenic FTP) and IxtaRo (Hellenic, folders).</summary>
    [Collection("Exchange")]
    public class HellenicTests
    {
        private readonly ExchangeFixture fx;
        public HellenicTests(ExchangeFixture fx) { this.fx = fx; }

        private static string Uniq() { return Guid.NewGuid().ToString("N").Substring(0, 6); }

        private DeviceServer BeldaTix(bool automatic = false)
        {
            int port = fx.Ftps;
            return ExchangeFixture.NewServer("Import/Export ERP Hellenic FTP", s =>
            {
                s.Interface = Interfaces.FTP;
                s.FTPServerAddress = "127.0.0.1";
                s.FTPServerPort = port.ToString();
                s.UserLogin = "ucftp";
                s.UserPassword = "ucsecret";
                s.StringOption0 = "hellenic";
                s.PartnerIDField = PartnerIDFields.Code;
                s.GoodsIDField = GoodIDFields.Code;
                s.StartDate = DateTime.Today.AddDays(-1);
                s.EndDate = DateTime.Today.AddDays(1);
                s.StartTypeSendData = StartTypes.Operation;
                s.StartTypeGetData = StartTypes.UtilityStart;
                s.BoolOption1 = automatic;
            });
        }

        private XDocument[] Payloads()
        {
            return Directory.GetFiles(Path.Combine(fx.Work, "ftps", "home", "hellenic", "1"), "1_*.xml").Select(XDocument.Load).ToArray();
        }

        [Fact]
        public void BeldaTix_UploadsTheSalesPayloadOverFtps()
        {
            var g = Data.Goods();
            string code = "H" + Uniq();
            int acct = Data.Sale(Data.Partner(code), g, 2, 5.5, 3, 1.8);

            ExchangeFixture.RunOnce(BeldaTix());

            XDocument payload = Payloads()
                .Single(d => d.Descendants("InvoiceNumber").Any(i => i.Value == acct.ToString()));
            XElement sale = payload.Descendants("InvoiceNumber").Single(i => i.Value == acct.ToString()).Parent;
            Assert.Equal(code, sale.Element("OutletNumber").Value);
            Assert.Equal(new[] { g[0].Code + ":2", g[1].Code + ":3" }.OrderBy(x => x), sale.Elements("TransactionDetails").Select(d => d.Element("ProductNumber").Value + ":" + d.Element("Quantity").Value).OrderBy(x => x));
            Assert.Contains(payload.Descendants("OutletEntry"), o => o.Element("DeliverTo").Element("OutletNumber").Value == code);
            Assert.Equal("1", payload.Root.Attribute("WholesalerID").Value);
            Assert.Empty(Directory.GetFiles(Path.Combine(GlobalData.AppWorkingFolder, "Exchange", "OUT"), "*.xml"));
        }

        [Fact]
        public void BeldaTix_AutomaticModeSendsASaleBookedAfterARunOnTheSameDay()
        {
            var g = Data.Goods();
            int partner = Data.Partner("H" + Uniq());
            Data.Sale(partner, g, 1, 5.5, 1, 1.8);
            ExchangeFixture.RunOnce(BeldaTix(true));
            int later = Data.Sale(partner, g, 2, 5.5, 3, 1.8);
            ExchangeFixture.RunOnce(BeldaTix(true));
            Assert.Contains(Payloads(), d => d.Descendants("InvoiceNumber").Any(i => i.Value == later.ToString()));
        }

        private DeviceServer IxtaRo(string folder, bool send, string store = "")
        {
            return ExchangeFixture.NewServer("Import/Export ERP Hellenic", s =>
            {
                s.Interface = Interfaces.loServer;
                s.GlobalExchangeFolder = folder;
                s.PartnerIDField = PartnerIDFields.Code;
                s.GoodsIDField = GoodIDFields.Code;
                s.ServerObject = store;
                s.StartTypeSendData = send ? StartTypes.sdtAppStart : StartTypes.sdtNever;
                s.StartTypeGetData = send ? StartTypes.sdtNever : StartTypes.sdtAppStart;
            });
        }

        [Fact]
        public void IxtaRo_WritesSalesGoodsAndCustomersFiles()
        {
            var g = Data.Goods();
            // A customer code with "&" is written as XML text.
            string code = "X&" + Uniq(), folder = Path.Combine(fx.Work, "ixtaro" + Uniq());
            int store = Data.Object("ST" + Uniq() + "0000", "Store " + code);
            int acct = Data.Sale(Data.Partner(code), g, 2, 5.5, 3, 1.8, store);
            var server = IxtaRo(folder, true);

            ExchangeFixture.RunOnce(server);

            string sales = Directory.GetFiles(Path.Combine(folder, "OUT"), server.ServerName + "_SALES_*.xml").Single();
            var entries = XDocument.Load(sales).Root.Elements("ENTRY").Where(e => e.Element("DOCUMENT_SEQUENCE").Value == acct.ToString()).ToList();
            Assert.Equal(new[] { g[0].Code, g[1].Code }.OrderBy(c => c), entries.Select(e => e.Element("WS_TRA_NUM").Value).OrderBy(c => c));
            Assert.All(entries, e => Assert.Equal(code, e.Element("WS_OUTLET").Value));
            Assert.Contains(code, XDocument.Load(Directory.GetFiles(Path.Combine(folder, "OUT"), server.ServerName + "_CUSTOMERS_*.xml").Single()).Root.Value);
            Assert.Contains(g[0].Name, File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "OUT"), server.ServerName + "_PRODUCTS_*.xml").Single()));
            Assert.StartsWith("ProcessedHellenic", Data.Note(acct));
            Assert.True(File.Exists(Path.Combine(folder, "ARCHIVE", "OUT", Path.GetFileName(sales))));
        }

        [Fact]
        public void IxtaRo_TurnsTheOrderFileIntoAnOrder()
        {
            var g = Data.Goods();
            string code = "Y" + Uniq(), folder = Path.Combine(fx.Work, "ixtaro" + Uniq()), order = "SO" + Uniq();
            int partner = Data.Partner(code);
            Directory.CreateDirectory(Path.Combine(folder, "IN"));
            File.WriteAllText(Path.Combine(folder, "IN", "orders.xml"),
                "<ORDERS><ORDER><TRANUM>" + order + "</TRANUM><DELDAT>2026-12-20</DELDAT><ACTGRINUM>1</ACTGRINUM><WS_OUTLET_NUMBER>" + code + "</WS_OUTLET_NUMBER></ORDER>" +
                "<DETAIL><TRANUM>" + order + "</TRANUM><UNI>4</UNI><SUU>0</SUU><WS_ART_NUM>" + g[0].Code + "</WS_ART_NUM></DETAIL>" +
                "<DETAIL><TRANUM>" + order + "</TRANUM><UNI>6</UNI><SUU>0</SUU><WS_ART_NUM>" + g[1].Code + "</WS_ART_NUM></DETAIL></ORDERS>");

            ExchangeFixture.RunOnce(IxtaRo(folder, false, "Main store"));

            var rows = Data.WH.dbApp.ExecuteDataset("SELECT GoodID, Qtty, PartnerID FROM operations WHERE OperType = 19 AND Note = ? ORDER BY GoodID", "Electronic Order " + order).Tables[0];
            Assert.Equal(new[] { g[0].ID + ":4", g[1].ID + ":6" }, rows.Rows.Cast<System.Data.DataRow>().Select(r => r["GoodID"] + ":" + Convert.ToDouble(r["Qtty"])));
            Assert.Equal(partner, Convert.ToInt32(rows.Rows[0]["PartnerID"]));
            Assert.Empty(Directory.GetFiles(Path.Combine(folder, "IN")));
        }
    }
}
