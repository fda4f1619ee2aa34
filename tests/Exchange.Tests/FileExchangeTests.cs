using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Exchange.Tests
{
    /// <summary>016 getti Export, 017 EDI ZALVIVIA, 018 EDI Disco.</summary>
    [Collection("Exchange")]
    public class FileExchangeTests
    {
        private readonly ExchangeFixture fx;
        public FileExchangeTests(ExchangeFixture fx) { this.fx = fx; }

        private static string Uniq() { return Guid.NewGuid().ToString("N").Substring(0, 6); }

        [Fact]
        public void Getti_SendsThePurchaseListAndItsControlFileToTheService()
        {
            var g = fx.GettiGoods;
            int port = fx.Web;
            string card = "700665" + DateTime.Now.Ticks.ToString().Substring(8);
            int acct = Data.Sale(Data.Partner("G" + Uniq(), card: card), g, 2, 5.5, 3, 1.8);
            var server = ExchangeFixture.NewServer("getti Export", s =>
            {
                s.Interface = Interfaces.HTTP;
                s.HTTPAddress = "http://127.0.0.1:" + port + "/getti/";
                s.GlobalExchangeFolder = Path.Combine(fx.Work, "getti");
                s.PartnerIDField = PartnerIDFields.CardNumber;
                s.GoodsIDField = GoodIDFields.Code;
                s.StringOption0 = "TECH7";
                s.BoolOption0 = true;
                s.StartTypeSendData = StartTypes.Automatic;
                s.StartTypeGetData = StartTypes.Manual_Only;
            });

            ExchangeFixture.RunOnce(server);

            string kept = Path.Combine(fx.Work, "web", "getti");
            XDocument list = Directory.GetFiles(kept, "sendFile_*.xml").Select(XDocument.Load)
                .Single(d => d.Descendants("GettiId").Any(g => g.Value == card));
            XElement purchase = list.Descendants("GettiId").First(g => g.Value == card).Parent;
            Assert.Equal(acct.ToString(), purchase.Element("ExternalId").Value);
            Assert.Equal(new[] { g[0].Code, g[1].Code }.OrderBy(x => x), purchase.Descendants("Item").Select(i => i.Element("ExternalId").Value).OrderBy(x => x));
            Assert.Equal(new[] { "2", "3" }.OrderBy(x => x), purchase.Descendants("Qty").Select(q => q.Value.TrimEnd('0').TrimEnd('.')).OrderBy(x => x));
            Assert.NotEmpty(Directory.GetFiles(kept, "sendControlFile_*.xml"));
            Assert.StartsWith("ProcessedGetti", Data.Note(acct));
            Assert.StartsWith("OK TECH7", server.ServerMessage);
        }
        [Fact]
        public void Getti_OverSftp_PutsThePurchaseListOnTheServer()
        {
            var g = fx.GettiGoods;
            int port = fx.Sftp;
            string card = "700665" + DateTime.Now.Ticks.ToString().Substring(7);
            int acct = Data.Sale(Data.Partner("S" + Uniq(), card: card), g, 1, 5.5, 4, 1.8);
            var server = ExchangeFixture.NewServer("getti Export", s =>
            {
                s.Interface = Interfaces.FTP;
                s.FTPServerAddress = "127.0.0.1";
                s.FTPServerPort = port.ToString();
                s.UserLogin = "ucsftp";
                s.UserPassword = "ucsecret";
                s.PartnerIDField = PartnerIDFields.CardNumber;
                s.GoodsIDField = GoodIDFields.Code;
                s.StartTypeSendData = StartTypes.Automatic;
                s.StartTypeGetData = StartTypes.Manual_Only;
            });

            ExchangeFixture.RunOnce(server);

            XDocument list = Directory.GetFiles("/home/ucsftp", "PurchaseList_*.xml").Select(XDocument.Load)
                .Single(d => d.Descendants("GettiId").Any(g => g.Value == card));
            XElement purchase = list.Descendants("GettiId").First(g => g.Value == card).Parent;
            Assert.Equal(acct.ToString(), purchase.Element("ExternalId").Value);
            Assert.Equal(new[] { g[0].Code, g[1].Code }.OrderBy(x => x), purchase.Descendants("Item").Select(i => i.Element("ExternalId").Value).OrderBy(x => x));
            Assert.StartsWith("ProcessedGetti", Data.Note(acct));
        }

        [Fact]
        public void EdiZalvivia_MailsTheInvoicesAsItsSemicolonFile()
        {
            var g = Data.Goods();
            int port = fx.Smtp;
            string code = "Z" + Uniq();
            int partner = Data.Partner(code, bulstat: "204" + Uniq());
            int acct1 = Data.Sale(partner, g, 2, 5.5, 3, 1.8), acct2 = Data.Sale(partner, g, 1, 6, 1, 2);
            Data.Invoice(acct1, "91" + acct1);
            Data.Invoice(acct2, "91" + acct2);
            var server = ExchangeFixture.NewServer("Import/Export EDI ZALVIVIA", s =>
            {
                s.Interface = Interfaces.MailExchange;
                s.GlobalExchangeFolder = Path.Combine(fx.Work, "zalvivia");
                s.HTTPAddress = "127.0.0.1";
                s.HTTPPort = port;
                s.MailFrom = "uc@example.com";
                s.MailTo = "edi@example.com";
                s.StartTypeSendData = StartTypes.Now;
                s.StartTypeGetData = StartTypes.NotStart;
            });

            ExchangeFixture.RunOnce(server);

            string id = Path.GetFileNameWithoutExtension(Directory.GetFiles(Path.Combine(fx.Work, "zalvivia", "OUT"), "Invoice*.csv").Single()).Substring(7);
            string mail = Directory.GetFiles(Path.Combine(fx.Work, "mail", "new")).Select(File.ReadAllText).Single(m => m.Contains("TO=ZALVIVIA DSN=INVOIC ID=" + id));
            string[] lines = Mime.Attachment(mail, "Invoice" + id + ".csv").Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries);
            Assert.StartsWith("CONTRL;" + id + ";SF;PL;INVOIC;", lines[0]);
            Assert.StartsWith("TRAILR;" + id + ";", lines.Last());
            int at = Array.FindIndex(lines, l => l.StartsWith("INVOIC;91" + acct1 + ";"));
            Assert.Contains(";" + code + ";Shop " + code + ";", lines[at]);
            Assert.StartsWith("LIN;1;" + g[0].Code + ";" + g[0].Bar + ";" + g[0].Name + ";pcs;2;5.50;", lines[at + 1]);
            Assert.StartsWith("LIN;2;" + g[1].Code + ";" + g[1].Bar + ";" + g[1].Name + ";pcs;3;1.80;", lines[at + 2]);
            Assert.Equal("MOA;2;16.40;", lines[at + 3]);
            Assert.Contains(lines, l => l.StartsWith("INVOIC;91" + acct2 + ";"));
            Assert.StartsWith("INVOICED " + id + ";", Data.Note(acct1));
            Assert.StartsWith("INVOICED " + id + ";", Data.Note(acct2));
            Assert.True(File.Exists(Path.Combine(GlobalData.AppWorkingFolder, "XMLDatabaseZALVIVIA", "INVOICE" + id + ".csv")));
        }

        private DeviceServer Disco(string folder, bool send, bool automatic = false)
        {
            return ExchangeFixture.NewServer("Import/Export EDI Disco", s =>
            {
                s.Interface = Interfaces.Database;
                s.GlobalExchangeFolder = folder;
                s.GoodsIDField = GoodIDFields.Code;
                s.PartnerIDField = PartnerIDFields.Code;
                s.ServerObject = "Main store";
                s.StartDate = DateTime.Today;
                s.EndDate = DateTime.Today;
                s.StartTypeSendData = send ? StartTypes.Immediately : StartTypes.Off;
                s.StartTypeGetData = send ? StartTypes.Off : StartTypes.Immediately;
                s.BoolOption1 = automatic;
            });
        }

        [Fact]
        public void EdiDisco_AutomaticModeSendsASaleBookedAfterARunOnTheSameDay()
        {
            var g = Data.Goods();
            string folder = Path.Combine(fx.Work, "disco" + Uniq());
            int partner = Data.Partner("D" + Uniq());
            Data.Sale(partner, g, 1, 5.5, 1, 1.8);
            ExchangeFixture.RunOnce(Disco(folder, true, true));
            int later = Data.Sale(partner, g, 2, 5.5, 3, 1.8);
            Data.Invoice(later, "78" + later);
            ExchangeFixture.RunOnce(Disco(folder, true, true));
            Assert.Contains(Directory.GetFiles(Path.Combine(folder, "OUT"), "Sales_*.xml").Select(XDocument.Load),
                            d => d.Root.Elements("SalesDocument").Any(e => e.Element("InvoiceNumber").Value == "78" + later));
        }

        [Fact]
        public void EdiDisco_WritesTheSalesAndStockFiles()
        {
            var g = Data.Goods();
            string code = "D" + Uniq(), folder = Path.Combine(fx.Work, "disco" + Uniq());
            int partner = Data.Partner(code), acct = Data.Sale(partner, g, 2, 5.5, 3, 1.8), twice = Data.Sale(partner, new[] { g[0], g[0] }, 2, 5.5, 2, 5.5);
            Data.Invoice(acct, "77" + acct);
            Data.Invoice(twice, "77" + twice);
            double stock = Convert.ToDouble(Data.WH.dbApp.ExecuteScalar("SELECT COALESCE(SUM(Qtty), 0) FROM store WHERE GoodID = ? AND ObjectID = 1", g[0].ID));

            ExchangeFixture.RunOnce(Disco(folder, true));

            XDocument sales = XDocument.Load(Directory.GetFiles(Path.Combine(folder, "OUT"), "Sales_*.xml").Single());
            XElement doc = sales.Root.Elements("SalesDocument").Single(d => d.Element("InvoiceNumber").Value == "77" + acct);
            Assert.Equal(code, doc.Element("CustomerCode").Value);
            var lines = sales.Root.Elements("SalesDocumentLine").Where(l => l.Element("InvoiceNumber").Value == "77" + acct).ToList();
            Assert.Equal(new[] { g[0].Code + ":2", g[1].Code + ":3" }.OrderBy(x => x), lines.Select(l => l.Element("DistributorItemCode").Value + ":" + l.Element("DistributorQuantity").Value).OrderBy(x => x));
            // The same good twice at the same price stays two lines of the invoice.
            Assert.Equal(2, sales.Root.Elements("SalesDocumentLine").Count(l => l.Element("InvoiceNumber").Value == "77" + twice));
            XDocument stockFile = XDocument.Load(Directory.GetFiles(Path.Combine(folder, "OUT"), "Stock_*.xml").Single());
            Assert.Equal(stock.ToString(System.Globalization.CultureInfo.InvariantCulture),
                         stockFile.Root.Elements("StockLine").Single(l => l.Element("ItemCode").Value == g[0].Code).Element("Quantity").Value);
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(folder, "ARCHIVE", "OUT"), "*.zip"));
        }

        [Fact]
        public void EdiDisco_TurnsTheOrdersFileIntoOrders()
        {
            var g = Data.Goods();
            string code = "O" + Uniq(), folder = Path.Combine(fx.Work, "disco" + Uniq()), name = "orders" + Uniq();
            int partner = Data.Partner(code);
            Directory.CreateDirectory(Path.Combine(folder, "IN"));
            File.WriteAllText(Path.Combine(folder, "IN", name + ".xml"),
                "<ReceiveOrders><Order><OrderNumber>PO-1</OrderNumber><CustomerCode>" + code + "</CustomerCode><OrderDate>2026-01-02</OrderDate></Order>" +
                "<OrderLines><OrderNumber>PO-1</OrderNumber><OrderLineNumber>10</OrderLineNumber><SKUCode>" + g[0].Code + "</SKUCode><Quantity>4</Quantity><Promotion>0</Promotion></OrderLines>" +
                "<OrderLines><OrderNumber>PO-1</OrderNumber><OrderLineNumber>20</OrderLineNumber><SKUCode>" + g[1].Code + "</SKUCode><Quantity>6</Quantity><Promotion>1</Promotion></OrderLines>" +
                "</ReceiveOrders>");

            ExchangeFixture.RunOnce(Disco(folder, false));

            var rows = Data.WH.dbApp.ExecuteDataset("SELECT GoodID, Qtty, PartnerID FROM operations WHERE OperType = 19 AND Note = ? ORDER BY GoodID", name + "|PO-1").Tables[0];
            Assert.Equal(2, rows.Rows.Count);
            Assert.Equal(4.0, Convert.ToDouble(rows.Rows[0]["Qtty"]));
            Assert.Equal(6.0, Convert.ToDouble(rows.Rows[1]["Qtty"]));
            Assert.Equal(partner, Convert.ToInt32(rows.Rows[0]["PartnerID"]));
            Assert.Empty(Directory.GetFiles(Path.Combine(folder, "IN")));
            Assert.True(File.Exists(Path.Combine(GlobalData.AppWorkingFolder, "XMLDatabaseDisco", name + ".xml")));
        }
    }
}
