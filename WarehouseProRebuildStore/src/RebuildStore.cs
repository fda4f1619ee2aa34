/*
 * Recalculates stock quantities in a Store table from the signed sums of an Operations table, as a
 * scheduled service built on the DeviceServer base class. StartWorking creates a once-a-second
 * watchdog timer plus a send timer and a get timer. Each send tick calls StartRebuidStore
 * according to StartTypeSendData, and each timer's Tag marks its schedule as finished so the
 * watchdog can call StopWorking once both are done. StartRebuidStore loads connection settings
 * from a .config file beside the assembly through GetConfig, or prepares a RebuildStoreSettings
 * form when that file is not configured or BoolOption0 asks for it; otherwise it dispatches on
 * databaseType to the Access, SQL Server or MySQL routine. Each routine reads the rounding and lot
 * settings from the database's Configuration table and corrects Store rows either per good and
 * object or per lot, using fields shared with GetConfig such as objectID, rounding, workWithLots
 * and the database list.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Configuration;
using System.Collections.Generic;
using System.Reflection;
using System.Data;
using System.Threading;
using Telbebex.Common;
using MySql.Data.MySqlClient;
using JalreTia;
using JalreTia.Managers;
using System.Data.SqlClient;
using System.Data.OleDb;

namespace WarehouseProRebuildStore
{
    /// <summary>
    /// Derives from DeviceServer, which supplies the Started flag, BoolOption0 to BoolOption2, the
    /// schedule settings and ServerMessage that this class reads and writes, since none of them is
    /// declared here; all database work happens inside StartRebuidStore.
    /// </summary>
    public class RebuildStore : DeviceServer
    {
        /// <summary>
        /// The new modifier hides the base class constant of the same name. ToString returns this
        /// value, and Initialize uses that ToString result as the key into
        /// GlobalData.GlobalTranslateManager, so changing the text moves the translation entries to
        /// a different key.
        /// </summary>
        public new const string SERVER_TYPE_NAME = "WarehousePro Rebuild Store";

        /// <summary>
        /// Filled from the parent of the current UI culture in StartRebuidStore and passed to
        /// RebuildStoreSettings as its ActiveLanguage; for a culture such as bg-BG the parent
        /// yields bg.
        /// </summary>
        public string selectedlanguage;
        /// <summary>
        /// Result texts that are logged and copied into ServerMessage after a rebuild.
        /// StartRebuidStore sets them from the UI culture before each run, and a culture outside
        /// bg, ro, ru and en leaves whatever they held before.
        /// </summary>
        public string rebuildSuccessfullMessage; 
        public string rebuildFailedMessage; 

        /// <summary>
        /// Selects the rebuild routine in StartRebuidStore: 0 runs the Access path, 1 the SQL
        /// Server path and 2 the MySQL path, and any other value runs nothing. Initialize seeds it
        /// from the host connection, and GetConfig overwrites it from the config file.
        /// </summary>
        private int databaseType;
        /// <summary>
        /// Location filter for every rebuild query. A value of -2 picks the query variants with no
        /// object condition, covering all rows, while any other value adds an ObjectID condition.
        /// It is read from the ObjectID key of the config file.
        /// </summary>
        private int objectID;
        private string serverName;
        private string serverUser;
        private string serverPassword;
        private string database;
        /// <summary>
        /// Database names from the Databases config key after splitting on '|'. The SQL Server and
        /// MySQL routines loop over every entry; the Access routine uses database instead, which is
        /// set only when there is exactly one entry.
        /// </summary>
        private string[] selectedDatabasesString;
        /// <summary>
        /// Number of decimal places passed into every ROUND call built into the rebuild queries. It
        /// starts at 2 and is replaced from the configkey17 value read out of each database, where
        /// a value n from 1 to 7 gives n - 1 places.
        /// </summary>
        private int rounding;
        private int databasesCount;
        /// <summary>
        /// Used by the Access routine only: the number of good-and-object pairs expected versus the
        /// number of Store rows present. When the two differ, the routine inserts the missing Store
        /// rows before correcting quantities.
        /// </summary>
        private int realNumberItemsByObjects;
        private int storeNumberItemsByObjects;
        /// <summary>
        /// Chooses between the per-good correction and the per-lot correction in all three rebuild
        /// routines. It is set from configkey23: values 0 and 1 turn it off, values 2 to 4 turn it
        /// on, and any other value leaves it as it was.
        /// </summary>
        private bool workWithLots;
        /// <summary>
        /// True only when GetConfig found the config file with Configured set to "true". Together
        /// with BoolOption0 it decides in StartRebuidStore whether to rebuild or to prepare the
        /// settings form.
        /// </summary>
        private bool configured;
        private int lotsMode;

        /// <summary>
        /// Each schedule timer's Tag holds a bool that becomes true once that schedule has nothing
        /// more to do. ThreadTimerTick casts both Tags and stops the service when both are true, so
        /// any code that creates these timers must set Tag before the watchdog can tick.
        /// </summary>
        private System.Windows.Forms.Timer SendDataTimer;
        private System.Windows.Forms.Timer GetDataTimer;
        private System.Windows.Forms.Timer ThreadTimer;

        public RebuildStore()
        {
            selectedlanguage        = "";
            rebuildSuccessfullMessage = "";
            rebuildFailedMessage = "";
            databaseType            = 0;
            objectID                = 0;
            serverName              = "";
            serverUser              = "";
            serverPassword          = "";
            database                = "";
            rounding                = 2;
            databasesCount          = 0;
            realNumberItemsByObjects = 0;
            storeNumberItemsByObjects = 0;
            _AutoStart              = true;
            _Clients                = false;
            _Enabled                = true;
            _Interface              = false;
            _MultiDevice            = false;
            _ServerId               = true;
            _ServerName             = true;
            _ServerType             = true;
            _Started                = true;
            _RecordId               = false;
            _StartTypeSendData      = true;
            _TimeToSendData         = true;
            _SendDataInterval       = true;
            _OnlyTimeToSendData     = true;
            _GetDataInterval        = false;
            _OnlyTimeToGetData      = false;
            _StartTypeGetData       = false; 
            _TimeToGetData          = false;
            _GoodsGroupList         = false;
            _Object                 = false;
            _ServerObject           = false;

            _BoolOption0            = true; // Settings
            _BoolOption1            = true; // Multyple DB
            _BoolOption2            = true; // Connection from WHPro

            _StartDate              = false;
            _EndDate                = false;

            MultiDevice             = false;
            LicenseRequired         = false;
            WarehouseRequired       = false;
            // GetName().ToString() gives the full display name of the executing assembly, which
            // includes culture and public key token along with the version, not the bare version
            // number.
            AssemblyVersion         = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();

            // Only the WHPro interface is listed as supported. StartRebuidStore reads
            // GlobalData.WHPro.dbApp for connection details whenever BoolOption2 is set.
            List<Interfaces> DefInterfaces = new List<Interfaces>();
            DefInterfaces.Add(Interfaces.WHPro);
            SupportedInterfaces = DefInterfaces;
        }

        /// <summary>
        /// Calls the base method first, then sets up the timers only when Started is false. Any
        /// exception during setup is logged and ends in StopWorking.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();

            try
            {
                if (!Started)
                {
                    Started = true;
                    // The watchdog is created before the schedule timers. Because it is a Windows
                    // Forms timer, its Tick runs on the message loop, so it cannot fire until this
                    // method has returned and both other timers exist with their Tags set.
                    ThreadTimer = new System.Windows.Forms.Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(this.ThreadTimerTick);
                    ThreadTimer.Start();

                    // InitializeConnection runs before either schedule timer is created, so
                    // whatever GlobalData.WHProInit prepares is in place before the first tick can
                    // reach StartRebuidStore.
                    InitializeConnection();
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();

                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Acts only while Started is true. A second call, such as one from a tick handler after a
        /// failed rebuild has already stopped the service, returns without touching the timers.
        /// Started is cleared before base.StopWorking runs, and the timers are nulled so the next
        /// StartWorking builds fresh ones.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {

                    Started = false;
                    base.StopWorking();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;
                    Started = false;
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }

        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// Configures SendDataTimer from StartTypeSendData. Interval mode uses SendDataInterval
        /// minutes, so a value of 15 gives 15 * 60000 = 900000 ms. Daily and ExactDateTime poll
        /// every 60000 ms so each minute can be compared, and Manual fires once after 1000 ms.
        /// Disabled never starts the timer and marks it finished at once.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new System.Windows.Forms.Timer();
            // SendDataInterval is in minutes. A value of zero yields an interval of 0, which the
            // Windows Forms Timer rejects with an exception; StartWorking catches that exception
            // and stops the service.
            SendDataTimer.Interval = StartTypeSendData == StartTypes.Interval ? (SendDataInterval * 60000) : 60000;
            // Tag starts as false, meaning the send schedule is still pending. The tick handler or
            // the Disabled branch below sets it to true.
            SendDataTimer.Tag = false;
            if (StartTypeSendData == StartTypes.Manual)
                SendDataTimer.Interval = 1000;

            SendDataTimer.Tick += new EventHandler(this.SendDataTimerTick);
            if (StartTypeSendData != StartTypes.Disabled)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Mirrors InitializeSendTimer for the get schedule, using StartTypeGetData and
        /// GetDataInterval. Its tick handler fetches nothing and only tracks when this schedule is
        /// finished.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new System.Windows.Forms.Timer();
            GetDataTimer.Interval = StartTypeGetData == StartTypes.Interval ? (GetDataInterval * 60000) : 60000;
            GetDataTimer.Tag = false;
            if (StartTypeGetData == StartTypes.Manual)
                GetDataTimer.Interval = 1000;

            GetDataTimer.Tick += new EventHandler(this.GetDataTimerTick);
            if (StartTypeGetData != StartTypes.Disabled)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        /// <summary>
        /// Runs a rebuild according to StartTypeSendData and decides whether the timer runs again.
        /// Manual mode and a matched ExactDateTime run once and set Tag to true so the watchdog can
        /// stop the service. Interval and Daily restart the timer and never set Tag, so the service
        /// keeps running. An exception is logged and stops the service.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Stopping first keeps a slow rebuild from overlapping the next tick. It also
                // makes the next interval count from when the rebuild returns rather than from
                // when it started.
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    // Manual mode runs one rebuild on the first tick, 1000 ms after start. It then
                    // marks the send schedule as done, so the watchdog stops the service once the
                    // get schedule is done too.
                    case StartTypes.Manual:
                        StartRebuidStore();
                        SendDataTimer.Tag = true;
                        break;

                    // Interval mode restarts the timer after every run and never sets Tag, so the
                    // service runs until it is stopped or a rebuild fails.
                    case StartTypes.Interval:
                        StartRebuidStore();
                        SendDataTimer.Start();
                        break;

                    // Compares hours and minutes only. With the 60000 ms poll, a TimeToSendData of
                    // 06:30 triggers the rebuild on the tick that falls within the 06:30 minute,
                    // every day.
                    case StartTypes.Daily:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            StartRebuidStore();
                        SendDataTimer.Start();
                        break;

                    case StartTypes.ExactDateTime:
                        // ExactDateTime fires once, at an exact date and minute. The timer is
                        // restarted until then, not afterwards.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            StartRebuidStore();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Only schedules and never fetches data. Manual mode and a matched ExactDateTime set Tag
        /// to true so the get schedule counts as finished, and Interval mode restarts the timer.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                GetDataTimer.Stop();
                switch (StartTypeGetData)
                {
                    // Manual get has nothing to do, so it is marked done on its first tick.
                    case StartTypes.Manual:
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Interval:
                        GetDataTimer.Start();
                        break;
                    case StartTypes.Daily:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataTimer.Tag = true;
                        }
                        else GetDataTimer.Start();
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Watchdog polled every 1000 ms. When both schedule Tags are true, for example with Manual
        /// send and Disabled get, it stops the whole service; otherwise it restarts itself for
        /// another second.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }

        /// <summary>
        /// Registers the labels shown for BoolOption0 to BoolOption2 in four languages under this
        /// server's ToString key, then seeds databaseType from the host connection. Errors are only
        /// logged, so a failure leaves databaseType at its previous value and the rest of the
        /// object usable.
        /// </summary>
        public override void Initialize()
        {

            try
            {
                // Remove comes before each Add, so a label already present under the same key is
                // replaced by the text given here rather than clashing with it.
                GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption0");
                GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption0", "Настройка");
                GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption0");
                GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption0", "Settings");
                GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption0");
                GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption0", "Настройка");
                GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption0");
                GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption0", "Setări");

                GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption1");
                GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption1", "Много бази");
                GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption1");
                GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption1", "Multiple Databases");
                GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption1");
                GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption1", "Много баз");
                GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption1");
                GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption1", "mai multe baze de");

                GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption2");
                GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption2", "Връзка от Склад Pro");
                GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption2");
                GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption2", "Connection from Warehouse Pro");
                GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption2");
                GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption2", "Соединения из Склад Pro");
                GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption2");
                GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption2", "Conexiune de la Warehouse Pro");

                try
                {
                    // With no WHPro object the value defaults to 1, which StartRebuidStore treats
                    // as SQL Server. GetConfig later overwrites this value whenever the config
                    // file is marked as configured.
                    databaseType = GlobalData.WHPro!=null? (int)GlobalData.WHPro.dbApp.DatabaseType : 1;
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, " Error message Dbtype Initialize: " + ex.Message);
                }

            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, " Error message Initialize: " + ex.Message);
            }
        }

        /// <summary>
        /// Entry point for one rebuild run. It sets the result messages from the UI culture and
        /// loads the config file. It then prepares the settings form when the file is not
        /// configured or BoolOption0 is set, and otherwise runs the routine chosen by databaseType.
        /// A failed routine logs the failure text, stores it in ServerMessage and stops the
        /// service.
        /// </summary>
        public void StartRebuidStore()
        {
            
            // CurrentUICulture.Parent turns a specific culture into its neutral one, so en-US and
            // en-GB both select the en texts.
            switch (System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString())
            {
                case "bg":
                    rebuildSuccessfullMessage = "Успешно преизчисляването на количествата!";
                    rebuildFailedMessage = "Грешка при преизчисляване на количествата!";
                    break;
                case "ro":
                    rebuildSuccessfullMessage = "Cantitate în calcul stoc de succes!";
                    rebuildFailedMessage = "Cantitate eroare în calcul stoc a eșuat!";
                    break;
                case "ru":
                    rebuildSuccessfullMessage = "Успешный пересчет количеств!";
                    rebuildFailedMessage = "Неуспешный пересчет количеств!";
                    break;
                case "en":
                    rebuildSuccessfullMessage = "Qtty in stock recalculation successfull!";
                    rebuildFailedMessage = "Error qtty in stock recalculation failed!";
                    break;
            }
            // GetConfig runs on every call, so edits to the config file take effect at the next
            // rebuild without a restart. It also sets BoolOption0 to true when the file says it is
            // not configured.
            configured = GetConfig() == 1 ? true : false;
            // Equivalent to (!configured || BoolOption0). A configured file with BoolOption0 false
            // rebuilds, and a configured file with BoolOption0 true prepares the form. A missing
            // file with BoolOption0 false enters this branch but shows nothing, so the run does no
            // work.
            if(!(configured && !BoolOption0))
            {
                selectedlanguage = System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString();
                RebuildStoreSettings generalSettings = new RebuildStoreSettings();
                generalSettings.ActiveLanguage = selectedlanguage;
                // The four BoolOption1/BoolOption2 blocks cover each combination exactly once.
                // With BoolOption2 the server, user and password come from the host's dbApp, and
                // BoolOption1 then leaves the database name null. Without BoolOption2, only
                // databaseType is passed and every server field is null.
                if (!BoolOption1 && BoolOption2)
                {
                    generalSettings.ActiveDatabaseType = Convert.ToInt16(GlobalData.WHPro.dbApp.DatabaseType);
                    generalSettings.ActiveServerAddress = GlobalData.WHPro.dbApp.ServerName;
                    generalSettings.ActiveServerUser = GlobalData.WHPro.dbApp.UserName;
                    generalSettings.ActiveServerPassword = GlobalData.WHPro.dbApp.UserPassword;
                    // An Access connection is identified by its file path rather than a database
                    // name, so DatabasePath is passed in that case.
                    generalSettings.ActiveDatabaseName = GlobalData.WHPro.dbApp.DatabaseType == Telbebex.Data.Database.DatabaseTypes.MSAccess ? GlobalData.WHPro.dbApp.DatabasePath : GlobalData.WHPro.dbApp.DatabaseName;
                    generalSettings.NewConfig = BoolOption0;
                    generalSettings.ActiveMultyDatabases = BoolOption1;
                    generalSettings.ActiveWhproSetting = BoolOption2;
                }
                if (BoolOption1 && BoolOption2)
                {
                    generalSettings.ActiveDatabaseType = Convert.ToInt16(GlobalData.WHPro.dbApp.DatabaseType);
                    generalSettings.ActiveServerAddress = GlobalData.WHPro.dbApp.ServerName;
                    generalSettings.ActiveServerUser = GlobalData.WHPro.dbApp.UserName;
                    generalSettings.ActiveServerPassword = GlobalData.WHPro.dbApp.UserPassword;
                    generalSettings.ActiveDatabaseName = null;
                    generalSettings.NewConfig = BoolOption0;
                    generalSettings.ActiveMultyDatabases = BoolOption1;
                    generalSettings.ActiveWhproSetting = BoolOption2;
                }
                if (BoolOption1 && !BoolOption2)
                {
                    generalSettings.ActiveDatabaseType = databaseType;
                    generalSettings.ActiveServerAddress = null;
                    generalSettings.ActiveServerUser = null;
                    generalSettings.ActiveServerPassword = null;
                    generalSettings.ActiveDatabaseName = null;
                    generalSettings.NewConfig = BoolOption0;
                    generalSettings.ActiveMultyDatabases = BoolOption1;
                    generalSettings.ActiveWhproSetting = BoolOption2;
                }
                if (!BoolOption1 && !BoolOption2)
                {
                    generalSettings.ActiveDatabaseType = databaseType;
                    generalSettings.ActiveServerAddress = null;
                    generalSettings.ActiveServerUser = null;
                    generalSettings.ActiveServerPassword = null;
                    generalSettings.ActiveDatabaseName = null;
                    generalSettings.NewConfig = BoolOption0;
                    generalSettings.ActiveMultyDatabases = BoolOption1;
                    generalSettings.ActiveWhproSetting = BoolOption2;
                }

                // base.StopWorking is called rather than this class's StopWorking, so Started and
                // the timers stay as they are. Show is non-modal and returns at once, so this run
                // ends without a rebuild.
                if (BoolOption0)
                {
                    base.StopWorking();
                    generalSettings.Show();
                }
            }
            else{
                // 0 selects Access, 1 SQL Server and 2 MySQL. A databaseType outside these values
                // falls through all three checks, and no message is logged or set.
                if(databaseType == 0){
                    if (RebuildStoreMSAccess() == 1)
                    {
                        Logger.RegisterMessage(this, rebuildSuccessfullMessage);
                        ServerMessage = rebuildSuccessfullMessage;
                    }
                    else
                    {
                        Logger.RegisterMessage(this, rebuildFailedMessage);
                        ServerMessage = rebuildFailedMessage;
                        // On failure the service stops, so an Interval or Daily schedule does not
                        // try again until the service is started again.
                        StopWorking();
                    }
                    
                }
                if(databaseType == 1){
                    if (RebuildStoreMSSQL() == 1)
                    {
                        Logger.RegisterMessage(this, rebuildSuccessfullMessage);
                        ServerMessage = rebuildSuccessfullMessage;
                    }
                    else
                    {
                        Logger.RegisterMessage(this, rebuildFailedMessage);
                        ServerMessage = rebuildFailedMessage;
                        StopWorking();
                    }
                }
                if (databaseType == 2)
                {
                    if (RebuildStoreMYSQL() == 1)
                    {
                        Logger.RegisterMessage(this, rebuildSuccessfullMessage);
                        ServerMessage = rebuildSuccessfullMessage;
                    }
                    else
                    {
                        Logger.RegisterMessage(this, rebuildFailedMessage);
                        ServerMessage = rebuildFailedMessage;
                        StopWorking();
                    }
                }
            }
            
            
        }

        /// <summary>
        /// Splits the Databases setting on '|' into selectedDatabasesString and returns the count.
        /// Empty entries are dropped, so "Shop1|Shop2|" gives two names and leaves database
        /// unchanged. A single name gives 1 and is also stored in database for the Access routine.
        /// An empty setting gives 0; the SQL Server and MySQL loops then do nothing and report
        /// success.
        /// </summary>
        private int DatabasesConfig(string dbsting){

            char[]delimiter ={'|'};
            selectedDatabasesString = dbsting.Split(delimiter,StringSplitOptions.RemoveEmptyEntries);
            if(selectedDatabasesString.Length == 1)
            {
                database = selectedDatabasesString[0];
                return selectedDatabasesString.Length;
            }else{
                return selectedDatabasesString.Length;
            }
        }

        /// <summary>
        /// Loads settings from a .config file next to the assembly. It returns 1 and fills the
        /// connection fields, databaseType, objectID and the database list only when Configured is
        /// exactly "true". Any other value, such as "True", forces BoolOption0 on and returns 0. A
        /// missing file is logged and returns 0 without changing BoolOption0.
        /// </summary>
        private int GetConfig()
        {
            Assembly assembly = Assembly.GetExecutingAssembly();
            // Derives the file name from the assembly path, so …\RebuildStore.dll becomes
            // …\RebuildStore.config. The replacement is case-sensitive and applies to every
            // occurrence of dll in the path.
            string configpath = assembly.Location.Replace("dll", "config");

            if (File.Exists(configpath))
            {
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap {ExeConfigFilename = configpath};
                // OpenMappedExeConfiguration reads that file as an ordinary exe configuration, so
                // its keys are read from the appSettings section.
                Configuration config = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                AppSettingsSection appSettings = (AppSettingsSection)config.AppSettings;

                if (appSettings.Settings["Configured"].Value == "true")
                {
                    serverName          = (appSettings.Settings["ServerAddress"].Value == null ? "" : appSettings.Settings["ServerAddress"].Value);
                    serverUser          = (appSettings.Settings["ServerUser"].Value == null ? "" : appSettings.Settings["ServerUser"].Value);
                    // The stored password is passed through Crypto.DecryptText before use; the
                    // other values are read as stored.
                    serverPassword      = Crypto.DecryptText(appSettings.Settings["ServerPassword"].Value);
                    // GetConfig has no try block, so a non-numeric DatabaseType or ObjectID throws
                    // out of it and out of StartRebuidStore.
                    databaseType        = Convert.ToInt16(appSettings.Settings["DatabaseType"].Value);
                    objectID            = Convert.ToInt32(appSettings.Settings["ObjectID"].Value);
                    // DatabasesConfig also fills selectedDatabasesString, and for a single name
                    // also database; the rebuild routines read both.
                    databasesCount      = DatabasesConfig(appSettings.Settings["Databases"].Value);
                    return 1;
                }
                else
                {
                    BoolOption0 = true;
                    return 0;
                }
            }
            else
            {
                Logger.RegisterMessage(this, "Configuration file missing: " + configpath);
                return 0;
            }
        }


        /// <summary>
        /// For each listed database it makes sure indexes and statistics exist, reads the lot and
        /// rounding settings, then runs either the per-good script or the four per-lot scripts. It
        /// returns 0 at the first failure, leaving later databases untouched, and 1 when every
        /// database has been processed.
        /// </summary>
        private int RebuildStoreMSSQL()
        {
            SqlConnection connection = new SqlConnection();
            SqlCommand cmdselect = new SqlCommand();
            // CommandTimeout is in seconds, so 10000 allows close to three hours per statement;
            // each command created below sets the same value.
            cmdselect.CommandTimeout = 10000;
            DataTable dt = new DataTable();
            
            string CreateIndexesQuery = "";

            // One connection object is reused. Only its connection string changes per database,
            // and each step opens and closes it around a single command.
            foreach (string selDatabase in selectedDatabasesString)
            {
                // Uses SQL Server authentication with the user and password from the config file;
                // the catalog is the current name from the list.
                connection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog={3};", serverName, serverUser, serverPassword, selDatabase);

               // The script reads configkey23 itself: below 2 it adds the no-lots indexes and
               // statistics, and at 2 or above the lots ones. With no matching row @myconfig is
               // NULL and neither block runs. Each CREATE is guarded by a lookup in sys.indexes or
               // sys.stats, so rerunning it adds nothing once they exist. A failure here ends the
               // whole run with 0.
               CreateIndexesQuery        = "Declare @myconfig int \nSet @myconfig = (SELECT top 1 [Value] FROM [Configuration] WHERE [key] = 'configkey23' AND [UserID] = -1 order by id desc)  \nIF ( @myconfig < 2) \nBEGIN \nIf((select object_id from sys.indexes where name = 'IX_RECALC_NOLOTS_GOODS') IS NULL) \nBEGIN \nCREATE NONCLUSTERED INDEX [IX_RECALC_NOLOTS_GOODS] ON [dbo].[Goods] \n( \n    [ID] ASC \n) \nINCLUDE ( \t[PriceIn]) WITH (SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [PRIMARY] \nEND \nIf((select object_id from sys.indexes where name = 'IX_RECALC_NOLOTS_Operations') IS NULL) \nBEGIN \nCREATE NONCLUSTERED INDEX [IX_RECALC_NOLOTS_Operations] ON [dbo].[Operations] \n( \n    [GoodID] ASC, \n    [ObjectID] ASC \n) \nINCLUDE ( \t[Qtty], \n    [Sign]) WITH (SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [PRIMARY] \nEND \nIf((select object_id from sys.indexes where name = 'IX_RECALC_NOLOTS_Store') IS NULL) \nBEGIN \nCREATE NONCLUSTERED INDEX [IX_RECALC_NOLOTS_Store] ON [dbo].[Store] \n( \n    [GoodID] ASC, \n    [ObjectID] ASC \n) \nINCLUDE ( \t[ID], \n    [Qtty]) WITH (SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [PRIMARY] \nEND \nIf((select object_id from sys.stats where name = 'NoLotsOperStat1') IS NULL) \nBEGIN \nCREATE STATISTICS [NoLotsOperStat1] ON [dbo].[Operations]([ObjectID], [GoodID]) \nEND \nIf((select object_id from sys.stats where name = 'NoLotsStoreStat1') IS NULL) \nBEGIN \nCREATE STATISTICS [NoLotsStoreStat1] ON [dbo].[Store]([GoodID], [ID]) \nEND \nIf((select object_id from sys.stats where name = 'NoLotsStoreStat2') IS NULL) \nBEGIN \nCREATE STATISTICS [NoLotsStoreStat2] ON [dbo].[Store]([ObjectID], [GoodID], [ID]) \nEND \nEND \nIf (@myconfig >= 2 ) \nBEGIN \nIf((select object_id from  sys.indexes where name = 'IX_RecalcLots_Operations') IS NULL) \nBEGIN \nCREATE NONCLUSTERED INDEX [IX_RecalcLots_Operations] ON [dbo].[Operations] \n( \n    [ObjectID] ASC, \n    [GoodID] ASC, \n    [Lot] ASC, \n    [LotID] ASC, \n    [PriceIn] ASC, \n    [ID] ASC \n) \nINCLUDE ( \t[Qtty], \n    [Sign]) WITH (SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [PRIMARY] \nEND\t \nIf((select object_id from sys.stats where name = 'LotsOperStat1') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat1] ON [dbo].[Operations]([GoodID], [Lot], [LotID], [PriceIn]) \nEND \nIf((select object_id from sys.stats where name = 'LotsOperStat2') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat2] ON [dbo].[Operations]([GoodID], [Lot], [LotID], [ID], [ObjectID]) \nEND \nIf((select object_id from sys.stats where name = 'LotsOperStat3') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat3] ON [dbo].[Operations]([ObjectID], [ID], [GoodID], [Lot]) \nEND \nIf((select object_id from sys.stats where name = 'LotsOperStat4') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat4] ON [dbo].[Operations]([GoodID], [Lot], [LotID], [ObjectID]) \nEND \nIf((select object_id from sys.stats where name = 'LotsOperStat5') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat5] ON [dbo].[Operations]([ID], [GoodID], [Lot], [LotID], [ObjectID]) \nEND \nIf((select object_id from sys.stats where name = 'LotsOperStat6') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat6] ON [dbo].[Operations]([ID], [PriceIn], [GoodID], [Lot], [LotID]) \nEND \nIf((select object_id from sys.stats where name = 'LotsOperStat7') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat7] ON [dbo].[Operations]([ID], [GoodID], [Lot], [LotID], [PriceIn]) \nEND \nIf((select object_id from sys.stats where name = 'LotsOperStat8') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsOperStat8] ON [dbo].[Operations]([ID], [PriceIn], [ObjectID], [GoodID], [Lot], [LotID]) \nEND \nIf((select object_id from sys.stats where name = 'LotsStoreStat1') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsStoreStat1] ON [dbo].[Store]([GoodID], [Lot], [LotID], [Price]) \nEND \nIf((select object_id from sys.stats where name = 'LotsStoreStat2') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsStoreStat2] ON [dbo].[Store]([Price], [ID], [ObjectID], [GoodID], [Lot]) \nEND \nIf((select object_id from sys.stats where name = 'LotsStoreStat3') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsStoreStat3] ON [dbo].[Store]([GoodID], [Lot], [LotID], [ID], [Price]) \nEND \nIf((select object_id from sys.stats where name = 'LotsStoreStat4') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsStoreStat4] ON [dbo].[Store]([ID], [ObjectID], [GoodID], [Lot], [LotID], [Price]) \nEND \nIf((select object_id from sys.stats where name = 'LotsStoreStat5') IS NULL) \nBEGIN \nCREATE STATISTICS [LotsStoreStat5] ON [dbo].[Store]([ObjectID], [GoodID], [Lot], [LotID], [Price]) \nEND \nEND";
                try
                {
                    connection.Open();
                    cmdselect = new SqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 10000 };
                    cmdselect.ExecuteNonQuery();
                    connection.Close();
                }
                catch (Exception ex) { Logger.RegisterMessage(this, "Error Creating Recalculation Indexes Query: " + CreateIndexesQuery + " Database: "+ selDatabase + " Error message: " + ex.Message); return 0; }

                // Reads the two global settings, those with UserID -1, that decide workWithLots
                // and rounding for this database.
                string cmdSelectConfig = "SELECT [Key],[Value] FROM [Configuration] WHERE ([key] = 'configkey17' OR [key] = 'configkey23') AND [UserID] = -1 ";
                try
                {
                    connection.Open();
                    cmdselect = new SqlCommand(cmdSelectConfig, connection) { CommandTimeout = 10000 };
                    SqlDataReader sqlselect = cmdselect.ExecuteReader();
                    // dt is emptied first, so only this database's rows decide workWithLots and
                    // rounding.
                    dt.Clear();
                    dt.Load(sqlselect, LoadOption.OverwriteChanges);
                    sqlselect.Close();
                    connection.Close();

                }
                catch (Exception ex) { Logger.RegisterMessage(this, "Error Getting database settings Query: " + cmdSelectConfig + " Database: " + selDatabase + " Error message: " + ex.Message); return 0; }

                // Rows are matched by key name. A key missing from this database leaves the field
                // as set by the previous database or the previous run.
                foreach (DataRow item in dt.Rows)
                {
                    switch (item[0].ToString())
                    {

                        case "configkey23":
                            // Values 0 and 1 select the per-good correction; 2, 3 and 4 select the
                            // per-lot correction and record the value in lotsMode. Other values
                            // change nothing.
                            switch (Convert.ToInt32(item[1]))
                            { 
                                case 0:
                                    workWithLots = false;
                                    break;
                                case 1:
                                    workWithLots = false;
                                    break;
                                case 2:
                                    lotsMode = 2;
                                    workWithLots = true;
                                    break;
                                case 3:
                                    lotsMode = 3; 
                                    workWithLots = true;
                                    break;
                                case 4:
                                    lotsMode = 4; 
                                    workWithLots = true;
                                    break;
                            }
                            break;
                        case "configkey17":
                            // Maps setting n to n - 1 decimal places, so 3 gives ROUND(..., 2) and
                            // 7 gives ROUND(..., 6). Values outside 1 to 7 leave rounding
                            // unchanged.
                            switch (Convert.ToInt32(item[1]))
                            {
                                case 1:
                                     rounding = 0;
                                    break;
                                case 2:
                                    rounding = 1;
                                    break;
                                case 3:
                                    rounding = 2;
                                    break;
                                case 4:
                                    rounding = 3;
                                    break;
                                case 5:
                                    rounding = 4;
                                    break;
                                case 6:
                                    rounding = 5;
                                    break;
                                case 7:
                                    rounding = 6;
                                    break;
                            }
                            break;
                    }
                }
                try
                {
                    // The per-good path keeps one Store row per good and object. In its duplicate
                    // step, a pair stored only once has no MainData row, so ss.id <> NULL is not
                    // true and the row stays. New rows get LotOrder from IDENT_CURRENT plus
                    // ROW_NUMBER, so with the identity at 500 they receive 501, 502 and so on.
                    if (!workWithLots)
                    {
                        // A single transaction with four steps: delete Store rows whose GoodID has
                        // no Goods row; delete duplicate good-and-object rows, keeping the
                        // smallest id; insert missing pairs with quantity 0 when the Store row
                        // count differs from Goods times Objects; then set each quantity to the
                        // rounded sum of Qtty * Sign. The deletes and the update gain an ObjectID
                        // condition when objectID is not -2. Operations of 10 with Sign 1 and
                        // 3.456 with Sign -1 at rounding 2 give 6.54.
                        CreateIndexesQuery = objectID == -2 ?
                        "BEGIN TRANSACTION \nDeclare @totalItemsCount AS INT  \nDeclare @storeTotalItemsCountStore as INT; \nWith MissingItemsFromGoods\t(ItemID,ObjectID,GoodsTableID) \nas \n(  \nselect s1.GoodID,s1.objectid,isnull((select g.id from Goods g where s1.GoodID =g.ID ),0) from Store s1 \ngroup by s1.GoodID,s1.ObjectID \n) \ndelete s from store s Left JOIN MissingItemsFromGoods ms on s.GoodID = ms.ItemID \nwhere ms.GoodsTableID = 0;" +
                        "\nWith MainData (ItemID,ObjectID,NumberFound, MainStoreID) \nas \n( \nselect s1.GoodID,s1.objectid,count(s1.GoodID),(select min(id) from store s where s.GoodID = s1.GoodID and s.ObjectID = s1.ObjectID) As IDForSave from Store s1 \ngroup by s1.GoodID,s1.ObjectID having count(s1.GoodID) >1 \n) \ndelete ss from store\tss left join MainData m on ss.GoodID = m.ItemID and ss.ObjectID = m.ObjectID  \nwhere  ss.id<> m.MainStoreID ;" +
                        "\nWith StoreRowsCheck ( goodid,  Objecid )  \nAS   \n(select g.id as goodid, obj.id as objectid \nfrom Goods g cross join Objects obj\t\t \n) \nSelect @totalItemsCount = Count(goodid) from  StoreRowsCheck; \nSET @storeTotalItemsCountStore = (SELECT COUNT(ID) FROM Store) \nIF (@totalItemsCount <> @storeTotalItemsCountStore) \nBEGIN \nWITH StoreRowsCheck ( GoodID, ObjectID ) \nAS  \n(SELECT g.id as goodID, obj.id as objectID \nfrom Goods g cross join [Objects] obj\t\t \n) \nINSERT INTO Store (ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder) \nSELECT  Missing.RealObjectid,Missing.RealGoodID,0,g.PriceIn,'',1, IDENT_CURRENT('dbo.store')  + ROW_NUMBER() OVER(ORDER BY Missing.RealObjectid DESC)  FROM  \n(select ss.goodid As RealGoodID,ss.Objectid as RealObjectID,s.GoodID,s.ObjectID, \nISNULL(CAST(s.ObjectID as VARCHAR(MAX)), 'MissingOBjectID') ObjectIDINFO \nFROM StoreRowsCheck ss \nLEFT JOIN  store s ON  s.GoodID=ss.goodid and s.ObjectID  = ss.Objectid \n) Missing \nLEFT JOIN Goods g ON Missing.RealGoodID = g.ID \nWHERE ObjectIDINFO = 'MissingOBjectID' \nEND; " +
                        "\nWITH TempStore ( ObjectID,GoodID, RealQtty) \nAS \n(SELECT obj.id as ObjectID,g.ID AS GoodID, (SELECT ROUND(ISNULL(SUM(Qtty * [Sign]), 0)," + rounding + ") \n FROM operations  WHERE objectID = obj.ID AND goodID = g.ID) AS RealQtty\t \nFROM Goods g cross join Objects obj\t) \nUPDATE s SET s.Qtty = t.RealQtty FROM store s, TempStore t WHERE  \ns.GoodID = t.goodid and s.ObjectID = t.objectid and s.qtty <> t.RealQtty; \nCOMMIT TRANSACTION"
                        : "BEGIN TRANSACTION \nDeclare @totalItemsCount AS INT  \nDeclare @storeTotalItemsCountStore as INT; \nWith MissingItemsFromGoods\t(ItemID,ObjectID,GoodsTableID) \nas \n(  \nselect s1.GoodID,s1.objectid,isnull((select g.id from Goods g where s1.GoodID =g.ID ),0) from Store s1 \ngroup by s1.GoodID,s1.ObjectID \n) \ndelete s from store s Left JOIN MissingItemsFromGoods ms on s.GoodID = ms.ItemID \nwhere ms.GoodsTableID = 0 and s.ObjectID = " + objectID + ";" +
                        "\nWith MainData (ItemID,ObjectID,NumberFound, MainStoreID) \nas \n( \nselect s1.GoodID,s1.objectid,count(s1.GoodID),(select min(id) from store s where s.GoodID = s1.GoodID and s.ObjectID = s1.ObjectID) As IDForSave from Store s1 \ngroup by s1.GoodID,s1.ObjectID having count(s1.GoodID) >1 \n) \ndelete ss from store\tss left join MainData m on ss.GoodID = m.ItemID and ss.ObjectID = m.ObjectID  \nwhere  ss.id<> m.MainStoreID and ss.ObjectID = " + objectID + ";" +
                        "\nWith StoreRowsCheck ( goodid,  Objecid )  \nAS   \n(select g.id as goodid, obj.id as objectid \nfrom Goods g cross join Objects obj\t\t \n) \nSelect @totalItemsCount = Count(goodid) from  StoreRowsCheck; \nSET @storeTotalItemsCountStore = (SELECT COUNT(ID) FROM Store) \nIF (@totalItemsCount <> @storeTotalItemsCountStore) \nBEGIN \nWITH StoreRowsCheck ( GoodID, ObjectID ) \nAS  \n(SELECT g.id as goodID, obj.id as objectID \nfrom Goods g cross join [Objects] obj\t\t \n) \nINSERT INTO Store (ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder) \nSELECT  Missing.RealObjectid,Missing.RealGoodID,0,g.PriceIn,'',1, IDENT_CURRENT('dbo.store')  + ROW_NUMBER() OVER(ORDER BY Missing.RealObjectid DESC)  FROM  \n(select ss.goodid As RealGoodID,ss.Objectid as RealObjectID,s.GoodID,s.ObjectID, \nISNULL(CAST(s.ObjectID as VARCHAR(MAX)), 'MissingOBjectID') ObjectIDINFO \nFROM StoreRowsCheck ss \nLEFT JOIN  store s ON  s.GoodID=ss.goodid and s.ObjectID  = ss.Objectid \n) Missing \nLEFT JOIN Goods g ON Missing.RealGoodID = g.ID \nWHERE ObjectIDINFO = 'MissingOBjectID' \nEND; " +
                        "\nWITH TempStore ( ObjectID,GoodID, RealQtty) \nAS \n(SELECT obj.id as ObjectID,g.ID AS GoodID, (SELECT ROUND(ISNULL(SUM(Qtty * [Sign]), 0)," + rounding + ") \n FROM operations  WHERE objectID = obj.ID AND goodID = g.ID) AS RealQtty\t \nFROM Goods g cross join Objects obj\t) \nUPDATE s SET s.Qtty = t.RealQtty FROM store s, TempStore t WHERE  \ns.GoodID = t.goodid and s.ObjectID = t.objectid and s.qtty <> t.RealQtty and s.ObjectID = " + objectID + "; \nCOMMIT TRANSACTION"; 
                        
                        // An error whose message contains deadlock or timeout only closes the
                        // connection and moves on, so this database is still logged as rebuilt;
                        // any other error returns 0 at once. The same rule guards every later
                        // correction step.
                        try
                        {
                            connection.Open();
                            cmdselect = new SqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 10000 };
                            cmdselect.ExecuteNonQuery();
                            connection.Close();
                        }
                        catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty No lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }
                    }

                    // The per-lot path treats a Store row as one lot, identified by good, object,
                    // Lot, LotID and Price, with Price matched against PriceIn in Operations. Its
                    // four scripts run in order: remove exact duplicates, update quantities,
                    // insert missing lots, delete lots that sum to zero.
                    if(workWithLots)
                    {
                        // Rows identical in all six grouped columns count as duplicates, and those
                        // whose id differs from the smallest Store id for the same good and object
                        // are removed. For example, rows 40 and 41 for good 7, object 3, lot A,
                        // with equal price and quantity, where 40 is that smallest id, leave only
                        // row 40.
                        CreateIndexesQuery = objectID == -2 ?
                        "BEGIN TRANSACTION; \nWith MainData (ItemID,ObjectID,Lot,LotID,Price,Qtty,NumberFound, MainStoreID) \nas \n( \nselect s1.GoodID,s1.objectid,s1.Lot,s1.LotID,s1.Price,s1.Qtty,count(s1.GoodID),(select min(id) from Store s where s.GoodID = s1.GoodID and s.ObjectID = s1.ObjectID) As IDForSave from Store s1 \ngroup by s1.GoodID,s1.objectid,s1.Lot,s1.LotID,s1.Price,s1.Qtty having count(s1.GoodID) >1 \n) \ndelete  ss from Store\tss left join MainData m on \nss.GoodID = m.ItemID and ss.ObjectID = m.ObjectID  and ss.Lot = m.Lot and ss.lotid = m.LotID \nand ss.Price = m.Price and ss.Qtty = m.Qtty \nwhere  ss.id<> m.MainStoreID; \nCOMMIT TRANSACTION"
                        : "BEGIN TRANSACTION; \nWith MainData (ItemID,ObjectID,Lot,LotID,Price,Qtty,NumberFound, MainStoreID) \nas \n( \nselect s1.GoodID,s1.objectid,s1.Lot,s1.LotID,s1.Price,s1.Qtty,count(s1.GoodID),(select min(id) from Store s where s.GoodID = s1.GoodID and s.ObjectID = s1.ObjectID) As IDForSave from Store s1 \ngroup by s1.GoodID,s1.objectid,s1.Lot,s1.LotID,s1.Price,s1.Qtty having count(s1.GoodID) >1 \n) \ndelete  ss from Store\tss left join MainData m on \nss.GoodID = m.ItemID and ss.ObjectID = m.ObjectID  and ss.Lot = m.Lot and ss.lotid = m.LotID \nand ss.Price = m.Price and ss.Qtty = m.Qtty \nwhere  ss.id<> m.MainStoreID and ss.objectid = "+ objectID + "; \nCOMMIT TRANSACTION";
                            try
                            {
                                connection.Open();
                                cmdselect = new SqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 10000 };
                                cmdselect.ExecuteNonQuery();
                                connection.Close();
                            }
                            catch (Exception ex) { Logger.RegisterMessage(this, "Error Deleting Store duplicated lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }

                            // Only combinations whose rounded sum is non-zero reach the update,
                            // and only Store rows whose quantity differs are written. A lot
                            // summing to zero is left to the delete step below.
                            CreateIndexesQuery = objectID == -2 ?
                                "BEGIN TRANSACTION; \nWith OperationsInstock (GoodID, ObjectID, Lot, LotID, PriceIn, OperationsQtty) \nAS \n( \n SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") AS OperationsQtty \n FROM operations o  \n GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0  \n ) \n Update s set s.qtty = o.OperationsQtty From  Store s JOIN OperationsInstock o On s.GoodID = o.GoodID and s.ObjectID = o.ObjectID  \n and s.Lot = o.Lot and s.LotID = o.LotID AND s.Price = o.PriceIn and s.Qtty <> o.OperationsQtty; \nCOMMIT TRANSACTION"
                            : "BEGIN TRANSACTION; \nWith OperationsInstock (GoodID, ObjectID, Lot, LotID, PriceIn, OperationsQtty) \nAS \n( \n SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") AS OperationsQtty \n FROM operations o  \n GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0  \n ) \n Update s set s.qtty = o.OperationsQtty From  Store s JOIN OperationsInstock o On s.GoodID = o.GoodID and s.ObjectID = o.ObjectID  \n and s.Lot = o.Lot and s.LotID = o.LotID AND s.Price = o.PriceIn and s.Qtty <> o.OperationsQtty and s.ObjectID = " + objectID + "; \n COMMIT TRANSACTION";
                            try
                            {
                                connection.Open();
                                cmdselect = new SqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 10000 };
                                cmdselect.ExecuteNonQuery();
                                connection.Close();
                            }
                            catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty Update differance lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }
                        
                            // A non-zero combination with no Store row yields s.lot NULL in the
                            // left join, so toimport is 1 and the combination is inserted with its
                            // summed quantity, which may be negative. LotOrder comes from
                            // IDENT_CURRENT plus ROW_NUMBER, as in the per-good path.
                            CreateIndexesQuery = objectID == -2 ? 
                                "BEGIN TRANSACTION; \nWith  NegativeOperationInstock  (GoodID, ObjectID, Lot, LotID, PriceIn, OperationsQtty,toimport) \nAS \n( \nselect n.GoodID, n.ObjectID, n.Lot, n.LotID, n.PriceIn, n.OperationsQtty, case when s.lot is null then 1 else 0 end \nFrom (SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") AS OperationsQtty \n FROM operations o  \nGROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0 ) n \nLeft join store s on n.GoodID =s.GoodID and  n.ObjectID=s.objectid and  n.Lot=s.Lot and n.LotID=s.lotid and  n.PriceIn = s.Price \n) \nInsert into Store ([ObjectID],[GoodID],[Qtty],[Price],[Lot],[LotID],[LotOrder]) \nSELECT n.[ObjectID],n.[GoodID],n.[OperationsQtty],n.[PriceIN],n.[Lot],n.[LotID], IDENT_CURRENT('dbo.store')  + ROW_NUMBER() OVER(ORDER BY n.Objectid DESC) FROM NegativeOperationInstock n \nwhere n.toimport = 1; \nCOMMIT TRANSACTION"
                                : "BEGIN TRANSACTION; \nWith  NegativeOperationInstock  (GoodID, ObjectID, Lot, LotID, PriceIn, OperationsQtty,toimport) \nAS \n( \nselect n.GoodID, n.ObjectID, n.Lot, n.LotID, n.PriceIn, n.OperationsQtty, case when s.lot is null then 1 else 0 end \nFrom (SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") AS OperationsQtty \n FROM operations o  \nGROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0 ) n \nLeft join store s on n.GoodID =s.GoodID and  n.ObjectID=s.objectid and  n.Lot=s.Lot and n.LotID=s.lotid and  n.PriceIn = s.Price \n) \nInsert into Store ([ObjectID],[GoodID],[Qtty],[Price],[Lot],[LotID],[LotOrder]) \nSELECT n.[ObjectID],n.[GoodID],n.[OperationsQtty],n.[PriceIN],n.[Lot],n.[LotID], IDENT_CURRENT('dbo.store')  + ROW_NUMBER() OVER(ORDER BY n.Objectid DESC) FROM NegativeOperationInstock n \nwhere n.toimport = 1 and n.[ObjectID] = "+ objectID +"; \nCOMMIT TRANSACTION";

                            try
                            {
                                connection.Open();
                                cmdselect = new SqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 10000 };
                                cmdselect.ExecuteNonQuery();
                                connection.Close();
                            }
                            catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty Insert Negative lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }

                            // Store rows for combinations whose rounded sum is exactly 0 are
                            // deleted. With rounding 2, operations of 5 with Sign 1 and 4.999 with
                            // Sign -1 sum to 0.001, which rounds to 0.00 and removes the lot.
                            CreateIndexesQuery = objectID == -2 ?
                                "BEGIN TRANSACTION; \nWith ZeroOperationInstock (GoodID, ObjectID, Lot, LotID, PriceIn) \n AS \n ( \n SELECT GoodID, ObjectID, Lot, LotID, PriceIn \n FROM Operations o  \n GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") = 0 \n ) \nDelete s From Store s JOIN  ZeroOperationInstock z \non s.GoodID = z.GoodID and s.ObjectID = z.ObjectID and s.Lot = z.lot and s.Price = z.pricein and s.LotID = z.LotID; \nCOMMIT TRANSACTION"
                                : "BEGIN TRANSACTION; \nWith ZeroOperationInstock (GoodID, ObjectID, Lot, LotID, PriceIn) \n AS \n ( \n SELECT GoodID, ObjectID, Lot, LotID, PriceIn \n FROM Operations o  \n GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") = 0 \n ) \nDelete s From Store s JOIN  ZeroOperationInstock z \non s.GoodID = z.GoodID and s.ObjectID = z.ObjectID and s.Lot = z.lot and s.Price = z.pricein and s.LotID = z.LotID AND s.ObjectID = " + objectID + "; \nCOMMIT TRANSACTION";

                            try
                            {
                                connection.Open();
                                cmdselect = new SqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 10000 };
                                cmdselect.ExecuteNonQuery();
                                connection.Close();
                            }
                            catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty Insert Negative lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }
                        
                                    
                    }
                    Logger.RegisterMessage(this, "Rebuilding Store on Database: " + selDatabase + " Successfull");
                }
                catch (Exception ex)
                {

                    Logger.RegisterMessage(this, "Error Rebuilding Store on Database: " + selDatabase + " Error message: "+ex.Message);
                    return 0;
                }

            }
            // Reached only when no step returned 0; an empty database list also ends here with 1.
            return 1;
        }
        /// <summary>
        /// Follows the same flow as RebuildStoreMSSQL with MySQL syntax, without the index script.
        /// The per-good path is a single UPDATE that neither deletes nor inserts Store rows. The
        /// per-lot path has no duplicate removal, so only the update, insert and zero-sum delete
        /// run.
        /// </summary>
        private int RebuildStoreMYSQL()
        {
            MySqlConnection connection = new MySqlConnection();
            MySqlCommand cmdselect = new MySqlCommand();
            // Timeouts here are 1000 seconds per command, a tenth of the limit in the SQL Server
            // routine.
            cmdselect.CommandTimeout = 1000;
            DataTable dt = new DataTable();


            string CreateIndexesQuery = "";

            foreach (string selDatabase in selectedDatabasesString)
            {
                connection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog={3};", serverName, serverUser, serverPassword, selDatabase);

                // Backticks quote identifiers in MySQL; the query returns the same two global
                // settings as the SQL Server version.
                string cmdSelectConfig = "SELECT `Key`,`Value` FROM `Configuration` WHERE (`key` = 'configkey17' OR `key` = 'configkey23') AND `UserID` = -1 ";
                try
                {
                    connection.Open();
                    cmdselect = new MySqlCommand(cmdSelectConfig, connection) { CommandTimeout = 1000 };
                    MySqlDataReader sqlselect = cmdselect.ExecuteReader();
                    dt.Clear();
                    dt.Load(sqlselect, LoadOption.OverwriteChanges);
                    sqlselect.Close();
                    connection.Close();
                }
                catch (Exception ex) { Logger.RegisterMessage(this, "Error Getting database settings Query: " + cmdSelectConfig + " Databse: " + selDatabase+ " Error message: " + ex.Message); return 0; }

                // Uses the same mapping as RebuildStoreMSSQL: configkey23 picks the lots path, and
                // a configkey17 value n gives n - 1 decimal places.
                foreach (DataRow item in dt.Rows)
                {
                    switch (item[0].ToString())
                    {

                        case "configkey23":
                            switch (Convert.ToInt32(item[1]))
                            {
                                case 0:
                                    workWithLots = false;
                                    break;
                                case 1:
                                    workWithLots = false;
                                    break;
                                case 2:
                                    lotsMode = 2;
                                    workWithLots = true;
                                    break;
                                case 3:
                                    lotsMode = 3;
                                    workWithLots = true;
                                    break;
                                case 4:
                                    lotsMode = 4;
                                    workWithLots = true;
                                    break;
                            }
                            break;
                        case "configkey17":
                            switch (Convert.ToInt32(item[1]))
                            {
                                case 1:
                                    rounding = 0;
                                    break;
                                case 2:
                                    rounding = 1;
                                    break;
                                case 3:
                                    rounding = 2;
                                    break;
                                case 4:
                                    rounding = 3;
                                    break;
                                case 5:
                                    rounding = 4;
                                    break;
                                case 6:
                                    rounding = 5;
                                    break;
                                case 7:
                                    rounding = 6;
                                    break;
                            }
                            break;
                    }
                }
                try
                {
                    if (!workWithLots)
                    {
                        // The derived table computes, for every good in every object, the rounded
                        // sum of Qtty * Sign, with IFNULL giving 0 when a pair has no operations.
                        // The UPDATE writes it only where it differs. Pairs without a Store row
                        // are not created here.
                        CreateIndexesQuery = objectID == -2 ? 
                             "UPDATE store s, (SELECT obj.id as ObjectID,g.ID AS GoodID, \n(SELECT ROUND(IFNULL(SUM(Qtty * `Sign`), 0)," + rounding + ") FROM operations  WHERE objectID = obj.ID AND goodID = g.ID) AS RealQtty \nFROM Goods g cross join Objects obj\t) TempQtty \nSET s.qtty=TempQtty.RealQtty \nWHERE s.GoodID = TempQtty.goodid and s.ObjectID = TempQtty.objectid and s.qtty <> TempQtty.RealQtty" 
                            : "UPDATE store s, (SELECT obj.id as ObjectID,g.ID AS GoodID, \n(SELECT ROUND(IFNULL(SUM(Qtty * `Sign`), 0)," + rounding + ") FROM operations  WHERE objectID = obj.ID AND goodID = g.ID) AS RealQtty \nFROM Goods g cross join Objects obj\t) TempQtty \nSET s.qtty=TempQtty.RealQtty \nWHERE s.GoodID = TempQtty.goodid and s.ObjectID = TempQtty.objectid and s.qtty <> TempQtty.RealQtty and s.ObjectID = " + objectID;
                        try
                        {
                            connection.Open();
                            cmdselect = new MySqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 1000 };
                            cmdselect.ExecuteNonQuery();
                            connection.Close();
                        }
                        catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty No lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }
                    }

                    if (workWithLots)
                    {
                        // Same update as the SQL Server lots step, written as a multi-table
                        // UPDATE; the object condition, when present, applies to the Store side.
                        CreateIndexesQuery = objectID == -2 ? "Update Store s,(SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.`Sign`), " + rounding + ") AS OperationsQtty \n FROM operations o \n GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") <> 0) o \n Set s.qtty = o.OperationsQtty  \n Where  s.GoodID = o.GoodID and s.ObjectID = o.ObjectID and s.Price=o.PriceIn and s.Lot = o.Lot and s.LotID = o.LotID and s.Qtty <> o.OperationsQtty \n"
                            : "Update Store s,(SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.`Sign`), " + rounding + ") AS OperationsQtty \n FROM operations o \n GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") <> 0) o \n Set s.qtty = o.OperationsQtty  \n Where  s.GoodID = o.GoodID and s.ObjectID = o.ObjectID and s.Price=o.PriceIn and s.Lot = o.Lot and s.LotID = o.LotID and s.Qtty <> o.OperationsQtty and s.ObjectID = " + objectID;
                        try
                        {
                            connection.Open();
                            cmdselect = new MySqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 1000 };
                            cmdselect.ExecuteNonQuery();
                            connection.Close();
                        }
                        catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty Update differance lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }

                        // New lot rows are written with LotOrder 9999999 as a marker, and the
                        // second statement in the same command replaces every marked LotOrder with
                        // the row's own id. The marker must match in both statements; the Access
                        // routine uses 99999999 for the same purpose.
                        CreateIndexesQuery = objectID == -2 ? "Insert into Store (ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder) \nselect o3.ObjectID,o3.GoodID,  o3.OperationsQtty, o3.PriceIn , o3.Lot, o3.LotID,9999999 from  \n(select n.GoodID, n.ObjectID, n.Lot, n.LotID, n.PriceIn, n.OperationsQtty, case when s.lot is null then 1 else 0 end needimport  \nFrom (SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") AS OperationsQtty   \nFROM operations o   \nGROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") <> 0 ) n  \nLeft join store s on n.GoodID =s.GoodID and  n.ObjectID=s.objectid and  n.Lot=s.Lot and n.LotID=s.lotid and n.PriceIn = s.Price   \nGroup by n.GoodID, n.ObjectID, n.Lot, n.LotID, n.PriceIn, n.OperationsQtty) o3  \nwhere o3.needimport =1; \nUpdate Store set lotorder = id where lotorder =9999999;" 
                            : "Insert into Store (ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder) \nselect o3.ObjectID,o3.GoodID,  o3.OperationsQtty, o3.PriceIn , o3.Lot, o3.LotID,9999999 from  \n(select n.GoodID, n.ObjectID, n.Lot, n.LotID, n.PriceIn, n.OperationsQtty, case when s.lot is null then 1 else 0 end needimport  \nFrom (SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") AS OperationsQtty   \nFROM operations o   \nGROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") <> 0 ) n  \nLeft join store s on n.GoodID =s.GoodID and  n.ObjectID=s.objectid and  n.Lot=s.Lot and n.LotID=s.lotid and  n.PriceIn = s.Price   \nGroup by n.GoodID, n.ObjectID, n.Lot, n.LotID, n.PriceIn, n.OperationsQtty) o3  \nwhere o3.needimport =1 and o3.ObjectID = " + objectID + "; \nUpdate Store set lotorder = id where lotorder =9999999;";
                        try
                        {
                            connection.Open();
                            cmdselect = new MySqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 1000 };
                            cmdselect.ExecuteNonQuery();
                            connection.Close();
                        }
                        catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty Insert Negative lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }


                        // Unlike the other MySQL steps, the per-object variant filters Operations
                        // inside the derived table, so only that object's zero-sum combinations
                        // are found.
                        CreateIndexesQuery = objectID == -2 ? "Delete s From Store s JOIN  (SELECT GoodID, ObjectID, Lot, LotID, PriceIn \nFROM Operations o \nGROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") = 0) z \non s.GoodID =z.GoodID and s.ObjectID=z.ObjectID and s.Lot=z.lot and s.Price=z.pricein and s.LotID = z.LotID \n" 
                            : "Delete s From Store s JOIN  (SELECT GoodID, ObjectID, Lot, LotID, PriceIn \nFROM Operations o WHERE o.ObjectID = " + objectID + "\nGROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.`Sign`)," + rounding + ") = 0) z \non s.GoodID =z.GoodID and s.ObjectID=z.ObjectID and s.Lot=z.lot and s.Price=z.pricein and s.LotID = z.LotID \n";
                        try
                        {
                            connection.Open();
                            cmdselect = new MySqlCommand(CreateIndexesQuery, connection) { CommandTimeout = 1000 };
                            cmdselect.ExecuteNonQuery();
                            connection.Close();
                        }
                        catch (Exception ex) { Logger.RegisterMessage(this, "Error Updating Store Qtty Insert Negative lots. Query: " + CreateIndexesQuery + " Database: " + selDatabase + " Error message: " + ex.Message); if (ex.Message.ToLower().Contains("deadlock") || ex.Message.ToLower().Contains("timeout")) { connection.Close(); } else { return 0; } }
                    }
                    Logger.RegisterMessage(this, "Rebuilding Store on Database: " + selDatabase + " Successfull");
                }
                catch (Exception ex)
                {

                    Logger.RegisterMessage(this, "Error Rebuilding Store on Database: " + selDatabase + " Error message: " + ex.Message);
                    return 0;
                }

            }
            // Reached when every database has finished; like the SQL Server routine, it also
            // returns 1 for an empty list.
            return 1;
        }
        /// <summary>
        /// Works on the single file named by database through one OleDb connection that is opened
        /// and closed around each statement. It reads the settings, drops leftover helper tables,
        /// and counts expected and present Store rows. It then either fills in missing
        /// good-and-object rows and corrects quantities row by row, or, with lots, builds two
        /// helper tables with SELECT INTO and uses them to update, insert and delete lot rows. Any
        /// failure returns 0 immediately.
        /// </summary>
        private int RebuildStoreMSAccess()
        {
            // Connects through the Jet OLE DB 4.0 provider to the file at database, opened in
            // shared mode.
            string _conString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Mode=Share Deny None;Jet OLEDB:Engine Type=3;Jet OLEDB:Database Locking Mode=0;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Create System Database=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Jet OLEDB:SFP=False;Data Source= " + this.database;
            string cmdGetConfig = "SELECT [Key],[Value] FROM [Configuration] WHERE ([key] = 'configkey17' OR [key] = 'configkey23') AND [UserID] = -1 ";
            DataSet ds = new DataSet();
            OleDbConnection Conn = null;

            try
            {
                Conn = new OleDbConnection(_conString);
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, "Error: Failed to create connection to access database: " + ex.Message);
                return 0;
            }

            try
            {

                OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                OleDbDataAdapter da = new OleDbDataAdapter(cmd);

                // The settings are loaded into a DataSet table named Config and applied only after
                // the row counts below.
                Conn.Open();
                da.Fill(ds, "Config");        

            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, "Error: Failed to retrieve the Configuration from the Access DataBase." + ex.Message);
                return 0;
            }
            finally
            {
                Conn.Close();
            }

            // Flags for the helper tables OperationsNegative and OpertationsQtty. The later SELECT
            // INTO statements create those tables, so copies left by an earlier run are detected
            // here and dropped first.
            bool indexOperationsExist   = false;
            bool indexOpertationsQttys  = false;

            try
            {
                cmdGetConfig = "SELECT TOP 1 1 FROM OperationsNegative";
                OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);

                Conn.Open();

                OleDbDataReader dr = cmd.ExecuteReader();

                // The query runs whenever the table exists, empty or not. A missing table throws
                // an error, which the catch turns into false.
                indexOperationsExist = true;
            }
            catch 
            {
                indexOperationsExist = false;
            }
            finally
            {
                Conn.Close();
            }

            try
            {
                cmdGetConfig = "SELECT TOP 1 1 FROM OpertationsQtty";
                OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);

                Conn.Open();
                OleDbDataReader dr = cmd.ExecuteReader();
                indexOpertationsQttys = true;
            }
            catch
            {
                indexOpertationsQttys = false;
            }
            finally
            {
                Conn.Close();
            }

            // A failed drop returns 0, because the SELECT INTO further down needs the table name
            // to be free.
            if (indexOperationsExist)
            {
                try
                {
                    cmdGetConfig = "Drop Table OperationsNegative";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);

                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Drop Temp table OperationsNegative.Querry Info:" + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
            }

            if (indexOpertationsQttys)
            {
                try
                {
                    cmdGetConfig = "Drop Table OpertationsQtty";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);

                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Drop Temp table OpertationsQtty.Querry Info: " + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
            }
            #region Count RealItems
            try
            {
                // Listing Goods and Objects with a comma forms a cross product, so the count is
                // goods times objects: 120 goods and 3 objects give 360, or 120 when objectID
                // narrows Objects to one row.
                cmdGetConfig = objectID == -2 ? "SELECT Count(g.id ) as RealItems\tfrom [Goods] g ,[Objects] obj" : "SELECT Count(g.id ) as RealItems\tfrom [Goods] g ,[Objects] obj  where obj.id = " + objectID;
                OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);

                Conn.Open();

                OleDbDataReader dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    realNumberItemsByObjects = Convert.ToInt32(dr.GetValue(0));
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, "Error: Failed to retrieve the realNumberItemsByObjects from the Access DataBase. " + ex.Message);
                return 0;
            }
            finally
            {
                Conn.Close();
            }
            #endregion

            #region Count store items
            try
            {
                // Counts Store rows for all objects or for the chosen one, to compare with the
                // figure above. COUNT returns a single row, so the loop reads exactly one value.
                cmdGetConfig = objectID == -2 ? "SELECT Count(id ) as StoreItems from [Store]" : "SELECT Count(id ) as StoreItems from [Store] where objectid = " + objectID;
                OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                Conn.Open();

                OleDbDataReader dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    storeNumberItemsByObjects = Convert.ToInt32(dr.GetValue(0));
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, "Error: Failed to retrieve the storeNumberItemsByObjects from the Access DataBase. " + ex.Message);
                return 0;
            }
            finally
            {
                Conn.Close();
            }

            #endregion

            // The settings read at the start are applied here, after the counts. From this point
            // on, workWithLots and rounding decide which branch runs and how the sums are rounded.
            DataRowCollection dc = ds.Tables["Config"].Rows;
            
            foreach (DataRow item in dc)
            {

                switch (item[0].ToString())
                {
                   
                    case "configkey23":
                        switch (Convert.ToInt32(item[1]))
                        {
                            case 0:
                                workWithLots = false;
                                break;
                            case 1:
                                workWithLots = false;
                                break;
                            case 2:
                                lotsMode = 2;
                                workWithLots = true;
                                break;
                            case 3:
                                lotsMode = 3;
                                workWithLots = true;
                                break;
                            case 4:
                                lotsMode = 4;
                                workWithLots = true;
                                break;
                        }
                        break;
                    case "configkey17":
                        switch (Convert.ToInt32(item[1]))
                        {
                            case 1:
                                rounding = 0;
                                break;
                            case 2:
                                rounding = 1;
                                break;
                            case 3:
                                rounding = 2;
                                break;
                            case 4:
                                rounding = 3;
                                break;
                            case 5:
                                rounding = 4;
                                break;
                            case 6:
                                rounding = 5;
                                break;
                            case 7:
                                rounding = 6;
                                break;
                        }
                        break;
                }
            }
            // Per-good path: adds missing good-and-object rows when the counts differ, then
            // corrects quantities.
            if (!workWithLots){

            #region Insert rows with no lot to store table

            // Equal counts skip the insert. With 360 expected pairs and 358 Store rows, the two
            // missing pairs are added with quantity 0 and the good's PriceIn as price.
            if (realNumberItemsByObjects != storeNumberItemsByObjects)
            {
                try
                {
                    // A pair with no Store row comes out of the left join with ObjectIDINFO NULL,
                    // which IsNull selects. New rows carry LotOrder 99999999 as a marker that the
                    // next statement replaces with their id.
                    cmdGetConfig = objectID == -2 ?
                    " INSERT INTO Store (ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder) \n SELECT  Missing.RealObjectid,Missing.RealGoodID,0,g.PriceIn,'',1, 99999999  FROM \n (select ss.goodid As RealGoodID,ss.Objectid as RealObjectID,s.GoodID,s.ObjectID, s.ObjectID as ObjectIDINFO \n FROM ((select g.id as goodid,obj.id as objectid from goods g,objects obj ) ss \n LEFT JOIN  store s ON  s.GoodID=ss.goodid and s.ObjectID  = ss.Objectid)) Missing \n LEFT JOIN Goods g ON Missing.RealGoodID = g.ID\tWHERE   IsNull (ObjectIDINFO)" :
                     " INSERT INTO Store (ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder) \n SELECT  Missing.RealObjectid,Missing.RealGoodID,0,g.PriceIn,'',1, 99999999  FROM \n (select ss.goodid As RealGoodID,ss.Objectid as RealObjectID,s.GoodID,s.ObjectID, s.ObjectID as ObjectIDINFO \n FROM ((select g.id as goodid,obj.id as objectid from goods g,objects obj where obj.id = " + objectID + ") ss \n LEFT JOIN  store s ON  s.GoodID=ss.goodid and (s.ObjectID = ss.Objectid and s.objectid = " + objectID + " and ss.Objectid = " + objectID + " )) Missing \n LEFT JOIN Goods g ON Missing.RealGoodID = g.ID\tWHERE   IsNull (ObjectIDINFO)";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }            
            
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to update missing rows in store.Querry Info:" + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }

                try
                {
                    // Replaces the marker with each new row's own ID; the literal must match the
                    // one used in the INSERT.
                    cmdGetConfig = " Update Store Set LotOrder = ID  where Lotorder = 99999999";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to update Lot Order on new inserted rows in store.Querry Info:" + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
            }
            #endregion


            #region Get all needed corrections

            // Holds ObjectID, GoodID and the target quantity, in that column order, for every
            // Store row that differs from its operations.
            DataTable needed = new DataTable();


            try
            {

                // A Store row with no operations is compared against 0 through Iif(IsNull), so its
                // quantity is reset to zero, for all locations or for the single one given.
                cmdGetConfig = objectID == -2 ? 
                    "SELECT s.ObjectID,s.GoodID, Iif(IsNull([r.qtty]), 0, [r.qtty]) as qtty" +
                   "  FROM [Store] s LEFT JOIN (SELECT o.ObjectID as ObjectID,o.GoodID as GoodID,ROUND(SUM(o.[Qtty] * o.[Sign])," + rounding +
                   ") as Qtty FROM  [Operations] o Group By o.ObjectID,o.GoodID) r  on  s.GoodID  = r.GoodID AND s.ObjectID = r.ObjectID " +
                   " WHERE s.qtty <> Iif(IsNull([r.qtty]), 0, [r.qtty]) " 
                    :
                    "SELECT s.ObjectID,s.GoodID, Iif(IsNull([r.qtty]), 0, [r.qtty]) as qtty" +
                   "  FROM [Store] s LEFT JOIN (SELECT o.ObjectID as ObjectID,o.GoodID as GoodID,ROUND(SUM(o.[Qtty] * o.[Sign])," + rounding +
                   ") as Qtty FROM  [Operations] o Group By o.ObjectID,o.GoodID) r  on  s.GoodID  = r.GoodID AND s.ObjectID = r.ObjectID " +
                   " WHERE s.qtty <> Iif(IsNull([r.qtty]), 0, [r.qtty]) and s.Objectid = " + objectID;
                OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);

                Conn.Open();
                OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                da.Fill(needed);

            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, "Error: Filed to get update needed Goods. Querry Info: " + cmdGetConfig + " Error Message: " + ex.Message);
                return 0;
            }
            finally
            {
                Conn.Close();
            }
            #endregion

            #region Update no lots

            // Runs one parameterised UPDATE per differing row. The first failing row returns 0 and
            // leaves earlier rows already changed, since no transaction spans the loop.
            for (int i = 0; i < needed.Rows.Count; i++)
            {
                try
                {
                    cmdGetConfig = "Update Store SET qtty = ?" +
                                   " where Objectid = ?" +
                                   " and Goodid = ?";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    // OleDb parameters are positional: the names are ignored, and the AddWithValue
                    // order must follow the order of the ? markers, which is quantity, then
                    // object, then good.
                    cmd.Parameters.AddWithValue("@qtty", needed.Rows[i][2]);
                    cmd.Parameters.AddWithValue("@objectid", needed.Rows[i][0]);
                    cmd.Parameters.AddWithValue("@goodid", needed.Rows[i][1]);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to get update row in store. Querry Info:" + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
            }
            }
            #endregion
            // Per-lot path: OpertationsQtty receives the non-zero lot sums and Store rows are
            // updated from it. OperationsNegative then marks sums with no Store row for insertion,
            // and finally zero-sum lots are deleted one by one.
            if (workWithLots)
            {

            #region Update lots differances
                try
                {
                    // SELECT INTO creates OpertationsQtty from the grouped non-zero sums, which is
                    // why any existing copy was dropped at the start.
                    cmdGetConfig = objectID == -2 ? "SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding + 
                    ") AS OperationsQtty  Into OpertationsQtty  FROM operations o GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0"
                    : "SELECT GoodID, ObjectID, Lot, LotID, PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") AS OperationsQtty " +
                   " Into OpertationsQtty " +
                   " FROM operations o " +
                   " WHERE o.Objectid = " + objectID +
                   " GROUP BY GoodID, ObjectID, Lot, LotID, PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to Create Temp Table OperationsQtty. Querry Info: " + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }

                try
                {
                    // Joins Store to the helper table on good, object, Price against PriceIn, Lot
                    // and LotID, and writes only the quantities that differ.
                    cmdGetConfig = objectID == -2 ? 
                      
                        "Update Store s INNER JOIN "+
                        " OpertationsQtty n"+
                        " ON (s.GoodID = n.GoodID and s.ObjectID = n.ObjectID and s.price = n.PriceIn and s.Lot = n.Lot and s.LotID = n.LotID) " +
                         " SET s.qtty = n.OperationsQtty" +
                        " Where  s.Qtty <> n.OperationsQtty"
                        :
                        " Update Store s INNER JOIN "+
                        " OpertationsQtty n"+
                        " ON (s.GoodID = n.GoodID and s.ObjectID = n.ObjectID and s.price = n.PriceIn and s.Lot = n.Lot and s.LotID = n.LotID) " +
                        " SET s.qtty = n.OperationsQtty" +
                        " Where  s.Qtty <> n.OperationsQtty and n.Objectid = " + objectID;
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to Update Differance between Temp Table OperationsQtty and Store.Querry Info: " + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
                #endregion

                #region Insert bigger local

                try
                {
                    // Each operation is left-joined to Store on the full lot key, so importstatus
                    // is 1 for combinations with no Store row. The flag is part of the GROUP BY so
                    // it can be selected alongside the sum; only rows with status 1 are inserted
                    // below, with the summed quantity.
                    cmdGetConfig =  objectID == -2 ? "SELECT o.GoodID, o.ObjectID, o.Lot, o.LotID, o.PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding +
                    ") AS OperationsQtty " +
                    "\n, Iif(IsNull(s.lot), 1, 0) as importstatus \n Into OperationsNegative \nFROM operations o left join store s on  " +
                    "\no.GoodID =s.GooDID and o.ObjectID = s.ObjectID and o.Lot=s.Lot and o.LotID =s.lotid and o.PriceIn = s.Price " +
                    "\n GROUP BY o.GoodID, o.ObjectID, o.Lot, o.LotID,Iif(IsNull(s.lot), 1, 0) , o.PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0 " 
                      : "SELECT o.GoodID, o.ObjectID, o.Lot, o.LotID, o.PriceIn, ROUND(SUM(o.Qtty * o.[Sign])," + rounding + 
                    ") AS OperationsQtty " +
                    "\n, Iif(IsNull(s.lot), 1, 0) as importstatus \n Into OperationsNegative \nFROM operations o left join store s on  " +
                    "\no.GoodID =s.GooDID and o.ObjectID = s.ObjectID and o.Lot=s.Lot and o.LotID =s.lotid and o.PriceIn = s.Price " +
                    "\nWHERE o.Objectid = " + objectID +
                    "\n GROUP BY o.GoodID, o.ObjectID, o.Lot, o.LotID,Iif(IsNull(s.lot), 1, 0) , o.PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") <> 0 ";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to Create Temp Table OperationsNegative. Querry Info:" + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }

                try
                {
                    // Inserts the combinations flagged 1 with LotOrder 99999999. The per-object
                    // variant also filters on Objectid, although the helper table was already
                    // built for that object.
                    cmdGetConfig = objectID == -2 ? "Insert into Store ([ObjectID],[GoodID],[Qtty],[Price],[Lot],[LotID],[LotOrder]) SELECT n.[ObjectID],n.[GoodID],n.[OperationsQtty],n.[PriceIN],n.[Lot],n.[LotID], 99999999 FROM OperationsNegative n where n.importstatus = 1"
                        : "Insert into Store ([ObjectID],[GoodID],[Qtty],[Price],[Lot],[LotID],[LotOrder]) SELECT n.[ObjectID],n.[GoodID],n.[OperationsQtty],n.[PriceIN],n.[Lot],n.[LotID], 99999999 FROM OperationsNegative n Where n.importstatus = 1 and n.Objectid = " + objectID;
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to Insert in Store The negative Qtty. Querry Info:" + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
                try
                {
                    // Same marker replacement as in the per-good path: every Store row whose
                    // LotOrder is 99999999 gets its own ID.
                    cmdGetConfig = " Update Store Set LotOrder = ID  where Lotorder = 99999999";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to update Lot Order on new inserted rows in store. Querry Info:" + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
                #endregion

                #region Delete lots
                DataTable needtodelete = new DataTable();

                try
                {
                    // Only operations with Partnerid <> 0 enter this sum. A lot is therefore
                    // picked for deletion when those operations round to exactly 0, and operations
                    // with Partnerid 0 do not count towards it.
                    cmdGetConfig = objectID == -2 ? "SELECT o.GoodID, o.ObjectID, o.Lot, o.LotID, o.PriceIn " +
                    " FROM operations o where o.Partnerid <> 0 " +
                    "GROUP BY o.GoodID, o.ObjectID, o.Lot, o.LotID, o.PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") = 0"
                    :
                    "SELECT o.GoodID, o.ObjectID, o.Lot, o.LotID, o.PriceIn " +
                    " FROM operations o " +
                    " WHERE o.Objectid = " + objectID + " AND o.Partnerid <> 0 " +
                    "GROUP BY o.GoodID, o.ObjectID, o.Lot,o.LotID, o.PriceIn HAVING ROUND(SUM(o.Qtty * o.[Sign])," + rounding + ") = 0";
                    OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                    Conn.Open();
                    OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                    da.Fill(needtodelete);

                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Error: Filed to Create Temp Table OpertationsZero. Querry Info: " + cmdGetConfig + " Error Message: " + ex.Message);
                    return 0;
                }
                finally
                {
                    Conn.Close();
                }
                // Each zero-sum combination deletes its Store rows through its own parameterised
                // command; an empty result skips the loop.
                if (needtodelete.Rows.Count > 0)
                {
                    for (int i = 0; i < needtodelete.Rows.Count; i++)
                    {
                        try
                        {
                            cmdGetConfig = "Delete From Store Where Goodid = ?" +
                                " and  Objectid = ?" +
                                " and Lot = ? and LotID = ? and Price = ?";
                            OleDbCommand cmd = new OleDbCommand(cmdGetConfig, Conn);
                            // Positional parameters in the same order as the ? markers: good,
                            // object, Lot, LotID, Price.
                            cmd.Parameters.AddWithValue("@goodid", needtodelete.Rows[i][0]);
                            cmd.Parameters.AddWithValue("@objectid", needtodelete.Rows[i][1]);
                            cmd.Parameters.AddWithValue("@lot", needtodelete.Rows[i][2]);
                            cmd.Parameters.AddWithValue("@lotid", needtodelete.Rows[i][3]);
                            cmd.Parameters.AddWithValue("@price", needtodelete.Rows[i][4]);
                            Conn.Open();
                            cmd.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        {
                            Logger.RegisterMessage(this, "Error: Filed to Delete row in store. Querry Info: " + cmdGetConfig + " Error Message: " + ex.Message);
                            return 0;
                        }
                        finally
                        {
                            Conn.Close();
                        }
                    }
                }
            #endregion
            }
            
            // Both branches have finished. The helper tables stay in the file and are dropped at
            // the start of the next Access run.
            return 1;
        }
        /// <summary>
        /// Returns the server type name, which Initialize also uses as its translation key.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}
