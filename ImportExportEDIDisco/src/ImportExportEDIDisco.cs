/*
 * Exchanges XML files between the warehouse database and an exchange folder, driven by timers.
 * StartWorking creates the IN, OUT and XML database folders, opens the database and starts three
 * Windows Forms timers. On each run, the send timer exports sales invoices and a stock snapshot
 * into OUT and zips OUT into the archive. The get timer turns each XML file in IN into operations,
 * zips IN and deletes the imported files. Both data timers share the deviceBusy flag so their work
 * does not overlap, and each marks itself finished through its Tag; a watchdog timer stops the
 * server once both are finished.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Threading;

using Telbebex.CommonLibrary;
using Telbebex.MsgBox;
using Telbebex.Data;

using JalreTia;
using JalreTia.Managers;
using JalreTia.PropertyGridExt;

using Ionic.Zip;

using Timer = System.Windows.Forms.Timer;


namespace ImportExportEDIDisco
{
    /// <summary>
    /// All timers are Windows Forms timers, so ticks run on the UI thread. Long steps call
    /// Application.DoEvents to keep the form responsive, which also lets other timer ticks fire
    /// while a job is still running.
    /// </summary>
    public class ImportExportEDIDisco : DeviceServer
    {
        // global parameters
        public const string SERVER_TYPE_NAME = "Import/Export EDI Disco";
        /// <summary>
        /// Set in StartWorking to a folder under the application working folder. Exported invoice
        /// files are copied here, and order files named &lt;acct&gt;.xml are read from here when
        /// BoolOption2 is on.
        /// </summary>
        public string XmlDatabaseFolder;

        // inner
        private string folderToWrite;
        /// <summary>
        /// Both are derived from GlobalExchangeFolder in StartWorking. Exports go to OUT, and the
        /// top level of IN is scanned for *.xml files to import.
        /// </summary>
        private string folderToWatch;
        /// <summary>
        /// Rebuilt at the start of every GetDataFromERP. MakeArchive deletes only paths found in
        /// this list, so it must be filled before MakeArchive("IN", true) runs.
        /// </summary>
        private List<string> importedFiles;

        /// <summary>
        /// Each data timer's Tag holds a bool: false while its work is pending, true once it is
        /// finished or switched off. ThreadTimerTick casts both Tags to bool, so they are set in
        /// the timer initializers.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Re-entry guard shared by both data timers. Because DoEvents runs inside a job, a second
        /// tick can fire before the first finishes; the flag makes that tick return at once,
        /// leaving its timer running so it retries on the next interval.
        /// </summary>
        private bool deviceBusy;

        /// <summary>
        /// Archives are written to &lt;exchange folder&gt;\ARCHIVE\&lt;IN or OUT&gt;.
        /// </summary>
        private string ArchiveDirectory;
        /// <summary>
        /// Set by zip_SaveProgress while a zip is being saved and polled by WaitForZip.
        /// </summary>
        private bool zipIsWorking;

        /// <summary>
        /// Reset only in StartWorking and never per run. The invoice and order counts appended to
        /// ServerMessage are therefore running totals since the server started.
        /// </summary>
        private int ordersCount;
        private int invoicesCount;
        private int despatchCount;
        private int receivingCount;

        /// <summary>
        /// Filled by the first DistributorNo call; null means the registration row has not been
        /// read yet.
        /// </summary>
        private string distrNumber;
        private string distrCity;
        private string distrAddress;

        public ImportExportEDIDisco()
        {
            ArchiveDirectory = "ARCHIVE";
            zipIsWorking = false;

            distrNumber = null;
            distrCity = null;
            distrAddress = null;

            // common
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _Interface = true;
            _MultiDevice = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTypeSendData = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GetDataInterval = true;
            _GlobalExchangeFolder = true;
            _FTPServerAddress = true;
            _FTPServerPort = true;
            _GoodsIDField = true;
            _PartnerIDField = true;
            _GoodsGroupList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _AlternativeUnload = true;

            _BoolOption0 = true;
            _BoolOption1 = true;
            _BoolOption2 = true;
            _ServerObject = true;

            // visual
            LicenseRequired = true;
            ExtendedLicenseRequired = true;
            MultiDevice = false;
            SupportedInterfaces = new List<Interfaces> { Interfaces.Database };
            // GetName().ToString() gives the full assembly display name (name, version, culture
            // and public key token), not only the version number.
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Runs the base initialisation first, then replaces translated captions:
        /// AlternativeUnload, BoolOption0 and BoolOption2 in one language table, and BoolOption1 in
        /// four. Each key is removed before it is added, so a caption already present for that key
        /// is replaced rather than added twice.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            // локализация AlternativeUnload
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("AlternativeUnload");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("AlternativeUnload",
                                  "Разделяне по групи партньори");
            //Коефициент на трансформация
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption0",
                                  "Коефициент на трансформация");
            //Обработка на поръчки
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption2");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption2",
                                  "Обработка на поръчки");
            // Автоматический режим
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption1",
                                  "Автоматический режим");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption1",
                                  "Автоматичен режим");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption1",
                                  "Automatic mode");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption1",
                                  "Automatic mode");

            // доп. атрибуты
            JalreTia.PropertyGridExt.PropertyAttributes attrStartDate = new JalreTia.PropertyGridExt.PropertyAttributes("StartDate");
            // StartDate and EndDate are shown in the property grid only when BoolOption1
            // (automatic mode) is off, because only manual mode uses them as the date range in
            // SelectInvoices. Visibility is computed from BoolOption1 at the time Initialize runs.
            attrStartDate.Order = 2000;
            attrStartDate.IsBrowsable = !BoolOption1;
            attrStartDate.IsReadOnly = false;
            AttributesList.Add(attrStartDate);

            JalreTia.PropertyGridExt.PropertyAttributes attrEndDate = new JalreTia.PropertyGridExt.PropertyAttributes("EndDate");
            attrEndDate.Order = 2001;
            attrEndDate.IsBrowsable = !BoolOption1;
            attrEndDate.IsReadOnly = false;
            AttributesList.Add(attrEndDate);

            JalreTia.PropertyGridExt.PropertyAttributes attrBoolOption1 = new JalreTia.PropertyGridExt.PropertyAttributes("BoolOption1");
            // An order of 1999 places BoolOption1 directly before StartDate (2000) and EndDate
            // (2001) in the grid.
            attrBoolOption1.Order = 1999;
            attrBoolOption1.IsBrowsable = true;
            attrBoolOption1.IsReadOnly = false;
            AttributesList.Add(attrBoolOption1);
        }

        /// <summary>
        /// The counters are reset before the base start. All the remaining setup runs only when the
        /// server is not already started. Any exception is logged and followed by StopWorking.
        /// </summary>
        public override void StartWorking()
        {
            ordersCount = 0;
            invoicesCount = 0;
            despatchCount = 0;
            receivingCount = 0;
            
            base.StartWorking();
            try
            {
                if (!Started)
                {
                    if (Interface == Interfaces.XMLFile)
                    {
                        // With the XMLFile interface, the configured exchange folder is replaced
                        // by ExchangeDisco under the application working folder.
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "ExchangeDisco";
                        if (!Directory.Exists(GlobalExchangeFolder))
                            Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    // Paths are joined by plain string concatenation. GlobalExchangeFolder must
                    // have no trailing separator (C:\Ex gives C:\Ex\OUT), while AppWorkingFolder
                    // must end with one (C:\App\ gives C:\App\XMLDatabaseDisco).
                    folderToWrite = GlobalExchangeFolder + @"\OUT";
                    folderToWatch = GlobalExchangeFolder + @"\IN";
                    XmlDatabaseFolder = GlobalData.AppWorkingFolder + @"XMLDatabaseDisco";
                        
                    if (!Directory.Exists(XmlDatabaseFolder))
                        Directory.CreateDirectory(XmlDatabaseFolder);

                    if (!Directory.Exists(folderToWrite))
                        Directory.CreateDirectory(folderToWrite);

                    if (!Directory.Exists(folderToWatch))
                        Directory.CreateDirectory(folderToWatch);

                    // If the database object cannot be created, the method returns with Started
                    // still false and no timers created.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) return;

                    // Started is set before the timers exist, so a later failure reaches
                    // StopWorking's running branch.
                    Started = true;

                    // One-second watchdog that stops the server once both data timers report their
                    // work finished.
                    ThreadTimer = new Timer
                    {
                        Interval = 1000
                    };
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    InitializeConnection();

                    // The get timer is created and started first, and the send timer about 100 ms
                    // later.
                    InitializeGetTimer();
                    Thread.Sleep(100);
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
        /// Acts only while Started is true. It clears deviceBusy so that a later start is not
        /// blocked, stops all three timers and drops them. It can be called from inside a tick
        /// handler, so callers must not touch the timers after it returns. Exceptions are logged
        /// only.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    Started = false;
                    deviceBusy = false;
                    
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

        /// <summary>
        /// Repeats the database initialisation already done in StartWorking.
        /// </summary>
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// Sets the interval by mode. Periodically uses SendDataInterval minutes, so 15 gives 15 ×
        /// 60000 = 900000 ms. Immediately uses 1000 ms. Daily and TimeSet use 60000 ms so the clock
        /// is checked once a minute. Off never starts the timer and sets Tag to true, so the
        /// watchdog treats it as done.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer
            {
                Interval = StartTypeSendData == StartTypes.Periodically ? SendDataInterval * 60000 : 60000,
                Tag = false
            };
            if (StartTypeSendData == StartTypes.Immediately)
                SendDataTimer.Interval = 1000;

            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);

            if (StartTypeSendData != StartTypes.Off)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Same interval and Tag rules as InitializeSendTimer, using the get settings:
        /// GetDataInterval 5 gives 300000 ms.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer
            {
                Interval = (StartTypeGetData == StartTypes.Periodically ? GetDataInterval * 60000 : 60000),
                Tag = false
            };
            if (StartTypeGetData == StartTypes.Immediately)
                GetDataTimer.Interval = 1000;

            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);

            if (StartTypeGetData != StartTypes.Off)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        /// <summary>
        /// The timer is stopped while the job runs so ticks cannot pile up, then restarted
        /// according to the mode. Immediately runs once and is not restarted. Periodically always
        /// restarts. Daily compares only hour and minute, so a TimeToSendData of 02:30 triggers the
        /// export on the tick that falls in that minute.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
                deviceBusy = true;
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    case StartTypes.Immediately:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Periodically:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.Daily:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.TimeSet:
                        // TimeSet runs once at the exact date and minute. Tag = true marks the job
                        // done; until that minute the timer is restarted.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
                // Any exception in the export stops the whole server; StopWorking also clears
                // deviceBusy on that path.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Mirrors SendDataTimerTick for imports. TimeSet compares day, month, year, hour and
        /// minute, so it matches one minute only, then sets Tag to true and is not restarted.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
                deviceBusy = true;
                GetDataTimer.Stop();

                switch (StartTypeGetData)
                {
                    case StartTypes.Immediately:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Periodically:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.Daily:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.TimeSet:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else GetDataTimer.Start();
                        break;
                }
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Periodically and Daily never set Tag to true, so a server using either mode on either
        /// timer keeps running. With both timers Off, the server stops on the first watchdog tick,
        /// about a second after start.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();
                // StopWorking has set ThreadTimer to null, so the method must return instead of
                // restarting it.
                return;
            }
            ThreadTimer.Start();
        }

        /// <summary>
        /// Polls up to 1000 times with a 10 ms sleep, so it waits at least about 10 seconds before
        /// giving up. On timeout it only logs a TimeoutException and the caller continues. If no
        /// zip was saved, the flag keeps its previous value.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                Thread.Sleep(10);
                if (!zipIsWorking)
                    return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Only the top level of the folder is listed, so group subfolders under OUT are not
        /// archived. Entries are stored under their bare file names. The archive folder is created
        /// even when there is nothing to zip, and a zip named by the current second is saved only
        /// when it has at least one entry.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            string name = "";
            string[] files;
            string file;
            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += new System.EventHandler<SaveProgressEventArgs>(zip_SaveProgress);
                files = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                for (int i = 0; i < files.Length; i++)
                {
                    file = files[i];
                    name = Path.GetFileName(file);
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + name).FileName = name;
                }
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                if (zip.Count > 0)
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" +
                        DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
            }
            WaitForZip();

            // The files are listed again before deleting. Only files that were imported are
            // deleted, so a file that arrived later stays for the next run.
            if (deleteAfterOperation)
            {
                // Both listings build the path as GlobalExchangeFolder + "\IN", so full paths
                // match the entries in importedFiles exactly. Non-.xml files in IN are zipped on
                // every run but never deleted.
                files = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                for (int i = 0; i < files.Length; i++)
                {
                    file = files[i];
                    if (importedFiles.Contains(file))
                        File.Delete(file);
                }
            }
        }

        /// <summary>
        /// Raised repeatedly during zip.Save. It marks the zip as in progress and pumps messages,
        /// and clears the flag when the Saving_Completed event arrives.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType == ZipProgressEventType.Saving_Completed)
                zipIsWorking = false;
        }

        /// <summary>
        /// The export files are written before MakeArchive, so the new files are included in the
        /// zip. OUT is not emptied, so every file still in OUT is zipped again on each run.
        /// </summary>
        private void SendDataToERP()
        {
            SelectOperations();
            
            MakeArchive("OUT", false);
            ServerActiveState = ServerActiveState.Active;
            ServerMessage += "\r\nФактури " + invoicesCount.ToString();
        }

        /// <summary>
        /// Invoices are selected first, then stock; each writes its own timestamped file into OUT.
        /// </summary>
        private void SelectOperations()
        {
            SelectInvoices();
            SelectStock();
        }


        private void SelectDespatchAdvices()
        {
        }

        private void SelectInvoices()
        {
            // Looks up the ID of the object named by ServerObject, doubling single quotes for the
            // SQL literal, and falls back to object 1 when no row matches. The result becomes a
            // filter appended to every query; an ID of 3 gives " AND operations.ObjectID = 3 ".
            string ObjID = Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Objects.ID FROM Objects WHERE Objects.Name = '" + (ServerObject ?? "").Replace("'", "''") + "'"));
            if (string.IsNullOrEmpty(ObjID))
                ObjID = "1";
            ObjID = " AND operations.ObjectID = " + ObjID + " ";


            string endDate = System.DateTime.Now.ToString("yyyy-MM-dd");
            string startDate = System.DateTime.Now.ToString("yyyy-MM-dd");

            // The 'UCDisco' configuration row holds the start date for automatic mode. Once the
            // export has run it is set to the day of the run, so with a run on 2024-03-10 the
            // next automatic run selects operations dated 2024-03-10 or later.
            Object o = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Value FROM Configuration WHERE [Key] = 'UCDisco'");
            // This block runs in manual mode as well. When the row is missing, the start date
            // becomes the earliest sale (OperType 2), or today if there are no sales, and the row
            // is created with today's date and UserID 1.
            if (o == null)
            {
                o = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Min(Date) FROM operations WHERE OperType = 2");
                if (o == null || o == DBNull.Value)
                    o = System.DateTime.Now;

                startDate = System.Convert.ToDateTime(o).ToString("yyyy-MM-dd");

                GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO Configuration ([Key], [Value], [UserID]) VALUES ('UCDisco','" + System.DateTime.Now.ToString("yyyy-MM-dd") + "', 1)");
            }
            else
                startDate = System.Convert.ToDateTime(o).ToString("yyyy-MM-dd");

            string name = "";
            string partner = "";
            string goodGroup = "";
            // Drops the first and last character of the group list, so a list such as (1,2,5)
            // becomes 1,2,5 for the IN clauses. A list shorter than two characters makes Substring
            // throw.
            string goodgroups = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);

            DataSet ds;
            DataSet dsDetails;
            // Automatic mode has no upper date bound: it selects everything from the stored start
            // date on. Manual mode uses the inclusive StartDate..EndDate range from the
            // properties.
            if (BoolOption1)
            {
                // The header query has two parts. Sales with a matching document (same Acct and
                // OperType) give the real document ID, invoice number and date. Sales without any
                // type-2 document get ID -1, the account number cast to float as invoice number,
                // and the operation date as invoice date. UNION keeps one row per distinct header.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT documents.ID, documents.Acct, documents.OperType, Operations.Date, documents.InvoiceNumber, documents.InvoiceDate, operations.PartnerID, operations.Note FROM documents, operations WHERE operations.OperType = 2 AND operations.Date >= '" + startDate + "' " +
                    "AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + ")))  " + ObjID + " " +

                    "UNION " +
                    "SELECT DISTINCT -1 as ID, operations.Acct, operations.OperType, Operations.Date, cast(operations.Acct AS float) AS InvoiceNumber, operations.Date AS InvoiceDate,operations.PartnerID, operations.Note FROM operations WHERE operations.OperType = 2 AND operations.Date >= '" + startDate + "' " +
                    "AND operations.Acct NOT IN(SELECT documents.Acct FROM documents WHERE documents.OperType = 2) AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + "))) " + ObjID + " " +
                    " ORDER BY operations.Date Asc", "operations");

                // Same two-part shape as the header query, but one row per sale line with goods,
                // prices, quantity, VAT and discount. UNION ALL keeps identical lines instead of
                // merging them.
                dsDetails = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT documents.ID, documents.Acct, documents.OperType, Operations.Date, documents.InvoiceNumber, documents.InvoiceDate, operations.PartnerID, operations.Note,operations.GoodID, operations.PriceIn, operations.PriceOut, operations.Qtty AS Quantity, operations.VATIn, operations.VATOut, operations.Discount FROM documents, operations WHERE operations.OperType = 2 AND operations.Date >= '" + startDate + "' " +
                    "AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + ")))  " + ObjID + " " +
                    "UNION ALL " +
                    "SELECT -1 as ID, operations.Acct, operations.OperType, Operations.Date, cast(operations.Acct AS float) AS InvoiceNumber, operations.Date AS InvoiceDate,operations.PartnerID, operations.Note,operations.GoodID, operations.PriceIn, operations.PriceOut, operations.Qtty AS Quantity, operations.VATIn, operations.VATOut, operations.Discount FROM operations WHERE operations.OperType = 2 AND operations.Date >= '" + startDate + "' " +
                    "AND operations.Acct NOT IN(SELECT documents.Acct FROM documents WHERE documents.OperType = 2) AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + "))) " + ObjID + " " +
                    " ORDER BY operations.Date Asc", "operations");
            }
            else
            {
                endDate = EndDate.ToString("yyyy-MM-dd");

                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT documents.ID, documents.Acct, documents.OperType, Operations.Date, documents.InvoiceNumber, documents.InvoiceDate, operations.PartnerID, operations.Note FROM documents, operations WHERE operations.OperType = 2 AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd") + "' AND '" + endDate + "' " +
                    "AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + ")))  " + ObjID + " " +
                    "UNION " +
                    "SELECT DISTINCT-1 as ID, operations.Acct, operations.OperType, Operations.Date, cast(operations.Acct AS float) AS InvoiceNumber, operations.Date AS InvoiceDate,operations.PartnerID, operations.Note FROM operations WHERE operations.OperType = 2 AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd") + "' AND '" + endDate + "' " +
                    "AND operations.Acct NOT IN(SELECT documents.Acct FROM documents WHERE documents.OperType = 2) AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + "))) " + ObjID + " " +
                    " ORDER BY operations.Date Asc", "operations");

                dsDetails = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT  documents.ID, documents.Acct, documents.OperType, Operations.Date, documents.InvoiceNumber, documents.InvoiceDate, operations.PartnerID, operations.Note, operations.GoodID, operations.PriceIn, operations.PriceOut, operations.Qtty AS Quantity, operations.VATIn, operations.VATOut, operations.Discount FROM documents, operations WHERE operations.OperType = 2 AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd") + "' AND '" + endDate + "' " +
                    "AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + ")))  " + ObjID + " " +
                    "UNION ALL " +
                    "SELECT -1 as ID, operations.Acct, operations.OperType, Operations.Date, cast(operations.Acct AS float) AS InvoiceNumber, operations.Date AS InvoiceDate,operations.PartnerID, operations.Note, operations.GoodID, operations.PriceIn, operations.PriceOut, operations.Qtty AS Quantity, operations.VATIn, operations.VATOut, operations.Discount FROM operations WHERE operations.OperType = 2 AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd") + "' AND '" + endDate + "' " +
                    "AND operations.Acct NOT IN(SELECT documents.Acct FROM documents WHERE documents.OperType = 2) AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodgroups + "))) " + ObjID + " " +
                    "  ORDER BY operations.Date Asc", "operations");
            }



            // With no matching sales, no file is written; the stored start date is still updated
            // below.
            if (ds.Tables[0].Rows.Count > 0)
            {
                // One name of the form Sales_yyyyMMdd_HHmmss.xml is shared by the combined file
                // and by every group file.
                string filenameFull = "Sales" + System.DateTime.Now.ToString("_yyyyMMdd_HHmmss") + ".xml";
                EDIDocumentDisco docAll = new EDIDocumentDisco("Invoice");
                docAll.GoodIDField = GoodsIDField.ToString();
                docAll.PartnerIDField = PartnerIDField.ToString();
                // mainDoc is one object reused for every header row, and is reset with
                // ClearOperation before it is refilled. docAll and the group documents accumulate
                // the results.
                EDIDocumentDisco mainDoc = new EDIDocumentDisco("Invoice");
                docAll.mainOperationType = MIOperation.SaleOperation;
                Dictionary<string, EDIDocumentDisco> groupDocs = new Dictionary<string, EDIDocumentDisco>();

                foreach (System.Data.DataRow dr in ds.Tables[0].Rows)
                {
                    invoicesCount++;
                    mainDoc.ClearOperation();
                    mainDoc.GoodIDField = GoodsIDField.ToString();
                    mainDoc.PartnerIDField = PartnerIDField.ToString();
                    mainDoc.mainOperationNumber = Convert.ToInt32(dr["Acct"]);
                    mainDoc.mainOperationType = MIOperation.SaleOperation;
                    mainDoc.mainDocumentID = Convert.ToInt32(dr["ID"]);
                    mainDoc.XmlDatabaseFolder = XmlDatabaseFolder;
                    mainDoc.GoodsGroups = goodgroups;
                    mainDoc.ServerObject = DistributorNo();
                    mainDoc.dataRow = dr;
                    // Picks this header's lines out of the detail set with a DataTable filter;
                    // Acct 1024 gives "OperType = 2 AND Acct = 1024". The second query part
                    // excludes accounts that have documents, so lines from the two parts never
                    // share an Acct.
                    mainDoc.dataRows = dsDetails.Tables[0].Select("OperType = 2 AND Acct = " + dr["Acct"].ToString());
                    mainDoc.FillOperation();
                    endDate = mainDoc.lastDate;
                    // The sale's Note is read as "<acct>|<order number>". The order number is
                    // written to every sales line only when <acct>.xml exists. A line takes the
                    // order line number and promotion from an order line with the same order
                    // number, the same SKU and an equal quantity (compared as decimals, so 5
                    // equals 5.00). If several order lines match, the last one wins. A Note
                    // without '|' throws, is caught, and leaves the invoice without order data.
                    if(BoolOption2)
                    {
                        try
                        {
                            string acct = dr["Note"].ToString().Split('|')[0];
                            string orderNum = dr["Note"].ToString().Split('|')[1];
                            name = acct;
                            EDIDocumentDisco xmlDoc = new EDIDocumentDisco();
                            xmlDoc.PartnerIDField = PartnerIDField.ToString();
                            xmlDoc.GoodIDField = GoodsIDField.ToString();
                            if (File.Exists(XmlDatabaseFolder + "\\" + acct + ".xml"))
                            {
                                xmlDoc.LoadXML(XmlDatabaseFolder + "\\" + acct + ".xml");
                                foreach (EDIDocumentDisco._SalesDocumentLine sdl in mainDoc.SendSales.SalesDocumentLine)
                                {
                                    sdl.OrderNumber = orderNum;
                                    foreach (EDIDocumentDisco._OrderLines ol in xmlDoc.ReceiveOrders.OrderLines)
                                    {
                                        if (ol.OrderNumber == sdl.OrderNumber && ol.SKUCode == sdl.DistributorItemCode && Convert.ToDecimal(ol.Quantity) == Convert.ToDecimal(sdl.DistributorQuantity))
                                        {
                                            sdl.OrderLineNumber = " ";
                                            sdl.Promotion = "0";
                                            if (!string.IsNullOrEmpty(ol.OrderLineNumber))
                                                sdl.OrderLineNumber = ol.OrderLineNumber;
                                            if (!string.IsNullOrEmpty(ol.Promotion))
                                                sdl.Promotion = ol.Promotion;
                                        }
                                    }

                                }
                            }
                        }
                        catch (Exception)
                        { }
                    }
                    if (AlternativeUnload)
                    {
                        // When splitting by partner group, the invoices with a named group go into
                        // that group's file under OUT\<group>\<doc type>. Invoices whose partner has an
                        // empty group name go into the combined file. A partner with no group row
                        // is treated like one with an empty group name.
                        partner = Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT a.Name FROM partnersgroups a, partners b WHERE a.ID = b.GroupID AND b.ID = " + dr["PartnerID"].ToString()));
                        if (!string.IsNullOrEmpty(partner))
                        {
                            // The group name becomes a folder name directly: with OUT at C:\Ex\OUT
                            // and group North, lines go to C:\Ex\OUT\North\<doc type>. groupDocs
                            // is keyed by that folder, so all invoices for one group share a
                            // single document.
                            goodGroup = Path.Combine(folderToWrite, partner + "\\" + mainDoc.mainDocType);
                            if (!Directory.Exists(goodGroup))
                                Directory.CreateDirectory(goodGroup);
                            EDIDocumentDisco groupDoc;
                            if (!groupDocs.TryGetValue(goodGroup, out groupDoc))
                            {
                                groupDoc = new EDIDocumentDisco("Invoice");
                                groupDoc.GoodIDField = GoodsIDField.ToString();
                                groupDoc.PartnerIDField = PartnerIDField.ToString();
                                groupDoc.mainOperationType = MIOperation.SaleOperation;
                                groupDocs.Add(goodGroup, groupDoc);
                            }
                            groupDoc.SendSales.SalesDocument.AddRange(mainDoc.SendSales.SalesDocument);
                            groupDoc.SendSales.SalesDocumentLine.AddRange(mainDoc.SendSales.SalesDocumentLine);
                        }
                        else
                        {
                            docAll.SendSales.SalesDocument.AddRange(mainDoc.SendSales.SalesDocument);
                            docAll.SendSales.SalesDocumentLine.AddRange(mainDoc.SendSales.SalesDocumentLine);
                        }
                    }
                    else
                    {
                        docAll.SendSales.SalesDocument.AddRange(mainDoc.SendSales.SalesDocument);
                        docAll.SendSales.SalesDocumentLine.AddRange(mainDoc.SendSales.SalesDocumentLine);
                    }
                    name = mainDoc.XmlFileName;
                }

                // The combined file is written even when every invoice went to a group file.
                foreach (KeyValuePair<string, EDIDocumentDisco> groupFile in groupDocs)
                    groupFile.Value.WriteDocumentToXml(Path.Combine(groupFile.Key, filenameFull));
                docAll.WriteDocumentToXml(Path.Combine(folderToWrite, filenameFull));
                name = docAll.XmlFileName;
                // Copies the combined file into XmlDatabaseFolder with INVOICE prefixed to its
                // name, replacing any file with the same name.
                File.Copy(name, XmlDatabaseFolder + "\\INVOICE" + Path.GetFileNameWithoutExtension(name) + ".xml", true);
            }
            // The saved value is always today, not the date of the last exported operation, so
            // sales entered later with today's date are picked up by the next automatic run.
            endDate = System.DateTime.Now.ToString("yyyy-MM-dd");
            // Only automatic mode moves the stored start date; in manual mode the row keeps the
            // date it was created with.
            if (BoolOption1)
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE Configuration SET [Value] = '" + endDate + "' WHERE [Key] = 'UCDisco'");
        }

        /// <summary>
        /// Builds one stock document per send run. It is given the raw group list, the configured
        /// object name, and the distributor number as main object. The document is written to the
        /// top of OUT as Stock_yyyyMMdd_HHmmss.xml.
        /// </summary>
        private void SelectStock()
        {
            string filenameFull = "Stock" + System.DateTime.Now.ToString("_yyyyMMdd_HHmmss") + ".xml";

            EDIDocumentDisco mainDoc = new EDIDocumentDisco(GoodsGroupsIDList);
            mainDoc.GoodIDField = GoodsIDField.ToString();
            mainDoc.PartnerIDField = PartnerIDField.ToString();
            mainDoc.mainOperationType = MIOperation.InventoryRecord;
            mainDoc.XmlDatabaseFolder = XmlDatabaseFolder;
            mainDoc.ServerObject = ServerObject;
            mainDoc.ServerMainObject = DistributorNo();
            mainDoc.FillOperation();

            mainDoc.WriteDocumentToXml(Path.Combine(folderToWrite, filenameFull));
        }



        /// <summary>
        /// Each file is loaded into a fresh document and turned into operations. A file is recorded
        /// as imported only after CreateOperation returns. If an import throws, the exception
        /// reaches the tick handler, which stops the server before MakeArchive runs, so none of
        /// this run's files are deleted.
        /// </summary>
        private void GetDataFromERP()
        {
            importedFiles = new List<string>();
            if (Directory.Exists(folderToWatch))
            {
                string[] files = Directory.GetFiles(folderToWatch, "*.xml");
                string file;
                EDIDocumentDisco xmlDoc;
                foreach (string s in files)
                {
                    file = s;
                    xmlDoc = new EDIDocumentDisco("");
                    xmlDoc.GoodIDField = GoodsIDField.ToString();
                    xmlDoc.PartnerIDField = PartnerIDField.ToString();
                    xmlDoc.XmlDatabaseFolder = XmlDatabaseFolder;
                    xmlDoc.LoadXML(file);
                    xmlDoc.ServerObject = ServerObject;
                    xmlDoc.alterNative = BoolOption0;
                    xmlDoc.CreateOperation();
                    importedFiles.Add(file);
                    // Adds the number of orders in this file to the running total shown in
                    // ServerMessage.
                    ordersCount += xmlDoc.ReceiveOrders.Order.Count;

                    Application.DoEvents();
                }
            }

            // Zips everything in IN, then deletes only the files imported in this run.
            MakeArchive("IN", true);
            ServerActiveState = ServerActiveState.Active;
            ServerMessage += "\r\nПоръчки " + ordersCount.ToString();
        }

        /// <summary>
        /// The returned name is the key for the translation tables in Initialize and the Company
        /// filter in DistributorNo.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
        /// <summary>
        /// Reads the registration row whose Company equals the server type name, falling back to
        /// the row with IsDefault = -1, and uses the first row found. If neither query returns a
        /// row, Rows[0] throws. GetMyID never returns an empty string, so the lookup runs once per
        /// instance.
        /// </summary>
        private string DistributorNo()
        {
            if (string.IsNullOrEmpty(distrNumber))
            {
                DataSet ds =
                    GlobalData.WHPro.dbApp.ExecuteDataset(
                        "SELECT ID AS Wanted, Code, City, Address FROM registration WHERE Company = '" + ToString() +
                        "'", "registration");
                if (ds.Tables[0].Rows.Count < 1)
                {
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                        "SELECT ID AS Wanted, Code, City, Address FROM registration WHERE IsDefault = -1 ",
                        "registration");
                }
                distrNumber = GetMyID(ds.Tables[0].Rows[0]["Wanted"], ds.Tables[0].Rows[0]["Code"]);
                distrCity = ds.Tables[0].Rows[0]["City"].ToString();
                distrAddress = ds.Tables[0].Rows[0]["Address"].ToString();
            }
            return distrNumber;
        }
        /// <summary>
        /// Prefers the trimmed code and falls back to "I" plus the ID. Code " D12 " gives "D12"; a
        /// blank or DBNull code with ID 7 gives "I7", since DBNull converts to an empty string.
        /// </summary>
        private string GetMyID(object id, object code)
        {
            if (code != null && !String.IsNullOrEmpty(code.ToString().Trim()))
                return code.ToString().Trim();
            else
                return "I" + id.ToString();
        }
    }
}
