/*
 * Runs the server for another register type against a scripted stub register on COM8 and checks
 * the stub's log and the bookings. The stub plays sale, refund and pay steps, and each pay closes
 * a receipt under the given number. The tests then look that number up in ecrreceipts for register
 * "12", together with the operations under its Acct. Run takes a condition rather than a count,
 * because the idle test waits on the stub's scans counter instead of its log.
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
    /// <summary>OrionECROnline: the live link with an Orion register (stubs/ecr/orion.py on COM8).</summary>
    [Collection("Devices")]
    public class OrionTests
    {
        private const string Type = "Orion ECR Online";

        private static DeviceServer NewOrion(int interval)
        {
            // Port 8 is the COM8 link; client "12" with liter "10" matches serial 12 and liter 10
            // in Register. The interval is 30 for the scripted tests and 400 for the idle one.
            return NewServer(Type, s => { s.PortNumber = 8; s.RequestInterval = interval; s.DecimalPlaces = 2; s.ServerEncoding = EncodingSetting(1251); },
                NewClient("12", liter: "10"));
        }

        private static object Register(params object[] todo)
        {
            return new { liter = 10, serial = 12, decimals = 2, encoding = "cp1251", todo };
        }

        /// <summary>Runs the server the way the program does.</summary>
        private static void Run(DeviceServer server, Func<bool> done)
        {
            // StopWorking in finally closes COM8 even when an assertion fails, so the next test
            // can open it.
            server.StartWorking();
            try
            {
                Assert.True(server.Started, "the port did not open");
                Assert.True(PumpUntil(done, 60), "the register got too few answers");
            }
            finally
            {
                server.StopWorking();
            }
        }

        [Fact]
        public void Register_SellsAndRefundsLiveItems_AndEachPaymentBooksADocumentWithItsReceipt()
        {
            Assert.True(GlobalData.ServerDictionary.ContainsKey(Type));
            TestGoods g = NewGoods();
            // Both numbers stay within 1000 to 30000, apart from the 30001 to 59999 range of the
            // unknown-item test.
            int saleNo = new Random().Next(1000, 30000), refundNo = saleNo + 1;
            using (var ecr = new PtyDevice("COM8", "orion.py", Register(
                new { @do = "sale", code = g.Codes[0], qty = 2, first = true },
                new { @do = "sale", code = g.Codes[1], qty = 1 },
                new { @do = "pay", number = saleNo },
                new { @do = "refund", code = g.Codes[0], qty = 1, first = true },
                new { @do = "pay", number = refundNo })))
            {
                // Five steps, so five log entries.
                Run(NewOrion(30), () => ecr.State["log"].Count() >= 5);

                JArray log = (JArray)ecr.State["log"];
                // Every answer must carry error 0; on failure the whole log is the message.
                Assert.True(log.All(e => (int)e["error"] == 0), log.ToString());
                Assert.Equal(g.Names[0], (string)log[0]["name"]);
                Assert.Equal(g.Names[1], (string)log[1]["name"]);
                // The register must get 12.5: NewGoods stores that in PriceOut2 and 12.0 in
                // PriceOut1, so this tells which price column the server sends.
                Assert.Equal(g.Prices[0], (double)log[0]["price"], 2);

                DataTable receipts = Query("SELECT OperType, Acct, ReceiptType, Total FROM ecrreceipts WHERE ECRID = '12' AND ReceiptID IN (?, ?) ORDER BY ReceiptID", saleNo, refundNo);
                Assert.Equal(2, receipts.Rows.Count);
                Assert.Equal(new[] { 2, 34 }, receipts.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["OperType"])));
                Assert.Equal(new[] { 1, 3 }, receipts.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["ReceiptType"])));
                // 2 × 12.5 + 3.2 = 28.2 for the sale receipt.
                Assert.Equal(2 * g.Prices[0] + g.Prices[1], Convert.ToDouble(receipts.Rows[0]["Total"]), 2);

                DataTable sale = Query("SELECT GoodID, Qtty FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", receipts.Rows[0]["Acct"]);
                Assert.Equal(new[] { g.IDs[0], g.IDs[1] }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
                Assert.Equal(new[] { 2.0, 1.0 }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
                DataTable refund = Query("SELECT GoodID, Qtty FROM operations WHERE OperType = 34 AND Acct = ?", receipts.Rows[1]["Acct"]);
                Assert.Single(refund.Rows);
                Assert.Equal(1.0, Convert.ToDouble(refund.Rows[0]["Qtty"]));
            }
        }

        [Fact]
        public void IdleRegister_ScanRequestIsAnswered()
        {
            // The length table's last row is the scan request (0x53); the lookup loop used to stop
            // one row short, so a scan was never answered.
            using (var ecr = new PtyDevice("COM8", "orion.py", Register()))
            {
                // With no steps and a 400 interval, the only traffic is the stub's scans; the test
                // waits until two have been counted before checking the log.
                Run(NewOrion(400), () => (int)ecr.State["scans"] >= 2);
                Assert.DoesNotContain(ecr.State["log"], e => e["unanswered"] != null);
            }
        }

        [Fact]
        public void UnknownItem_IsRefused_AndAPaymentWithNoReceiptIsAnsweredReceiptInvalid()
        {
            int number = new Random().Next(30001, 60000);
            TestGoods g = NewGoods();
            using (var ecr = new PtyDevice("COM8", "orion.py", Register(
                new { @do = "sale", code = "99999999999999", qty = 1, first = true },
                new { @do = "pay", number },
                // A code that is not a number, after a good that was found.
                new { @do = "sale", code = g.Codes[0], qty = 1, first = true },
                new { @do = "sale", code = "AB-12", qty = 1 })))
            {
                Run(NewOrion(30), () => ecr.State["log"].Count() >= 4);

                JArray log = (JArray)ecr.State["log"];
                Assert.Equal(1, (int)log[0]["error"]);   // ErrorCodes.ItemInfoAbsent
                Assert.Equal(4, (int)log[1]["error"]);   // ErrorCodes.ReceiptInvalid
                // After a found good opens a receipt, a code that is not a number gets the same
                // error 1 as the unknown code in log[0].
                Assert.Equal(0, (int)log[2]["error"]);
                Assert.Equal(1, (int)log[3]["error"]);
                // The pay with no open receipt booked nothing under its number.
                Assert.Equal(0, Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COUNT(*) FROM ecrreceipts WHERE ECRID = '12' AND ReceiptID = ?", number)));
            }
        }
    }
}
