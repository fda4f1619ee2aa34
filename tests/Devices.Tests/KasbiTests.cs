/*
 * Runs the device server for one register type against a scripted stub register on COM7 and checks
 * both ends: the answers the stub logged, and the receipts and operations the server booked in the
 * database. Each test gives the stub a list of steps to play in order. It then starts the server,
 * pumps the message loop until the log holds one entry per step, and stops the server. Last, it
 * queries by register id "12" and by the test's random receipt numbers. The "Devices" collection
 * keeps these tests from running alongside the other device tests that share the fixture.
 */
using System;
using System.Data;
using System.Linq;
using JalreTia;
using Newtonsoft.Json.Linq;
using Xunit;
using static Devices.Tests.DeviceFixture;

namespace Devices.Tests
{
    /// <summary>Kasbi_02MF_Online: the live link with a Kasbi-02MF register (stubs/ecr/kasbi02mf.py on COM7).</summary>
    [Collection("Devices")]
    public class KasbiTests
    {
        private const string Type = "Касби-02MФ Online";

        private static DeviceServer NewKasbi(int port)
        {
            // Port 7 is the COM7 link PtyDevice makes; two decimal places, code page 1251 and
            // client "12" are the same values Register gives the stub, so both ends agree on
            // number format, text encoding and address.
            return NewServer(Type, s => { s.PortNumber = port; s.RequestInterval = 30; s.DecimalPlaces = 2; s.ServerEncoding = EncodingSetting(1251); }, NewClient("12"));
        }

        private static object Register(params object[] todo)
        {
            return new { addr = "12", decimals = 2, encoding = "cp1251", todo };
        }

        /// <summary>
        /// Waits up to 60 seconds for that many log entries; StopWorking sits in finally so COM7 is
        /// closed even when an assertion fails, and the next test can open it.
        /// </summary>
        private static void Run(DeviceServer server, PtyDevice ecr, int answers)
        {
            server.StartWorking();
            try
            {
                Assert.True(server.Started, "the port did not open");
                Assert.True(PumpUntil(() => ecr.State["log"].Count() >= answers, 60), "the register got too few answers");
            }
            finally
            {
                server.StopWorking();
            }
        }

        [Fact]
        public void Register_GetsItemsByCodeAndBarcode_AndItsReceiptsAreBookedAsSaleAndRefund()
        {
            Assert.True(GlobalData.ServerDictionary.ContainsKey(Type));
            TestGoods g = NewGoods();
            // Next(1000, 30000) gives 1000 to 29999, so refundNo reaches at most 30000, below the
            // 30001 floor the other test uses for its own number.
            int saleNo = new Random().Next(1000, 30000), refundNo = saleNo + 1;
            using (var ecr = new PtyDevice("COM7", "kasbi02mf.py", Register(
                new { @do = "code", code = g.Codes[0], qty = 2 }, new { @do = "sale" },
                new { @do = "barcode", code = g.Codes[1], qty = 1 }, new { @do = "sale" },
                new { @do = "close", number = saleNo },
                new { @do = "code", code = g.Codes[0], qty = 1.5 }, new { @do = "refund" },
                new { @do = "close", number = refundNo })))
            {
                Run(NewKasbi(7), ecr, 8);

                JArray log = (JArray)ecr.State["log"];
                Assert.Equal(g.Names[0], (string)log[0]["item"]["name"]);
                Assert.Equal(g.Names[1], (string)log[2]["item"]["name"]);
                Assert.True(log.All(e => e["error"] == null || (int)e["error"] == 0), log.ToString());

                DataTable receipts = Query("SELECT OperType, Acct, ReceiptType, Total FROM ecrreceipts WHERE ECRID = '12' AND ReceiptID IN (?, ?) ORDER BY ReceiptID", saleNo, refundNo);
                Assert.Equal(2, receipts.Rows.Count);
                Assert.Equal(2, Convert.ToInt32(receipts.Rows[0]["OperType"]));
                Assert.Equal(1, Convert.ToInt32(receipts.Rows[0]["ReceiptType"]));
                Assert.Equal(34, Convert.ToInt32(receipts.Rows[1]["OperType"]));
                Assert.Equal(3, Convert.ToInt32(receipts.Rows[1]["ReceiptType"]));
                // The total is checked against the prices the register was actually sent: with
                // 12.5 and 3.2 in the log it must be 2 × 12.5 + 3.2 = 28.2, to two decimal places.
                double price0 = (double)log[0]["item"]["price"], price1 = (double)log[2]["item"]["price"];
                Assert.Equal(2 * price0 + price1, Convert.ToDouble(receipts.Rows[0]["Total"]), 2);

                DataTable sale = Query("SELECT GoodID, Qtty, PriceOut FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", receipts.Rows[0]["Acct"]);
                Assert.Equal(new[] { g.IDs[0], g.IDs[1] }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
                Assert.Equal(new[] { 2.0, 1.0 }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
                DataTable refund = Query("SELECT GoodID, Qtty FROM operations WHERE OperType = 34 AND Acct = ?", receipts.Rows[1]["Acct"]);
                Assert.Single(refund.Rows);
                Assert.Equal(g.IDs[0], Convert.ToInt32(refund.Rows[0]["GoodID"]));
                // A weighed quantity keeps its fraction.
                Assert.Equal(1.5, Convert.ToDouble(refund.Rows[0]["Qtty"]));
            }
        }

        [Fact]
        public void UnknownCode_IsAnsweredWithItemInfoAbsent_AndACloseWithNoLinesBooksNothing()
        {
            int number = new Random().Next(30001, 60000);
            using (var ecr = new PtyDevice("COM7", "kasbi02mf.py", Register(
                new { @do = "code", code = "9999999999999", qty = 1 },
                new { @do = "close", number })))
            {
                Run(NewKasbi(7), ecr, 2);

                JArray log = (JArray)ecr.State["log"];
                Assert.Equal(2, (int)log[0]["error"]);   // ErrorCodes.ItemInfoAbsent
                Assert.Equal(1, (int)log[1]["error"]);   // a close with no open receipt: SaleRestricted answer
                Assert.Equal(0, Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COUNT(*) FROM ecrreceipts WHERE ECRID = '12' AND ReceiptID = ?", number)));
            }
        }
    }
}
