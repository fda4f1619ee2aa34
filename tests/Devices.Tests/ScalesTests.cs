/*
 * Runs the scales server's send schedule against an uploader stub that leaves its work as files in
 * Tool: items.csv, scale-plu.csv for the scale's PLU memory, and uploads.log. Each test clears
 * those files, sets the server to the test group, and starts it. It then pumps the loop until the
 * server stops itself and reads the files. No pty is involved, and a missing file is itself a
 * result, as in the failed-send and empty-group tests.
 */
using System;
using System.IO;
using System.Linq;
using JalreTia;
using Xunit;
using static Devices.Tests.DeviceFixture;

namespace Devices.Tests
{
    /// <summary>
    /// ScalesModule: goods and prices to the scales through the vendor's uploader
    /// (stubs/ScaleUploader, which stubs/install.sh puts where the module looks for it; it keeps the scale's PLU memory).
    /// </summary>
    [Collection("Devices")]
    public class ScalesTests
    {
        private const string Type = "Device Manager Scales";
        private static readonly string Tool = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Telbebex", "Device Test Tool");

        /// <summary>The scale's memory and the uploader's records of earlier tests are cleared.</summary>
        private static void ClearUploader()
        {
            // File.Delete raises no error for a file that is not there, so an already clean folder
            // is fine.
            foreach (string f in new[] { "items.csv", "scale-plu.csv", "uploads.log" })
                File.Delete(Path.Combine(Tool, f));
        }

        private static DeviceServer NewScales(Action<ServerSectionConfig> settings)
        {
            return NewServer(Type, s =>
            {
                // Send at once, get only on select, scale price from PriceOut2; settings runs last
                // so a test can override these.
                s.StartTypeSendData = StartTypes.Now;
                s.StartTypeGetData = StartTypes.Select;
                s.MIPrice = MIPrices.PriceOut2;
                settings(s);
            });
        }

        private static void Run(DeviceServer server)
        {
            // Started behind the licence check, as the module's timers run it.
            server.StartWorking();
            Assert.True(server.Started);
            // Started turning false marks the end of the send schedule; 60 seconds at most.
            Assert.True(PumpUntil(() => !server.Started, 60), "the send schedule did not finish");
        }

        [Fact]
        public void SendSchedule_ProgramsTheScaleWithTheChosenGroupsGoodsAndPrices()
        {
            Assert.True(GlobalData.ServerDictionary.ContainsKey(Type));
            TestGoods g = NewGoods();
            ClearUploader();
            DeviceServer server = NewScales(s => { ChooseGroup(s, g); s.BoolOption0 = true; s.GoodsIDField = GoodIDFields.Description; });

            Run(server);

            string[] plu = File.ReadAllLines(Path.Combine(Tool, "scale-plu.csv"));
            // Each line is code;name;0.000;price;code;description;. The price 12.50 is PriceOut2
            // (PriceOut1 holds 12.00), and Desc1/Desc2 appear because BoolOption0 is set.
            Assert.Equal(new[]
            {
                g.Codes[0] + ";" + g.Names[0] + ";0.000;12.50;" + g.Codes[0] + ";Desc1;",
                g.Codes[1] + ";" + g.Names[1] + ";0.000;3.20;" + g.Codes[1] + ";Desc2;"
            }, plu);
            // One line per good, each with the server name and 1.
            Assert.Equal(new[] { server.ServerName + ";1", server.ServerName + ";1" }, File.ReadAllLines(Path.Combine(Tool, "uploads.log")));
        }

        [Fact]
        public void WithoutBoolOption0_TheDescriptionStaysEmpty()
        {
            TestGoods g = NewGoods();
            ClearUploader();
            Run(NewScales(s => { ChooseGroup(s, g); s.GoodsIDField = GoodIDFields.Description; }));

            // Without BoolOption0 the last field is empty, so each line ends in two semicolons.
            Assert.All(File.ReadAllLines(Path.Combine(Tool, "scale-plu.csv")), l => Assert.EndsWith(";;", l));
        }

        [Fact]
        public void AfterASendThatFailed_TheNextStartSendsAgain()
        {
            TestGoods g = NewGoods();
            ClearUploader();
            DeviceServer server = NewScales(s => ChooseGroup(s, g));
            // A good without a price stops the send with an error.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET PriceOut2 = NULL WHERE ID = ?", g.IDs[0]);
            // With PriceOut2 NULL on the first good, no PLU file is written.
            Run(server);
            Assert.False(File.Exists(Path.Combine(Tool, "scale-plu.csv")));

            // With the price back, the same server object runs again and now writes both goods.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET PriceOut2 = 12.5 WHERE ID = ?", g.IDs[0]);
            Run(server);
            Assert.Equal(2, File.ReadAllLines(Path.Combine(Tool, "scale-plu.csv")).Length);
        }

        [Fact]
        public void AGroupWithNoGoods_RunsNoUpload()
        {
            // A fresh group with no goods inserted; the Guid part keeps its code apart from
            // earlier runs.
            var g = new TestGoods { GroupCode = "EMPTY" + Guid.NewGuid().ToString("N").Substring(0, 8) };
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goodsgroups (Code, Name) VALUES (?, ?)", g.GroupCode, g.GroupCode);
            ClearUploader();
            Run(NewScales(s => ChooseGroup(s, g)));

            // Neither the upload log nor the items file appears, so the uploader was never run.
            Assert.False(File.Exists(Path.Combine(Tool, "uploads.log")));
            Assert.False(File.Exists(Path.Combine(Tool, "items.csv")));
        }
    }
}
