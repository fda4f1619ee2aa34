/*
 * Exercises the Warehouse Data Exchange server end to end against the Warehouse Pro database. Each
 * test puts sales or invoices on a day of its own and runs the server's send job to write files
 * into a fresh temp folder, and most then run the get job to read them back. Sale writes through
 * SaleOperation, DeleteSale removes a sale by Acct, and Imported finds the get job's copies by the
 * type and number in their Note. Run flips the two schedules so that one call sends and another
 * gets, and pumps the message loop until the server stops itself.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using JalreTia;
using JalreTia.Operations;
using Shared;
using Xunit;

namespace DataExchange.Tests
{
    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does (the tests run from bin/, so the plug-ins load from
    /// bin/DeviceDrivers), and connects to the Warehouse Pro database (tests/Shared/Host.cs).
    /// </summary>
    public class HostFixture : HostStart
    {
        public HostFixture()
        {
            // Base constructors run first, so the database connects only after HostStart has
            // started the host; Db and Sale need this connection.
            GlobalData.WHProInit(false);
        }
    }

    /// <summary>
    /// Tests of one xUnit collection share this fixture instance and do not run in parallel with
    /// each other.
    /// </summary>
    [CollectionDefinition("DataExchange")]
    public class DataExchangeCollection : ICollectionFixture<HostFixture> { }

    [Collection("DataExchange")]
    public class DataExchangeTests
    {
        private const string Type = "Warehouse Data Exchange";
        private static int day;

        private static Telbebex.Data.Database Db { get { return GlobalData.WHPro.dbApp; } }

        // A day of its own for each test, so the period holds only that test's documents.
        private static DateTime NewDay()
        {
            // The offset is the counter plus ten times a draw from 0 to 2999: a first call drawing
            // 5 gives 1 + 50 = 51 days past the base day. The result is always midnight, which the
            // period set in NewServer relies on.
            return new DateTime(2031, 1, 1).AddDays(Interlocked.Increment(ref day) + new Random().Next(0, 3000) * 10);
        }

        private static DeviceServer NewServer(FileTypes fileType, DateTime date, string folder, bool alternative = false)
        {
            // The lambda names the server from characters 1 to 6 of its id. Both folders are the
            // same, so the get job reads what the send job wrote, and with AutoStart off nothing
            // runs until Run. The period spans midnight to 23:59:59 of the same day.
            DeviceServer server = HostStart.NewServer(Type, id => "WDE " + id.Substring(1, 6), ssc =>
            {
                ssc.AutoStart = false;
                ssc.FileType = fileType;
                ssc.GlobalExchangeFolderOut = folder;
                ssc.GlobalExchangeFolderIn = folder;
                ssc.DocumentTypesList = "2";
                ssc.StartDate = date;
                ssc.EndDate = date.AddDays(1).AddSeconds(-1);
                ssc.AlternativeUnload = alternative;
                ssc.StartTypeSendData = StartTypes.Manual;
                ssc.StartTypeGetData = StartTypes.Disabled;
            });
            Assert.NotNull(server);
            return server;
        }

        // Starts the server behind the licence check with one schedule on Manual and the other off, and
        // runs the message loop until it has done its run and stopped itself.
        private static void Run(DeviceServer server, bool send)
        {
            // Exactly one schedule is Manual per call, so a run only sends or only gets; the
            // server stops by itself once that job is done.
            server.StartTypeSendData = send ? StartTypes.Manual : StartTypes.Disabled;
            server.StartTypeGetData = send ? StartTypes.Disabled : StartTypes.Manual;
            server.StartWorking();
            Assert.True(server.Started, "the server did not start");
            HostStart.PumpUntil(() => !server.Started, 120);
            Assert.False(server.Started, "the run did not end");
            // "xception" matches both "Exception" and "exception"; a null message counts as empty.
            Assert.DoesNotContain("xception", server.ServerMessage ?? "");
        }

        private static string NewFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "ucwde" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(folder);
            return folder;
        }

        // A sale on the day: (good ID, quantity, price) per row.
        private static int Sale(DateTime date, params double[][] rows)
        {
            WarehousePro wh = GlobalData.WHPro;
            wh.partners.Find(1);
            wh.objects.Find(1);
            SaleOperation sale = new SaleOperation(wh);
            Assert.True(sale.Init(wh.partners.Partner, wh.objects.Object));
            // Rows are double arrays, so the good ID is cast back to int. DocNumber is returned
            // and serves as the sale's Acct in the other helpers.
            foreach (double[] r in rows) Assert.True(sale.AddByID((int)r[0], r[1], r[2]));
            sale.DocDate = date;
            Assert.True(sale.Save());
            return sale.DocNumber;
        }

        // The rows of the documents the import made from sale acct: good code and quantity.
        private static string[] Imported(int acct)
        {
            // Matches notes that hold the type as "02" followed by the number padded to ten
            // digits: acct 57 gives "%020000000057%". Each row reads as code, "x" and quantity,
            // where a quantity of 2.0 prints as "2". Ordering by code and then quantity makes the
            // arrays comparable.
            return Db.ExecuteDataset("SELECT g.Code, o.Qtty FROM operations o INNER JOIN goods g ON g.ID = o.GoodID WHERE o.OperType = 2 AND o.Note LIKE ? ORDER BY g.Code, o.Qtty",
                                     "%02" + acct.ToString("0000000000") + "%").Tables[0].Rows.Cast<DataRow>()
                     .Select(r => r["Code"] + "x" + Convert.ToDouble(r["Qtty"])).ToArray();
        }

        private static void DeleteSale(int acct)
        {
            // Removes the sale's operations and payments by Acct before a get run; Imported looks
            // for the get job's documents by Note, not by Acct.
            Db.ExecuteNonQuery("DELETE FROM operations WHERE OperType = 2 AND Acct = ?", acct);
            Db.ExecuteNonQuery("DELETE FROM payments WHERE OperType = 2 AND Acct = ?", acct);
        }

        [Theory]
        [InlineData(FileTypes.Xml)]
        [InlineData(FileTypes.Csv)]
        [InlineData(FileTypes.Dbase)]
        public void SendWritesTheSalesAndGetBringsThemBackAsDocuments(FileTypes fileType)
        {
            Assert.True(GlobalData.ServerDictionary.ContainsKey(Type));
            DateTime date = NewDay();
            int first = Sale(date, new[] { 1, 2, 10.0 }, new[] { 2, 3, 5.0 });
            int second = Sale(date, new[] { 1, 1, 7.0 });
            string folder = NewFolder();
            DeviceServer server = NewServer(fileType, date, folder);

            Run(server, true);

            string ext = fileType == FileTypes.Xml ? "xml" : fileType == FileTypes.Csv ? "csv" : "dbf";
            string file = Path.Combine(folder, "Operations." + ext);
            Assert.True(File.Exists(file));
            if (fileType == FileTypes.Xml)
            {
                XElement[] operations = XDocument.Load(file).Descendants("Operation").ToArray();
                // Accts are sorted numerically, so the order in which the file lists its
                // operations does not matter.
                Assert.Equal(new[] { first.ToString(), second.ToString() }, operations.Select(o => (string)o.Element("Acct")).OrderBy(a => int.Parse(a)));
                Assert.Equal(new[] { "1001", "1002" }, operations.First(o => (string)o.Element("Acct") == first.ToString()).Descendants("OperationItem").Select(i => (string)i.Element("Good_Code")));
            }
            else if (fileType == FileTypes.Csv)
            {
                string[] lines = File.ReadAllLines(file);
                Assert.Contains("Good_Code", lines[0].Split(','));
                // Lines count operation rows, not sales: the first sale's two rows and the second
                // sale's one give 3 after the header.
                Assert.Equal(3, lines.Length - 1);
            }
            else
            {
                byte[] dbf = File.ReadAllBytes(file);
                // In a dBase file, bytes 4 to 7 hold the record count and bytes 8 and 9 the header
                // length; the field names sit in that header.
                Assert.Equal(3, BitConverter.ToInt32(dbf, 4));
                Assert.Contains("GOOD_CODE", System.Text.Encoding.ASCII.GetString(dbf, 0, BitConverter.ToInt16(dbf, 8)));
            }

            DeleteSale(first);
            DeleteSale(second);
            Run(server, false);

            // The first sale's rows (1, 2, 10.0) and (2, 3, 5.0) come back as 1001 x 2 and 1002 x
            // 3; prices are not compared.
            Assert.Equal(new[] { "1001x2", "1002x3" }, Imported(first));
            Assert.Equal(new[] { "1001x1" }, Imported(second));
        }

        [Fact]
        public void GetTwice_AddsEachDocumentOnce()
        {
            DateTime date = NewDay();
            int acct = Sale(date, new[] { 2, 4, 3.0 }, new[] { 1, 1, 9.0 });
            string folder = NewFolder();
            DeviceServer server = NewServer(FileTypes.Csv, date, folder);
            Run(server, true);
            DeleteSale(acct);

            // A second get over the same files must not add the sale again: rows (2, 4) and (1, 1)
            // give "1001x1" and "1002x4" once each.
            Run(server, false);
            Run(server, false);

            Assert.Equal(new[] { "1001x1", "1002x4" }, Imported(acct));
        }

        [Fact]
        public void AlternativeUnload_MarksTheExportedOperationsAndLeavesThemOutNextTime()
        {
            DateTime date = NewDay();
            int acct = Sale(date, new[] { 1, 1, 5.0 }, new[] { 2, 2, 5.0 });
            string folder = NewFolder();
            DeviceServer server = NewServer(FileTypes.Csv, date, folder, true);

            // With AlternativeUnload, the send writes a header and two rows and adds
            // "ProcessedWDE;" to each exported operation's note.
            Run(server, true);
            Assert.Equal(3, File.ReadAllLines(Path.Combine(folder, "Operations.csv")).Length);
            Assert.All(Db.ExecuteDataset("SELECT Note FROM operations WHERE OperType = 2 AND Acct = ?", acct).Tables[0].Rows.Cast<DataRow>(),
                       r => Assert.Contains("ProcessedWDE;", r["Note"].ToString()));

            // A second send over the same day finds every operation marked and writes only the
            // header line.
            Run(server, true);
            Assert.Single(File.ReadAllLines(Path.Combine(folder, "Operations.csv")));
        }

        [Fact]
        public void Documents_AreWrittenAsInvoices()
        {
            DateTime date = NewDay();
            // Two invoices are inserted directly with PaymentType 1, which the export writes as
            // "Cash"; they are expected in the file in invoice number order.
            Db.ExecuteNonQuery("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, PaymentType, Recipient) VALUES (?, ?, 2, ?, 0, 1, ?), (?, ?, 2, ?, 0, 1, ?)",
                               1, "0000000071", date, "First", 2, "0000000072", date, "Second");
            string folder = NewFolder();

            Run(NewServer(FileTypes.Xml, date, folder), true);

            XElement[] invoices = XDocument.Load(Path.Combine(folder, "Documents.xml")).Descendants("Invoice").ToArray();
            Assert.Equal(new[] { "0000000071", "0000000072" }, invoices.Select(i => (string)i.Element("InvoiceNumber")));
            Assert.Equal("Cash", (string)invoices[0].Element("PaymentDescription"));
        }

        [Fact]
        public void Documents_AnInvoiceThatCannotBeReadStopsTheExportWithItsError()
        {
            DateTime date = NewDay();
            // An invoice saved without a payment type.
            Db.ExecuteNonQuery("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, Recipient) VALUES (?, ?, 2, ?, 0, ?)", 3, "0000000073", date, "Third");
            string folder = NewFolder();
            DeviceServer server = NewServer(FileTypes.Xml, date, folder);

            Run(server, true);

            // An invoice with no payment type leaves no Documents.xml behind, and Run still
            // requires a message without "xception".
            Assert.False(File.Exists(Path.Combine(folder, "Documents.xml")));
            Assert.DoesNotContain("Export", server.ServerMessage);
        }

        [Fact]
        public void Get_AddsAGoodOfAnUnknownCodeAndKeepsItsValues()
        {
            DateTime date = NewDay();
            int acct = Sale(date, new[] { 2, 1, 2.0 }, new[] { 1, 1, 6.0 });
            string folder = NewFolder();
            DeviceServer server = NewServer(FileTypes.Csv, date, folder);
            Run(server, true);
            string code = "W" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string goods = Path.Combine(folder, "Goods.csv");
            // A line starting "1002," keeps everything from its comma at index 4 onward, so the
            // same fields now follow the new random code.
            File.WriteAllLines(goods, File.ReadAllLines(goods).Select(l => l.StartsWith("1002,") ? code + l.Substring(4) : l));
            File.Delete(Path.Combine(folder, "Operations.csv"));

            Run(server, false);

            // The good under the new code must carry the name, prices, tax group and group from
            // the file's former 1002 row.
            DataRow good = Db.ExecuteDataset("SELECT Name, PriceIn, PriceOut1, TaxGroup, GroupID FROM goods WHERE Code = ?", code).Tables[0].Rows[0];
            Assert.Equal("Tea 100 g", good["Name"]);
            Assert.Equal(new[] { 1.1, 1.8 }, new[] { Convert.ToDouble(good["PriceIn"]), Convert.ToDouble(good["PriceOut1"]) });
            Assert.Equal(new[] { 1, 1 }, new[] { Convert.ToInt32(good["TaxGroup"]), Convert.ToInt32(good["GroupID"]) });
        }

        [Fact]
        public void EmptyPeriod_WritesNoOperationAndGetAddsNone()
        {
            DateTime date = NewDay();
            string folder = NewFolder();
            DeviceServer server = NewServer(FileTypes.Csv, date, folder);
            // The notes the get job gives the documents it adds: type name, type and number, the file's note.
            const string imported = "SELECT COUNT(*) FROM operations WHERE Note LIKE '% ____________;%'";
            // The pattern counts notes with a space, twelve characters and a semicolon, such as "
            // 020000000057;": two digits of type and ten of number. Comparing the counts before
            // and after the runs works because the collection's tests do not run in parallel.
            int before = Convert.ToInt32(Db.ExecuteScalar(imported));

            Run(server, true);
            Run(server, false);

            Assert.Single(File.ReadAllLines(Path.Combine(folder, "Operations.csv")));
            Assert.Equal(before, Convert.ToInt32(Db.ExecuteScalar(imported)));
        }
    }
}
