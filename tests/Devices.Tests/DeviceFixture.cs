using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using JalreTia;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Shared;
using Xunit;

namespace Devices.Tests
{
    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does (the tests run from bin/, so the plug-ins load
    /// from bin/DeviceDrivers), and offers what the device tests share: servers made from .config
    /// sections, test goods in MariaDB, the message loop, and register stand-ins on a pty (the start,
    /// the servers and the loop are in tests/Shared/Host.cs).
    /// </summary>
    public class DeviceFixture : HostStart
    {
        public DeviceFixture()
        {
            GlobalData.WHProInit(false);
        }

        /// <summary>HostStart's, named here for the tests' "using static DeviceFixture".</summary>
        public static new bool PumpUntil(Func<bool> condition, int seconds)
        {
            return HostStart.PumpUntil(condition, seconds);
        }

        /// <summary>A server section as the settings window writes it, and its server as ServerManager builds it.</summary>
        public static DeviceServer NewServer(string type, Action<ServerSectionConfig> settings, params Client[] clients)
        {
            return HostStart.NewServer(type, id => type + " " + id.Substring(1, 6), settings, clients);
        }

        /// <summary>
        /// The ServerEncoding setting for a code page, as the settings list offers it (the keys of
        /// GlobalData.EncodingDictionary; Mono names encodings there otherwise than Windows does).
        /// </summary>
        public static string EncodingSetting(int codePage)
        {
            return GlobalData.EncodingDictionary.First(e => e.Value == codePage).Key;
        }

        public static Client NewClient(string ecr, int driver = 0, string liter = "")
        {
            return new Client { ECRSerialNumber = ecr, Object = "Main store", Partner = "Retail customer", Driver = driver, Liter = liter };
        }

        public static DataTable Query(string sql, params object[] args)
        {
            return GlobalData.WHPro.dbApp.ExecuteDataset(sql, args).Tables[0];
        }

        private static readonly Random random = new Random();

        /// <summary>
        /// A goods group of its own with two goods: numeric codes equal to their 13-digit barcodes
        /// (as a shop that codes goods by barcode has), prices PriceOut1/PriceOut2 and a description.
        /// </summary>
        public static TestGoods NewGoods()
        {
            var g = new TestGoods();
            // Every digit twice: the stem then leaves the XOR checksums of the frames that carry it
            // (032) as they are, so a run never meets a checksum byte that is a control character.
            lock (random) g.Stem = string.Concat(random.Next(1000, 9999).ToString().Select(c => new string(c, 2)));
            g.GroupCode = "DEV" + g.Stem;
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goodsgroups (Code, Name) VALUES (?, ?)", g.GroupCode, g.GroupCode);
            g.GroupID = Convert.ToInt32(Query("SELECT ID FROM goodsgroups WHERE Code = ?", g.GroupCode).Rows[0][0]);
            for (int i = 0; i < 2; i++)
            {
                string code = "46" + g.Stem + "00" + (i + 1);
                double price = i == 0 ? 12.5 : 3.2;
                GlobalData.WHPro.dbApp.ExecuteNonQuery(
                    "INSERT INTO goods (Code, Name, Name2, BarCode1, BarCode2, BarCode3, GroupID, TaxGroup, PriceOut1, PriceOut2, Description, Measure1) VALUES (?,?,?,?,'','',?,1,?,?,?,'pcs')",
                    code, "Item" + (i + 1) + " " + g.Stem, "Item" + (i + 1) + " " + g.Stem, code, g.GroupID, price - 0.5, price, "Desc" + (i + 1));
                g.Codes.Add(code);
                g.Names.Add("Item" + (i + 1) + " " + g.Stem);
                g.Prices.Add(price);
                g.IDs.Add(Convert.ToInt32(Query("SELECT ID FROM goods WHERE Code = ?", code).Rows[0][0]));
            }
            GlobalData.WHPro.LoadGoods();
            return g;
        }

        /// <summary>The settings that choose the test group for a server's goods.</summary>
        public static void ChooseGroup(ServerSectionConfig s, TestGoods g)
        {
            s.GoodsGroupList = g.GroupCode;
            s.GoodsGroupCodes = "'" + g.GroupCode + "',";
        }
    }

    public class TestGoods
    {
        public string Stem, GroupCode;
        public int GroupID;
        public List<string> Codes = new List<string>();
        public List<string> Names = new List<string>();
        public List<double> Prices = new List<double>();
        public List<int> IDs = new List<int>();
    }

    /// <summary>
    /// A register stand-in from stubs/ecr on a pseudo-terminal made by socat, named by a COMn link in
    /// the working folder. A second process holds the pty open so the register stays when the
    /// plug-in closes and reopens its port. The stand-in's state is a JSON file.
    /// </summary>
    public sealed class PtyDevice : IDisposable
    {
        private readonly Process socat, holder;
        private readonly string link;
        private readonly Timer watchdog;
        public readonly string StateFile;

        public PtyDevice(string comName, string script, object state)
        {
            Assert.True((Environment.GetEnvironmentVariable("LD_PRELOAD") ?? "").Contains("ptyshim"),
                "run the tests with LD_PRELOAD=stubs/serial/ptyshim.so (see .ci/run)");
            string root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."));
            StateFile = Path.Combine(Path.GetTempPath(), "uc-" + comName + "-" + Guid.NewGuid().ToString("N") + ".json");
            File.WriteAllText(StateFile, JsonConvert.SerializeObject(state));
            link = Path.Combine(Directory.GetCurrentDirectory(), comName);
            if (File.Exists(link) || Directory.Exists(link)) File.Delete(link);
            socat = Process.Start(new ProcessStartInfo("socat",
                "pty,raw,echo=0,link=" + link + " \"EXEC:/usr/bin/python3 " + Path.Combine(root, "stubs", "ecr", script) + " " + StateFile + "\"")
            { UseShellExecute = false });
            DateTime end = DateTime.Now.AddSeconds(10);
            while (!File.Exists(link) && DateTime.Now < end) Thread.Sleep(50);
            Assert.True(File.Exists(link), "socat made no " + comName);
            holder = Process.Start(new ProcessStartInfo("sh", "-c \"exec sleep 600 < '" + link + "'\"") { UseShellExecute = false });
            Thread.Sleep(300);
            // Some of the plug-ins' port reads have no timeout: a register that falls silent is
            // unplugged after two minutes, so that the read fails instead of hanging the run.
            watchdog = new Timer(_ => Kill(), null, 120000, Timeout.Infinite);
        }

        private void Kill()
        {
            foreach (Process p in new[] { holder, socat })
            {
                try { if (!p.HasExited) p.Kill(); p.WaitForExit(3000); } catch (Exception) { }
            }
        }

        public JObject State
        {
            get
            {
                for (int i = 0; ; i++)
                {
                    try { return JObject.Parse(File.ReadAllText(StateFile)); }
                    catch (Exception) when (i < 20) { Thread.Sleep(50); }
                }
            }
        }

        public void Dispose()
        {
            watchdog.Dispose();
            Kill();
            if (File.Exists(link)) File.Delete(link);
        }
    }

    [CollectionDefinition("Devices")]
    public class DevicesCollection : ICollectionFixture<DeviceFixture>
    {
    }
}
