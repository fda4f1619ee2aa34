/*
 * Runs a device-server plug-in that exports Warehouse Pro tables to one folder and imports files
 * from another, each on its own schedule. StartWorking initializes the shared WHPro instance and
 * creates three WinForms timers: one per schedule, both routed to ScheduleTick, and a one-second
 * watcher. ScheduleTick decides from the start type and the clock whether to run SendData or
 * GetData. The shared deviceBusy flag keeps the jobs from overlapping. A schedule timer's Tag
 * turns true once it will not run again, and the watcher stops the server when both are true.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using JalreTia;
using JalreTia.Managers;
using Timer = System.Windows.Forms.Timer;

namespace WarehouseDataExchange
{
    /// <summary>
    /// Plug-in "Warehouse Data Exchange", the server that drives WhObject. Its send schedule writes the
    /// Warehouse Pro tables of the period StartDate..EndDate (documents of the types in DocumentTypesList)
    /// to GlobalExchangeFolderOut as Table.xml|csv|dbf (FileType); its get schedule reads the files of
    /// GlobalExchangeFolderIn back into the database. AlternativeUnload marks exported operations.
    /// </summary>
    public class WarehouseDataExchange : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Warehouse Data Exchange";

        private static readonly MITables[] ExportTables =
            { MITables.Goods, MITables.Partners, MITables.Objects, MITables.Operations, MITables.Documents, MITables.Payments, MITables.Productions };

        // Payments come before Operations: an XML import pays the sales from them.
        private static readonly MITables[] ImportTables =
            { MITables.Partners, MITables.Objects, MITables.Goods, MITables.Payments, MITables.Operations, MITables.Productions };

        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// WinForms ticks run on the UI thread, so this matters when a job pumps messages, as
        /// LoadGoods does with Application.DoEvents.
        /// </summary>
        private bool deviceBusy;

        public WarehouseDataExchange()
        {
            _AutoStart = true;
            _Enabled = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTypeSendData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _GetDataInterval = true;
            _GlobalExchangeFolderIn = true;
            _GlobalExchangeFolderOut = true;
            _FileType = true;
            _AlternativeUnload = true;
            _DocumentTypesList = true;
            _StartDate = true;
            _EndDate = true;

            FileTypes = new List<FileTypes> { JalreTia.FileTypes.Xml, JalreTia.FileTypes.Csv, JalreTia.FileTypes.Dbase };
            // GetName().ToString() gives the full assembly display name, not only the version.
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        public override void StartWorking()
        {
            // The base start runs on every call. The rest runs only while Started is false.
            base.StartWorking();
            try
            {
                if (!Started)
                {
                    GlobalData.WHProInit(true);
                    // Without a Warehouse Pro instance the server stays unstarted and no timer is
                    // created.
                    if (GlobalData.WHPro == null) return;
                    Started = true;

                    SendDataTimer = NewTimer(StartTypeSendData, SendDataInterval);
                    GetDataTimer = NewTimer(StartTypeGetData, GetDataInterval);
                    ThreadTimer = new Timer { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // StopWorking acts only if Started was already set.
                StopWorking();
            }
        }

        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    // Cleared first so StartWorking can run again. deviceBusy is reset because a
                    // job that ends in an exception leaves it set.
                    Started = false;
                    deviceBusy = false;
                    base.StopWorking();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }

        /// <summary>
        /// The send job: every table of the period into FolderToWrite.
        /// </summary>
        public void SendData()
        {
            WhObject.whpro = GlobalData.WHPro;
            WhObject.FolderToWrite = GlobalExchangeFolderOut;
            if (!Directory.Exists(WhObject.FolderToWrite)) Directory.CreateDirectory(WhObject.FolderToWrite);

            foreach (MITables table in ExportTables)
            {
                // Each table gets a fresh WhObject here, while GetData reuses one.
                WhObject wh = new WhObject { fileType = FileType, alternative = AlternativeUnload };
                wh.Initialize(table, DocumentTypesList);
                wh.CreateDataTable(StartDate, EndDate);
                wh.Export();
            }
            ServerMessage = "Export " + DateTime.Now.ToString("yyyy-MM-dd HH:mm");
        }

        /// <summary>
        /// The get job: the files of FolderToWatch into the database. The period's query gives each table
        /// its columns; its rows are dropped, so a table with no file imports nothing.
        /// </summary>
        public void GetData()
        {
            WhObject.whpro = GlobalData.WHPro;
            WhObject.FolderToWatch = GlobalExchangeFolderIn;

            WhObject wh = new WhObject { fileType = FileType, alternative = AlternativeUnload };
            foreach (MITables table in ImportTables)
            {
                wh.Initialize(table, DocumentTypesList);
                wh.CreateDataTable(StartDate, EndDate);
                WhObject.DataTableLoad.Clear();
                wh.Import();
            }
            ServerMessage = "Import " + DateTime.Now.ToString("yyyy-MM-dd HH:mm");
        }

        // Manual runs once a second after the start, Interval every N minutes, Daily at TimeTo..Data,
        // ExactDateTime once at that minute, Disabled never; a finished schedule has Tag true.
        private Timer NewTimer(StartTypes startType, int interval)
        {
            // Example: Interval with 15 gives 900000 ms, and 0 or less is raised to one minute.
            // Daily and ExactDateTime check once a minute.
            Timer timer = new Timer { Interval = startType == StartTypes.Interval ? Math.Max(1, interval) * 60000 : 60000, Tag = false };
            if (startType == StartTypes.Manual) timer.Interval = 1000;
            timer.Tick += ScheduleTick;
            if (startType != StartTypes.Disabled) timer.Start();
            else timer.Tag = true;
            return timer;
        }

        private void ScheduleTick(object sender, EventArgs e)
        {
            Timer timer = (Timer)sender;
            // Both schedule timers share this handler, and the sender tells which job is due.
            bool send = timer == SendDataTimer;
            StartTypes startType = send ? StartTypeSendData : StartTypeGetData;
            DateTime time = send ? TimeToSendData : TimeToGetData;
            try
            {
                if (deviceBusy) return;
                deviceBusy = true;
                // The timer is stopped so it cannot tick again until the job ends and the next
                // step is decided.
                timer.Stop();

                // The times are compared to the minute as text, which works because these timers
                // tick every 60 seconds.
                bool run = startType == StartTypes.Manual || startType == StartTypes.Interval ||
                           (startType == StartTypes.Daily && DateTime.Now.ToString("HH:mm") == time.ToString("HH:mm")) ||
                           (startType == StartTypes.ExactDateTime && DateTime.Now.ToString("dd/MM/yyyy HH:mm") == time.ToString("dd/MM/yyyy HH:mm"));
                if (run)
                {
                    if (send) SendData();
                    else GetData();
                }

                // Manual finishes after its one run and ExactDateTime after its run. The other
                // start types restart and keep checking.
                if (startType == StartTypes.Manual || (run && startType == StartTypes.ExactDateTime)) timer.Tag = true;
                else timer.Start();
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                ServerMessage = ex.Message;
                // A failed job stops the whole server, and StopWorking also clears deviceBusy.
                StopWorking();
            }
        }

        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            // Example: with send set to Manual and get set to Disabled, the send runs after one
            // second, and the next watcher tick stops the server.
            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag) StopWorking();
            else ThreadTimer.Start();
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}
