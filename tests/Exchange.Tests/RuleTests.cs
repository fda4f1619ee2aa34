/*
 * Checks edge cases in several exchange jobs: cards without the Getti prefix, a mail server that
 * refuses connections, matching sales lines to stored order lines, an empty inbound folder, and a
 * failed FTP login. Each test prepares its data with Data, configures a DeviceServer through
 * ExchangeFixture.NewServer and runs it once. It then inspects notes, output folders, operation
 * counts or the server's state.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Exchange.Tests
{
    /// <summary>Rules and error paths the exchange jobs rest on.</summary>
    [Collection("Exchange")]
    public class RuleTests
    {
        private readonly ExchangeFixture fx;
        public RuleTests(ExchangeFixture fx) { this.fx = fx; }

        private static string Uniq() { return Guid.NewGuid().ToString("N").Substring(0, 6); }

        [Fact]
        public void Getti_LeavesCardsWithoutTheGettiPrefixUnsentAndUnmarked()
        {
            var g = fx.GettiGoods;
            int port = fx.Web;
            // This card number lacks the Getti prefix, so the sale must be neither sent nor
            // marked.
            int other = Data.Sale(Data.Partner("N" + Uniq(), card: "123456789012"), g, 1, 5.5, 1, 1.8);
            var server = ExchangeFixture.NewServer("getti Export", s =>
            {
                s.Interface = Interfaces.HTTP;
                s.HTTPAddress = "http://127.0.0.1:" + port + "/getti";
                s.GlobalExchangeFolder = Path.Combine(fx.Work, "getti" + Uniq());
                s.PartnerIDField = PartnerIDFields.CardNumber;
                s.GoodsIDField = GoodIDFields.Code;
                s.StartTypeSendData = StartTypes.Automatic;
                s.StartTypeGetData = StartTypes.Manual_Only;
            });

            ExchangeFixture.RunOnce(server);

            Assert.DoesNotContain("ProcessedGetti", Data.Note(other));
            // No file the portal received may contain that card number.
            Assert.DoesNotContain(Directory.GetFiles(Path.Combine(fx.Work, "web", "getti"), "sendFile_*.xml"), f => File.ReadAllText(f).Contains("123456789012"));
        }

        [Fact]
        public void EdiZalvivia_KeepsTheInvoicesUnmarkedWhenTheMailServerIsDown()
        {
            var g = Data.Goods();
            // Binding port 0 lets the system pick a free port. Stopping the listener right away
            // leaves nothing listening there, so the mail connection is refused.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            int closed = ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            int acct = Data.Sale(Data.Partner("M" + Uniq()), g, 1, 5.5, 2, 1.8);
            Data.Invoice(acct, "88" + acct);
            string folder = Path.Combine(fx.Work, "zalvivia" + Uniq());
            var server = ExchangeFixture.NewServer("Import/Export EDI ZALVIVIA", s =>
            {
                s.Interface = Interfaces.MailExchange;
                s.GlobalExchangeFolder = folder;
                s.HTTPAddress = "127.0.0.1";
                s.HTTPPort = closed;
                s.MailFrom = "uc@example.com";
                s.MailTo = "edi@example.com";
                s.StartTypeSendData = StartTypes.Now;
                s.StartTypeGetData = StartTypes.NotStart;
            });

            ExchangeFixture.RunOnce(server);

            // The failed send leaves the sale's note without INVOICED.
            Assert.DoesNotContain("INVOICED", Data.Note(acct));
            // The CSV is still written to the OUT folder, with one INVOIC line for the invoice
            // number.
            Assert.Contains(File.ReadAllLines(Directory.GetFiles(Path.Combine(folder, "OUT"), "Invoice*.csv").Single()), l => l.StartsWith("INVOIC;88" + acct + ";"));
        }

        [Fact]
        public void EdiDisco_GivesSalesLinesTheLineNumbersOfTheirStoredOrder()
        {
            var g = Data.Goods();
            string code = "L" + Uniq(), folder = Path.Combine(fx.Work, "disco" + Uniq()), name = "orders" + Uniq();
            int acct = Data.Sale(Data.Partner(code), g, 4, 5.5, 6, 1.8);
            Data.Invoice(acct, "44" + acct);
            // Tags the sale lines with the stored order file name and the order number, as
            // "name|PO-9".
            Data.WH.dbApp.ExecuteNonQuery("UPDATE operations SET Note = ? WHERE OperType = 2 AND Acct = ?", name + "|PO-9", acct);
            File.WriteAllText(Path.Combine(GlobalData.AppWorkingFolder, "XMLDatabaseDisco", name + ".xml"),
                "<ReceiveOrders><Order><OrderNumber>PO-9</OrderNumber><CustomerCode>" + code + "</CustomerCode></Order>" +
                "<OrderLines><OrderNumber>PO-9</OrderNumber><OrderLineNumber>10</OrderLineNumber><SKUCode>" + g[0].Code + "</SKUCode><Quantity>4</Quantity><Promotion>1</Promotion></OrderLines>" +
                "<OrderLines><OrderNumber>PO-9</OrderNumber><OrderLineNumber>20</OrderLineNumber><SKUCode>" + g[1].Code + "</SKUCode><Quantity>5</Quantity><Promotion>0</Promotion></OrderLines></ReceiveOrders>");
            var server = ExchangeFixture.NewServer("Import/Export EDI Disco", s =>
            {
                s.Interface = Interfaces.Database;
                s.GlobalExchangeFolder = folder;
                s.GoodsIDField = GoodIDFields.Code;
                s.PartnerIDField = PartnerIDFields.Code;
                s.ServerObject = "Main store";
                s.BoolOption2 = true;
                s.StartDate = DateTime.Today;
                s.EndDate = DateTime.Today;
                s.StartTypeSendData = StartTypes.Immediately;
                s.StartTypeGetData = StartTypes.Off;
            });

            ExchangeFixture.RunOnce(server);

            // Only lines of this test's invoice are kept, since the Sales file covers the whole
            // day.
            var lines = XDocument.Load(Directory.GetFiles(Path.Combine(folder, "OUT"), "Sales_*.xml").Single()).Root.Elements("SalesDocumentLine")
                .Where(l => l.Element("InvoiceNumber").Value == "44" + acct).ToList();
            // 1001 matches order line 10 by item and quantity; 1002 was ordered 5 but sold 6, so it keeps the defaults.
            Assert.Equal(new[] { g[0].Code + ":PO-9:10:1", g[1].Code + ":PO-9::0" }.OrderBy(x => x), lines.Select(l => l.Element("DistributorItemCode").Value + ":" + l.Element("OrderNumber").Value + ":" + l.Element("OrderLineNumber").Value + ":" + l.Element("Promotion").Value).OrderBy(x => x));
        }

        [Fact]
        public void EdiDisco_WithAnEmptyInFolderCreatesNoOrderAndStopsNormally()
        {
            string folder = Path.Combine(fx.Work, "disco" + Uniq());
            // Operations of type 19 are counted first, so the end can check that none were added.
            int before = Convert.ToInt32(Data.WH.dbApp.ExecuteScalar("SELECT COUNT(*) FROM operations WHERE OperType = 19"));
            var server = ExchangeFixture.NewServer("Import/Export EDI Disco", s =>
            {
                s.Interface = Interfaces.Database;
                s.GlobalExchangeFolder = folder;
                s.StartTypeSendData = StartTypes.Off;
                s.StartTypeGetData = StartTypes.Immediately;
            });

            ExchangeFixture.RunOnce(server);

            // With nothing to read, the job stops by itself and reports a count of 0 at the end of
            // its message.
            Assert.False(server.Started);
            Assert.EndsWith("Поръчки 0", server.ServerMessage);
            Assert.Equal(before, Convert.ToInt32(Data.WH.dbApp.ExecuteScalar("SELECT COUNT(*) FROM operations WHERE OperType = 19")));
            // Nothing was moved into the inbound archive.
            Assert.Empty(Directory.GetFiles(Path.Combine(folder, "ARCHIVE", "IN")));
        }

        [Fact]
        public void BeldaTix_KeepsThePayloadWhenTheFtpLoginFails()
        {
            var g = Data.Goods();
            // The fixture's FTPS port, reached with a wrong password so that the login fails.
            int port = fx.Ftps;
            string code = "W" + Uniq();
            Data.Sale(Data.Partner(code), g, 1, 5.5, 1, 1.8);
            // The files already in OUT are recorded, so the new payload can be found by
            // difference.
            string[] before = Directory.GetFiles(Path.Combine(GlobalData.AppWorkingFolder, "Exchange", "OUT"), "*.xml");
            var server = ExchangeFixture.NewServer("Import/Export ERP Hellenic FTP", s =>
            {
                s.Interface = Interfaces.FTP;
                s.FTPServerAddress = "127.0.0.1";
                s.FTPServerPort = port.ToString();
                s.UserLogin = "ucftp";
                s.UserPassword = "wrong";
                s.StringOption0 = "hellenic";
                s.PartnerIDField = PartnerIDFields.Code;
                s.GoodsIDField = GoodIDFields.Code;
                // The date window runs from yesterday to tomorrow, so today's sale falls inside
                // it.
                s.StartDate = DateTime.Today.AddDays(-1);
                s.EndDate = DateTime.Today.AddDays(1);
                s.StartTypeSendData = StartTypes.Operation;
                s.StartTypeGetData = StartTypes.UtilityStart;
            });

            ExchangeFixture.RunOnce(server);

            // The payload that could not be uploaded stays in OUT as a 1_*.xml file. It is deleted
            // after the check so later runs again find exactly one new file.
            string kept = Directory.GetFiles(Path.Combine(GlobalData.AppWorkingFolder, "Exchange", "OUT"), "1_*.xml").Except(before).Single();
            Assert.Contains("<OutletNumber>" + code + "</OutletNumber>", File.ReadAllText(kept));
            File.Delete(kept);
        }
    }
}
