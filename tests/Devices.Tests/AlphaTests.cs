/*
 * Drives the Multisoft Alpha ECR Offline plug-in against a register kept as JSON in a temp state
 * file that ALPHA400_STATE names: NewRegister gives a register one sale and one refund of fresh
 * test goods, and Run writes it out, runs the server's send and get schedules until the server
 * stops, and reads the register back. The tests check the PLU table written to the register, the
 * receipts booked into ecrreceipts and operations, that a journal read twice is booked once, and
 * that a receipt of another type is not booked.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using JalreTia;
using Multisoft.alpha400Net;
using Multisoft.alpha400Net.Journal;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using Xunit;
using static Devices.Tests.DeviceFixture;

namespace Devices.Tests
{
    /// <summary>
    /// MultisoftAlphaECROffline: PLUs to an alpha-400 register and its journal into Warehouse Pro,
    /// through the alpha-400 library stand-in (stubs/Alpha400) and a register in its state file.
    /// </summary>
    [Collection("Devices")]
    public class AlphaTests
    {
        private const string Type = "Multisoft Alpha ECR Offline";

        private static ReceiptItemSellPluCount Line(TestGoods g, int i, decimal count, int sign)
        {
            var plu = new PluRecord { BarCode = g.Codes[i], Name = g.Names[i], Price = (decimal)g.Prices[i] };
            return new ReceiptItemSellPluCount { Type = { Type = ItemTypeEnum.ITEM_1 }, PluRec = plu, Count = count, Cost = sign * count * plu.Price };
        }

        private static EcrMemory NewRegister(TestGoods g, int number)
        {
            // The serial number is A4 and the goods' Stem; the client and the ecrreceipts queries
            // find the register by it as ECRID.
            var ecr = new EcrMemory("A4" + g.Stem);
            DateTime when = DateTime.Today.AddHours(9);
            var sale = new Receipt { Number = number, Date = when, Type = { Type = ReceiptTypeEnum.RECEIPT_14, Flags = ReceiptFlagsEnum.FL_NONE } };
            // The sale sells 2 of the first good and 1 of the second; the refund, numbered one
            // higher and flagged FL_REFUND, takes back 1 of the first.
            sale.Items.Add(Line(g, 0, 2, 1));
            sale.Items.Add(Line(g, 1, 1, 1));
            var refund = new Receipt { Number = number + 1, Date = when.AddMinutes(5), Type = { Type = ReceiptTypeEnum.RECEIPT_14, Flags = ReceiptFlagsEnum.FL_REFUND } };
            refund.Items.Add(Line(g, 0, 1, -1));
            ecr.Receipts.Add(sale);
            ecr.Receipts.Add(refund);
            return ecr;
        }

        /// <summary>
        /// The register plugged in as a user plugs one in: written to a state file that ALPHA400_STATE
        /// names. After the run, the register as the file then holds it.
        /// </summary>
        private static JObject Run(EcrMemory ecr, TestGoods g, StartTypes send, StartTypes get)
        {
            DeviceServer server = NewServer(Type, s => { s.StartTypeSendData = send; s.StartTypeGetData = get; ChooseGroup(s, g); }, NewClient(ecr.SerialNum));
            string state = Path.Combine(Path.GetTempPath(), "uc-alpha400-" + Guid.NewGuid().ToString("N") + ".json");
            // StringEnumConverter writes the enums by name, not as numbers.
            File.WriteAllText(state, JsonConvert.SerializeObject(new[] { ecr }, new StringEnumConverter()));
            Environment.SetEnvironmentVariable("ALPHA400_STATE", state);
            try
            {
                server.StartWorking();
                Assert.True(PumpUntil(() => !server.Started, 60), "the schedules did not finish");
                // Only the first register of the file is read back.
                return (JObject)JArray.Parse(File.ReadAllText(state))[0];
            }
            finally
            {
                // Runs even when an assert fails, so no later test finds this variable or this
                // file.
                Environment.SetEnvironmentVariable("ALPHA400_STATE", null);
                File.Delete(state);
            }
        }

        [Fact]
        public void Schedules_SendThePluListAndBookTheJournalsReceiptsAsSaleAndRefund()
        {
            Assert.True(GlobalData.ServerDictionary.ContainsKey(Type));
            TestGoods g = NewGoods();
            EcrMemory ecr = NewRegister(g, 11);

            JObject register = Run(ecr, g, StartTypes.OneTime, StartTypes.OneTime);

            // Sorted by BarCode before comparing with g.Codes, so the order the plug-in wrote them
            // in doesn't matter.
            JToken[] plu = register["Plu"].OrderBy(p => (string)p["BarCode"]).ToArray();
            Assert.Equal(g.Codes, plu.Select(p => (string)p["BarCode"]));
            Assert.Equal(g.Names, plu.Select(p => (string)p["Name"]));
            // Each PLU's Dept is the group ChooseGroup set for the server.
            Assert.Equal(new[] { g.GroupID, g.GroupID }, plu.Select(p => (int)p["Dept"]));
            Assert.Contains(register["Log"], l => ((string)l).EndsWith("PLU table written: 2 records"));

            DataTable receipts = Query("SELECT OperType, Acct, ReceiptID, ReceiptType, Total FROM ecrreceipts WHERE ECRID = ? ORDER BY ReceiptID", ecr.SerialNum);
            Assert.Equal(new[] { 11, 12 }, receipts.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["ReceiptID"])));
            // The sale is booked with OperType 2 and ReceiptType 1, the refund with 34 and 3; the
            // sale's Total is twice the first price plus the second, compared to 2 decimals.
            Assert.Equal(new[] { 2, 34 }, receipts.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["OperType"])));
            Assert.Equal(new[] { 1, 3 }, receipts.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["ReceiptType"])));
            Assert.Equal(2 * g.Prices[0] + g.Prices[1], Convert.ToDouble(receipts.Rows[0]["Total"]), 2);

            DataTable sale = Query("SELECT GoodID, Qtty, PriceOut FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", receipts.Rows[0]["Acct"]);
            Assert.Equal(new[] { g.IDs[0], g.IDs[1] }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["GoodID"])));
            Assert.Equal(new[] { 2.0, 1.0 }, sale.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Qtty"])));
            // The refund books a single row, for the first good only.
            DataTable refund = Query("SELECT GoodID, Qtty FROM operations WHERE OperType = 34 AND Acct = ?", receipts.Rows[1]["Acct"]);
            Assert.Single(refund.Rows);
            Assert.Equal(g.IDs[0], Convert.ToInt32(refund.Rows[0]["GoodID"]));
        }

        [Fact]
        public void AJournalReadTwice_BooksEachReceiptOnce()
        {
            TestGoods g = NewGoods();
            EcrMemory ecr = NewRegister(g, 21);

            // Send is Disabled in both runs, so the register's Plu stays empty, and the second
            // read of the same journal must add nothing to the two ecrreceipts rows.
            Run(ecr, g, StartTypes.Disabled, StartTypes.OneTime);
            JObject register = Run(ecr, g, StartTypes.Disabled, StartTypes.OneTime);

            Assert.Equal(2, Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COUNT(*) FROM ecrreceipts WHERE ECRID = ?", ecr.SerialNum)));
            Assert.Empty(register["Plu"]);
        }

        [Fact]
        public void AReceiptOfAnotherKind_IsNotBooked()
        {
            TestGoods g = NewGoods();
            EcrMemory ecr = NewRegister(g, 31);
            // The refund becomes RECEIPT_1, so only the sale, receipt 31, may be booked.
            ecr.Receipts[1].Type.Type = ReceiptTypeEnum.RECEIPT_1;

            Run(ecr, g, StartTypes.Disabled, StartTypes.OneTime);

            Assert.Equal(new[] { 31 }, Query("SELECT ReceiptID FROM ecrreceipts WHERE ECRID = ?", ecr.SerialNum).Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r[0])));
        }
    }
}
