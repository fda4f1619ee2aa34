/*
 * Drives the store-rebuild plug-in end to end against the live database. Each test adds a fresh
 * object with store rows and operations through GlobalData.WHPro.dbApp, rewrites the plug-in's
 * settings file, creates a server and runs it until it stops itself, then reads the store table
 * back. HostFixture is shared by the whole "RebuildStore" collection, so the host starts once and
 * the shipped settings file is put back only after the last test. Every test therefore calls
 * Configure before its run. Each test works on objects it has just created, so rows left by other
 * tests or earlier runs do not reach its assertions.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using JalreTia;
using Shared;
using Telbebex.Common;
using Xunit;

namespace RebuildStore.Tests
{
    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does (the tests run from bin/, so the plug-ins load from
    /// bin/DeviceDrivers; tests/Shared/Host.cs), and keeps the plug-in's settings file to put it back at the end.
    /// </summary>
    public class HostFixture : HostStart, IDisposable
    {
        /// <summary>
        /// Resolved from the test binaries' folder, so it names the settings file the plug-in in
        /// bin/DeviceDrivers reads; the fixture and Configure both use this one path.
        /// </summary>
        public static readonly string ConfigPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DeviceDrivers", "WarehouseProRebuildStore.config");
        /// <summary>
        /// The file's text as found before any test has written it; Dispose writes it back.
        /// </summary>
        private readonly string shipped;

        public HostFixture()
        {
            Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");
            // Runs after the base HostStart constructor has started the host. It makes
            // GlobalData.WHPro, whose dbApp carries every SQL statement in these tests.
            GlobalData.WHProInit(false);
            // Read once the host is up but before any test can overwrite the file through
            // Configure.
            shipped = File.ReadAllText(ConfigPath);
        }

        public void Dispose()
        {
            // As a collection fixture, this runs once, after every test in the collection has
            // finished, not after each test.
            File.WriteAllText(ConfigPath, shipped);
        }
    }

    /// <summary>
    /// xUnit builds one HostFixture for all classes in this collection and runs their tests one
    /// after another, never in parallel, which the shared settings file needs.
    /// </summary>
    [CollectionDefinition("RebuildStore")]
    public class RebuildStoreCollection : ICollectionFixture<HostFixture> { }

    [Collection("RebuildStore")]
    public class RebuildStoreTests
    {
        /// <summary>
        /// Stored as ServerType on the new section, so it must be the exact type name the plug-in
        /// registers under.
        /// </summary>
        private const string Type = "WarehousePro Rebuild Store";

        /// <summary>
        /// Read on every use rather than kept in a field, since WHPro exists only once the fixture
        /// has called WHProInit.
        /// </summary>
        private static Telbebex.Data.Database Db { get { return GlobalData.WHPro.dbApp; } }

        // The settings file as the settings window saves it: MySQL (2) on the test server, one object.
        private static void Configure(int objectId, string databases, int databaseType = 2)
        {
            // Each call replaces the whole file, so no setting carries over from an earlier test.
            // The password goes in through Crypto.EncryptText. Databases names the database to
            // rebuild: the missing-database test passes one that does not exist, and the SQL
            // Server test passes databaseType 1.
            File.WriteAllText(HostFixture.ConfigPath,
                "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<configuration>\n  <appSettings>\n" +
                "    <add key=\"Configured\" value=\"true\" />\n    <add key=\"ServerAddress\" value=\"127.0.0.1\" />\n" +
                "    <add key=\"ServerUser\" value=\"whpro\" />\n    <add key=\"ServerPassword\" value=\"" + Crypto.EncryptText("whpro") + "\" />\n" +
                "    <add key=\"DatabaseType\" value=\"" + databaseType + "\" />\n    <add key=\"ObjectID\" value=\"" + objectId + "\" />\n" +
                "    <add key=\"Databases\" value=\"" + databases + "\" />\n  </appSettings>\n</configuration>\n");
        }

        // Creates the server from a new section, as ServerManager does, and runs its send schedule (Manual, or
        // ExactDateTime at the time given) behind the licence check until it has stopped itself.
        private static DeviceServer Run(StartTypes send = StartTypes.Manual, DateTime time = default(DateTime))
        {
            // Pins the UI culture on this thread again before each run; the tests compare English
            // ServerMessage texts.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");
            // The id is "S" followed by 32 hex digits, so Substring(1, 6) takes the first six of
            // those digits: an id starting "S3fa9c1" gives the name "Rebuild 3fa9c1".
            DeviceServer server = HostStart.NewServer(Type, id => "Rebuild " + id.Substring(1, 6), ssc =>
            {
                // With AutoStart off, the test starts the server itself with StartWorking below.
                // The get schedule is disabled, so only the send schedule is set to run the
                // rebuild.
                ssc.AutoStart = false;
                ssc.StartTypeSendData = send;
                ssc.TimeToSendData = time;
                ssc.StartTypeGetData = StartTypes.Disabled;
            });
            // A null result means ServerManager built no server for this section, for example when
            // Type matches no loaded plug-in.
            Assert.NotNull(server);

            server.StartWorking();
            Assert.True(server.Started);
            // The plug-in stops the server once its job is done, so Started turning false marks
            // the end of the run. Manual gets 60 seconds. ExactDateTime gets 200, because its time
            // is set two minutes ahead. PumpUntil's return value is ignored here; the next
            // assertion catches a timeout.
            HostStart.PumpUntil(() => !server.Started, send == StartTypes.Manual ? 60 : 200);
            Assert.False(server.Started);
            return server;
        }

        private static int NewObject()
        {
            // Each call uses a new code, "RS" plus eight hex digits. This lets the row's ID be
            // read back by that code, and keeps every test's rows apart from other objects.
            string code = "RS" + Guid.NewGuid().ToString("N").Substring(0, 8);
            Db.ExecuteNonQuery("INSERT INTO objects (Code, Name, Name2, PriceGroup, IsVeryUsed, GroupID, Deleted) VALUES (?, ?, ?, 1, 0, 1, 0)", code, code, code);
            // Convert.ToInt32 takes the ID in whatever boxed numeric type the provider's
            // ExecuteScalar returns.
            return Convert.ToInt32(Db.ExecuteScalar("SELECT ID FROM objects WHERE Code = ?", code));
        }

        /// <summary>
        /// By default the row has the lot " ", which Qtty also uses by default, lot id 1 and price
        /// 4.2. The tests seed 999, a quantity no set of their operations adds up to, so a row the
        /// rebuild left alone is plain to see.
        /// </summary>
        private static void Store(int objectId, int goodId, double qtty, string lot = " ", int lotId = 1, double price = 4.2)
        {
            Db.ExecuteNonQuery("INSERT INTO store (ObjectID, GoodID, Qtty, Price, Lot, LotID, LotOrder) VALUES (?, ?, ?, ?, ?, ?, 1)", objectId, goodId, qtty, price, lot, lotId);
        }

        /// <summary>
        /// OperType is 1 when sign is positive and 2 otherwise, and Sign gives the direction the
        /// rebuild sums by. The rows are dated today and carry the account 900000 and the note
        /// 'RebuildStore test'.
        /// </summary>
        private static void Operation(int objectId, int goodId, double qtty, int sign, string lot = " ", int lotId = 1, double priceIn = 4.2)
        {
            Db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, Date, Lot, LotID, Note, SrcDocID, UserID, UserRealTime) " +
                               "VALUES (?, 900000, ?, 1, ?, 1, ?, ?, ?, 0, 0, 0, 0, 1, 1, ?, ?, ?, 'RebuildStore test', 0, 1, ?)",
                               sign > 0 ? 1 : 2, goodId, objectId, qtty, sign, priceIn, DateTime.Today, lot, lotId, DateTime.Now);
        }

        /// <summary>
        /// Returns null when the object has no store row for that good and lot; the lots test
        /// relies on this to show that a row was removed.
        /// </summary>
        private static object Qtty(int objectId, int goodId, string lot = " ")
        {
            return Db.ExecuteScalar("SELECT Qtty FROM store WHERE ObjectID = ? AND GoodID = ? AND Lot = ?", objectId, goodId, lot);
        }

        /// <summary>
        /// Good 1 comes in 5 and goes out 2, giving 3; good 2 comes in 4. Both seeded values of 999
        /// are replaced. The other object's 999 stays, showing the rebuild only touches the
        /// configured ObjectID.
        /// </summary>
        [Fact]
        public void Rebuild_SetsTheObjectsStoreToItsOperations()
        {
            int obj = NewObject(), other = NewObject();
            Store(obj, 1, 999);
            Store(obj, 2, 999);
            Store(other, 1, 999);
            Operation(obj, 1, 5, 1);
            Operation(obj, 1, 2, -1);
            Operation(obj, 2, 4, 1);
            Configure(obj, "warehousepro");

            DeviceServer server = Run();

            Assert.Equal("Qtty in stock recalculation successfull!", server.ServerMessage);
            Assert.Equal(3.0, Convert.ToDouble(Qtty(obj, 1)));
            Assert.Equal(4.0, Convert.ToDouble(Qtty(obj, 2)));
            Assert.Equal(999.0, Convert.ToDouble(Qtty(other, 1)));
        }

        [Fact]
        public void ExactDateTime_RebuildsInItsMinuteThoughTheFirstTickComesEarlier()
        {
            int obj = NewObject();
            Store(obj, 1, 999);
            Operation(obj, 1, 5, 1);
            Configure(obj, "warehousepro");
            // The timer ticks each minute from the start: the first tick falls a minute before the one set.
            while (DateTime.Now.Second > 45) Thread.Sleep(1000);

            // The set time is two minutes ahead. Per the note above, the first tick comes before
            // the set minute, so the rebuild must happen on a later tick; a result of 5 in place
            // of 999 shows that it did.
            Run(StartTypes.ExactDateTime, DateTime.Now.AddMinutes(2));

            Assert.Equal(5.0, Convert.ToDouble(Qtty(obj, 1)));
        }

        [Fact]
        public void LotsMode_UpdatesAddsAndDropsLotRows()
        {
            // Keeps the current value of configkey23 for user -1, so the finally block can restore
            // it even if the run throws.
            object lots = Db.ExecuteScalar("SELECT Value FROM configuration WHERE `Key` = 'configkey23' AND UserID = -1");
            int obj = NewObject();
            Store(obj, 1, 999, "A", 1, 4.2);
            Store(obj, 2, 7, "C", 3, 1.1);
            Operation(obj, 1, 5, 1, "A", 1, 4.2);
            Operation(obj, 1, 2, 1, "B", 2, 4.5);
            Operation(obj, 2, 3, 1, "C", 3, 1.1);
            Operation(obj, 2, 3, -1, "C", 3, 1.1);
            Configure(obj, "warehousepro");
            try
            {
                // With value '2', the assertions below expect one store row per lot, taken from
                // the operations' Lot and PriceIn.
                Db.ExecuteNonQuery("UPDATE configuration SET Value = '2' WHERE `Key` = 'configkey23' AND UserID = -1");
                Run();
            }
            finally
            {
                Db.ExecuteNonQuery("UPDATE configuration SET Value = ? WHERE `Key` = 'configkey23' AND UserID = -1", lots);
            }

            // Lot A's 999 becomes the 5 that came in. Lot B has no store row before the run, so
            // the rebuild adds it with quantity 2 and price 4.5. Lot C of good 2 comes in 3 and
            // goes out 3, so its row is removed and Qtty returns null.
            Assert.Equal(5.0, Convert.ToDouble(Qtty(obj, 1, "A")));
            Assert.Equal(2.0, Convert.ToDouble(Qtty(obj, 1, "B")));
            Assert.Equal(4.5, Convert.ToDouble(Db.ExecuteScalar("SELECT Price FROM store WHERE ObjectID = ? AND Lot = 'B'", obj)));
            Assert.Null(Qtty(obj, 2, "C"));
        }

        /// <summary>
        /// Database type 1 sends the rebuild down the SQL Server route. With no such server
        /// reachable, it must report failure and leave the seeded 999 as it is.
        /// </summary>
        [Fact]
        public void SqlServerRoute_WithNoSqlServerHere_ReportsFailureAndLeavesTheStore()
        {
            int obj = NewObject();
            Store(obj, 1, 999);
            Operation(obj, 1, 5, 1);
            Configure(obj, "warehousepro", 1);

            DeviceServer server = Run();

            Assert.Equal("Error qtty in stock recalculation failed!", server.ServerMessage);
            Assert.Equal(999.0, Convert.ToDouble(Qtty(obj, 1)));
        }

        /// <summary>
        /// The configured database does not exist, so the rebuild must report failure and leave the
        /// store row untouched.
        /// </summary>
        [Fact]
        public void MissingDatabase_ReportsFailureAndLeavesTheStore()
        {
            int obj = NewObject();
            Store(obj, 1, 999);
            Operation(obj, 1, 5, 1);
            Configure(obj, "nosuchdatabase");

            DeviceServer server = Run();

            Assert.Equal("Error qtty in stock recalculation failed!", server.ServerMessage);
            Assert.Equal(999.0, Convert.ToDouble(Qtty(obj, 1)));
        }
    }
}
