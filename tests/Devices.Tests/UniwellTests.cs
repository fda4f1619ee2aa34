using System;
using System.Data;
using System.IO;
using System.Linq;
using JalreTia;
using Newtonsoft.Json.Linq;
using Xunit;
using static Devices.Tests.DeviceFixture;

namespace Devices.Tests
{
    /// <summary>032_UniwellECR: groups and PLUs to a Uniwell register and its Z reports back (stubs/ecr/uniwell.py on COM9).</summary>
    [Collection("Devices")]
    public class UniwellTests
    {
        private const string Type = "Uniwell ECR";

        private static DeviceServer NewUniwell(TestGoods g, StartTypes send, StartTypes get, int driver)
        {
            return NewServer(Type, s =>
            {
                s.PortNumber = 9; s.StartTypeSendData = send; s.StartTypeGetData = get;
                ChooseGroup(s, g);
            }, NewClient("32", driver));
        }

        private static void Run(DeviceServer server)
        {
            // Started behind the licence check, as the module's timers run it.
            server.StartWorking();
            Assert.True(server.Started);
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
                Assert.EndsWith("N" + g.GroupCode.PadRight(10).Substring(0, 10), (string)st["groups"][0]);
                JObject plu = (JObject)st["plu"];
                Assert.Equal(g.Codes.Select(c => c.PadLeft(14, '0')), plu.Properties().Select(p => p.Name).OrderBy(n => n));
                string first = (string)plu[g.Codes[0].PadLeft(14, '0')];
                Assert.Contains("N" + g.Names[0].PadRight(16), first);
                Assert.EndsWith("P1250/1200", first);
                Assert.Equal(2, st["log"].Count(e => e["end"] != null));   // a session for the groups, one for the PLUs
            }
        }

        [Fact]
        public void GetSchedule_ReadsZ41AndZ02_IntoTheExchangeFiles_AndBooksSaleAndRefundWithPayments()
        {
            TestGoods g = NewGoods();
            int number = new Random().Next(10, 99) * 101;   // "aabb": leaves the frame checksums as they are
            var register = new
            {
                id = "32",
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
                Run(NewUniwell(g, StartTypes.DoNotStart, StartTypes.StartNow, 1));

                string folder = Path.Combine(GlobalData.AppWorkingFolder, "Exchange", "Uniwell");
                string sales = Path.Combine(folder, "0032_" + number.ToString("00000") + "_2026_12_15 09_30.txt");
                Assert.True(File.Exists(sales), sales);
                JArray lines = JArray.Parse(File.ReadAllText(sales));
                Assert.Equal(3, lines.Count);
                Assert.Equal(-1.0, (double)lines[2]["qtty21"]);
                JArray pays = JArray.Parse(File.ReadAllText(sales.Replace(".txt", "_p.txt")));
                Assert.Equal(new[] { 111, 115 }, pays.Select(p => (int)p["paymentType"]).OrderBy(t => t));

                DataTable receipts = Query("SELECT Acct, ReceiptType, Total FROM ecrreceipts WHERE ECRID = '0032' AND ReceiptID = ? ORDER BY ID", number);
                Assert.Equal(2, receipts.Rows.Count);
                Assert.All(receipts.Rows.Cast<DataRow>(), r => Assert.Equal(6, Convert.ToInt32(r["ReceiptType"])));
                DataTable sale = Query("SELECT GoodID, Qtty, PriceOut FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", receipts.Rows[0]["Acct"]);
                Assert.Equal(new[] { g.IDs[0], g.IDs[1] }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
                Assert.Equal(new[] { 2.0, 1.0 }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
                Assert.Equal(12.5, Convert.ToDouble(sale.Rows[0]["PriceOut"]), 2);
                Assert.Equal(new[] { 8.2, 20.0 }, Query("SELECT Qtty FROM payments WHERE OperType = 2 AND Acct = ? ORDER BY Qtty", receipts.Rows[0]["Acct"]).Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
                DataTable refund = Query("SELECT GoodID, Qtty FROM operations WHERE OperType = 34 AND Acct = ?", receipts.Rows[1]["Acct"]);
                Assert.Single(refund.Rows);
                Assert.Equal(1.0, Convert.ToDouble(refund.Rows[0]["Qtty"]));
                Assert.Empty((JArray)ecr.State["sales"]);
            }
        }
    }
}
