/*
 * Tests the server for one register family. Its send schedule programs the goods group and PLUs
 * into a stub register on COM9. Its get schedule reads sales and payment reports, writes them as
 * JSON files under AppWorkingFolder's Exchange folder, and books receipts, operations and
 * payments. The client's driver number picks the protocol: 1 and 2 the serial RS and NA framings,
 * 9 the DX framing over serial, 10 a DX terminal reached by FTP. Each test starts the server with
 * the schedules it needs, pumps the loop until the server stops itself, and then checks the stub's
 * state and the database.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Net.Sockets;
using System.Threading;
using System.IO;
using System.Linq;
using JalreTia;
using Newtonsoft.Json.Linq;
using Xunit;
using static Devices.Tests.DeviceFixture;

namespace Devices.Tests
{
    /// <summary>UniwellECR: groups and PLUs to a Uniwell register and its Z reports back (stubs/ecr/uniwell.py on COM9).</summary>
    [Collection("Devices")]
    public class UniwellTests
    {
        private const string Type = "Uniwell ECR";

        /// <summary>
        /// send and get pick which schedules run; ecr becomes the client's ECRSerialNumber, matched
        /// against the stub's id, or for driver 10 the terminal's IP address.
        /// </summary>
        private static DeviceServer NewUniwell(TestGoods g, StartTypes send, StartTypes get, int driver, string ecr = "32")
        {
            return NewServer(Type, s =>
            {
                s.PortNumber = 9; s.StartTypeSendData = send; s.StartTypeGetData = get;
                ChooseGroup(s, g);
            }, NewClient(ecr, driver));
        }

        private static void Run(DeviceServer server)
        {
            // Started behind the licence check, as the module's timers run it.
            server.StartWorking();
            Assert.True(server.Started);
            // Up to 90 seconds for the schedules to finish and stop the server.
            Assert.True(PumpUntil(() => !server.Started, 90), "the schedules did not finish");
        }

        [Fact]
        public void SendSchedule_ProgramsTheRegistersGroupAndPlus_InTheRSFraming()
        {
            Assert.True(GlobalData.ServerDictionary.ContainsKey(Type));
            TestGoods g = NewGoods();
            using (var ecr = new PtyDevice("COM9", "uniwell.py", new { id = "32" }))
            {
                Run(NewUniwell(g, StartTypes.StartNow, StartTypes.DoNotStart, 1));

                JObject st = ecr.State;
                Assert.Single(st["groups"]);
                // GroupCode is "DEV" plus an 8-character stem, 11 characters, so the register
                // keeps only the first 10 and the last stem digit is cut off.
                Assert.EndsWith("N" + g.GroupCode.PadRight(10).Substring(0, 10), (string)st["groups"][0]);
                JObject plu = (JObject)st["plu"];
                // Codes are 13 digits ("46", the 8-digit stem, "00", then 1 or 2), so each PLU key
                // gets one leading zero to make 14.
                Assert.Equal(g.Codes.Select(c => c.PadLeft(14, '0')), plu.Properties().Select(p => p.Name).OrderBy(n => n));
                string first = (string)plu[g.Codes[0].PadLeft(14, '0')];
                Assert.Contains("N" + g.Names[0].PadRight(16), first);
                // Prices go in hundredths: 1250 is PriceOut2's 12.50 and 1200 is PriceOut1's
                // 12.00.
                Assert.EndsWith("P1250/1200", first);
                Assert.Equal(2, st["log"].Count(e => e["end"] != null));   // a session for the groups, one for the PLUs
            }
        }

        [Theory]
        [InlineData(1, false)]   // NX-5400-01: RS framing
        [InlineData(2, true)]    // NX-5400-01 & NA-720: NA framing, quantities in thousandths
        public void GetSchedule_ReadsZ41AndZ02_IntoTheExchangeFiles_AndBooksSaleAndRefundWithPayments(int driver, bool na)
        {
            TestGoods g = NewGoods();
            // "aabb": leaves the frame checksums as they are; each framing has its own range, so the two runs' receipts differ.
            int number = new Random().Next(na ? 55 : 10, na ? 99 : 55) * 101;
            // One report with two sales and a return of one unit of the first good (negative qty
            // and amount), paid by types 115 and 111 for 20.0 + 8.2 = 28.2, the sum of the two
            // sales.
            var register = new
            {
                id = "32",
                na,
                number,
                date = "2026/12/15 09:30",
                sales = new object[]
                {
                    new { plu = g.Codes[0], qty = 2, amount = 25.0 },
                    new { plu = g.Codes[1], qty = 1, amount = 3.2 },
                    new { plu = g.Codes[0], qty = -1, amount = -12.5 }
                },
                payments = new JObject { ["115"] = 20.0, ["111"] = 8.2 }
            };
            using (var ecr = new PtyDevice("COM9", "uniwell.py", register))
            {
                Run(NewUniwell(g, StartTypes.DoNotStart, StartTypes.StartNow, driver));

                string folder = Path.Combine(GlobalData.AppWorkingFolder, "Exchange", "Uniwell");
                // The file name joins the register id padded to four digits, the receipt number
                // padded to five, and the report's date and time with underscores as separators.
                string sales = Path.Combine(folder, "0032_" + number.ToString("00000") + "_2026_12_15 09_30.txt");
                Assert.True(File.Exists(sales), sales);
                JArray lines = JArray.Parse(File.ReadAllText(sales));
                Assert.Equal(3, lines.Count);
                // The returned line's quantity is -1 in RS framing and -1000 in NA, where
                // quantities come in thousandths.
                Assert.Equal(na ? -1000.0 : -1.0, (double)lines[2]["qtty21"]);
                JArray pays = JArray.Parse(File.ReadAllText(sales.Replace(".txt", "_p.txt")));
                Assert.Equal(new[] { 111, 115 }, pays.Select(p => (int)p["paymentType"]).OrderBy(t => t));

                // The register is booked as "0032"; one report yields two receipts under the same
                // number, sale first and refund second by ID.
                DataTable receipts = Query("SELECT Acct, ReceiptType, Total FROM ecrreceipts WHERE ECRID = '0032' AND ReceiptID = ? ORDER BY ID", number);
                Assert.Equal(2, receipts.Rows.Count);
                Assert.All(receipts.Rows.Cast<DataRow>(), r => Assert.Equal(6, Convert.ToInt32(r["ReceiptType"])));
                DataTable sale = Query("SELECT GoodID, Qtty, PriceOut FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", receipts.Rows[0]["Acct"]);
                Assert.Equal(new[] { g.IDs[0], g.IDs[1] }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
                Assert.Equal(new[] { 2.0, 1.0 }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
                Assert.Equal(12.5, Convert.ToDouble(sale.Rows[0]["PriceOut"]), 2);
                // Both payment types are booked on the sale, ordered by amount: 8.2 then 20.0.
                Assert.Equal(new[] { 8.2, 20.0 }, Query("SELECT Qtty FROM payments WHERE OperType = 2 AND Acct = ? AND Mode = 1 ORDER BY Qtty", receipts.Rows[0]["Acct"]).Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
                DataTable refund = Query("SELECT GoodID, Qtty FROM operations WHERE OperType = 34 AND Acct = ?", receipts.Rows[1]["Acct"]);
                Assert.Single(refund.Rows);
                Assert.Equal(1.0, Convert.ToDouble(refund.Rows[0]["Qtty"]));
                // The stub no longer holds any sales once the get schedule has read them.
                Assert.Empty((JArray)ecr.State["sales"]);
            }
        }

        /// <summary>
        /// Driver 10: the DX terminal is an FTP server at the client's address, port 21 (Debian's
        /// pyftpdlib on 127.0.0.32, so as not to meet other tests' servers), holding its Z42 sales and
        /// Z02 payments files.
        /// </summary>
        [Fact]
        public void GetSchedule_ByFtp_DownloadsTheDxFiles_AndBooksTheSale()
        {
            TestGoods g = NewGoods();
            string home = Path.Combine(Path.GetTempPath(), "uc-dx-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(home);
            File.WriteAllText(Path.Combine(home, "Z42_0001.TXT"),
                "\u0002E1,0001\r01," + g.Codes[0] + ",2,25.00\r01," + g.Codes[1] + ",1,3.20\r\u0003");
            File.WriteAllText(Path.Combine(home, "Z02_0001.TXT"), "\u00024B,8,1,28.20\r\u0003");
            // Only receipts with an ID above this come from this run, since this test has no
            // random receipt number to search by.
            int lastID = Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COALESCE(MAX(ID), 0) FROM ecrreceipts"));
            Process ftp = Process.Start(new ProcessStartInfo("/usr/bin/python3",
                "-m pyftpdlib -i 127.0.0.32 -p 21 -w -u A0001001 -P \" \" -d " + home) { UseShellExecute = false, RedirectStandardError = true });
            try
            {
                ftp.BeginErrorReadLine();
                // Waits up to 10 seconds until a TCP connection to port 21 succeeds, so the server
                // is listening before the get schedule starts.
                Assert.True(PumpUntil(() => { try { using (new TcpClient("127.0.0.32", 21)) return true; } catch (SocketException) { return false; } }, 10));
                Run(NewUniwell(g, StartTypes.DoNotStart, StartTypes.StartNow, 10, "127.0.0.32"));
            }
            finally
            {
                ftp.Kill();
                ftp.WaitForExit(3000);
                // The bare names resolve in the current directory, not in home, so these deletes
                // clear any files of those names in the working folder.
                foreach (string f in new[] { "Z42_0001.TXT", "Z02_0001.TXT" }) File.Delete(f);
            }

            // Driver 10's bookings carry register id "32##"; the ID filter keeps earlier runs out.
            DataTable receipts = Query("SELECT Acct, ReceiptType, Total FROM ecrreceipts WHERE ECRID = '32##' AND ID > ? ORDER BY ID", lastID);
            Assert.Equal(1, receipts.Rows.Count);   // the sale; the refund with no lines is not saved
            // 25.00 + 3.20 = 28.2.
            Assert.Equal(28.2, Convert.ToDouble(receipts.Rows[0]["Total"]), 2);
            DataTable sale = Query("SELECT GoodID, Qtty, PriceOut FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", receipts.Rows[0]["Acct"]);
            Assert.Equal(new[] { g.IDs[0], g.IDs[1] }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
            Assert.Equal(new[] { 2.0, 1.0 }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
            Assert.Equal(new[] { 28.2 }, Query("SELECT Qtty FROM payments WHERE OperType = 2 AND Acct = ? AND Mode = 1", receipts.Rows[0]["Acct"]).Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
        }

        [Fact]
        public void AClientWithoutARegisterId_IsSkipped()
        {
            // An ECRSerialNumber shorter than 2 characters counts as not set up: the register on
            // COM9 is never called, and the schedules finish.
            TestGoods g = NewGoods();
            // The stub answers to id "3" too, so only the server's own check keeps COM9 silent.
            using (var ecr = new PtyDevice("COM9", "uniwell.py", new { id = "3" }))
            {
                Run(NewUniwell(g, StartTypes.StartNow, StartTypes.StartNow, 1, "3"));
                Assert.Empty(ecr.State["log"]);
                Assert.Empty(ecr.State["plu"]);
            }
        }

        [Fact]
        public void DxTerminal_OverSerial_GetsItsPlus_AndItsZ41IsBooked()
        {
            // Driver 9: the DX framing (ENQ id EOT hello, "P-L" and "L-R" packets).
            TestGoods g = NewGoods();
            // 10 to 98 times 101, e.g. 47 × 101 = 4747, the same doubled-pair pattern as the other
            // serial test.
            int number = new Random().Next(10, 99) * 101;
            var register = new
            {
                id = "32",
                dx = true,
                number,
                // in this order the frames' checksum bytes are no control characters
                sales = new object[] { new { plu = g.Codes[1], qty = 1, amount = 3.2 }, new { plu = g.Codes[0], qty = 2, amount = 25.0 } },
                payments = new JObject { ["8"] = 28.2 }
            };
            using (var ecr = new PtyDevice("COM9", "uniwell.py", register))
            {
                Run(NewUniwell(g, StartTypes.StartNow, StartTypes.StartNow, 9));

                JObject plu = (JObject)ecr.State["plu"];
                // DX keys are padded to 16: three leading zeros before a 13-digit code.
                Assert.Equal(g.Codes.Select(c => c.PadLeft(16, '0')), plu.Properties().Select(p => p.Name).OrderBy(n => n));
                // 12.50 appears as seven digits in hundredths.
                Assert.Contains(",0001250,", (string)plu[g.Codes[0].PadLeft(16, '0')]);

                // Driver 9 books under "32##" like driver 10.
                DataTable receipts = Query("SELECT Acct FROM ecrreceipts WHERE ECRID = '32##' AND ReceiptID = ? ORDER BY ID", number);
                Assert.NotEmpty(receipts.Rows);
                DataTable sale = Query("SELECT GoodID, Qtty FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", receipts.Rows[0]["Acct"]);
                Assert.Equal(new[] { g.IDs[0], g.IDs[1] }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
                Assert.Equal(new[] { 2.0, 1.0 }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
                Assert.Equal(new[] { 28.2 }, Query("SELECT Qtty FROM payments WHERE OperType = 2 AND Acct = ? AND Mode = 1", receipts.Rows[0]["Acct"]).Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
            }
        }
    }
}
