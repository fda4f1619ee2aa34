/*
 * Runs a device server that, once started, drives two scheduled jobs (sending and getting data)
 * from Windows Forms timers, plus a one-second watchdog timer. Each schedule timer stops itself
 * while its job runs and then either restarts or sets its Tag to true to mark that it is finished.
 * The watchdog stops the whole server once both Tags are true. A shared deviceBusy flag keeps one
 * job's tick from running while the other is still inside its work. Helper methods write an item
 * line to a CSV file in a common data folder and run an external uploader, waiting until it exits.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading;
using System.Reflection;
using System.Data.SqlClient;
using JalreTia;
using System.Text;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using JalreTia.Managers;
using JalreTia.PropertyGridExt;

using DeviceManager;

using Timer = System.Windows.Forms.Timer;
using PropertyAttributes = JalreTia.PropertyGridExt.PropertyAttributes;


namespace ScalesModule
{
    public partial class ScalesModule : DeviceServer
    {
        // основные стандартные константы в которых обязательно указывать настоящие данные
        public const string SERVER_TYPE_NAME = "Device Manager Scales";

        #region Поля

        Timer SendDataTimer;
        Timer GetDataTimer;
        Timer ThreadTimer;
        /// <summary>
        /// Shared by both tick handlers. Timer ticks run on the UI thread, so this guards against
        /// re-entry while a job pumps messages (as ScaleItemPrograming does with DoEvents), not
        /// against other threads. A tick that finds it set returns without stopping its timer, so
        /// it tries again on the next interval.
        /// </summary>
        bool deviceBusy = false;

        FPDeviceItem selectedDevice;
        private FPMain _fpMain;

        string dmPath;


        #endregion

        #region Свойства
        #endregion

        #region Общие методы для любого класса

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        public ScalesModule()
            : base()
        {
            // Switches on the base-class flags named after each property.
            this._AutoStart = true; this._Enabled = true;
            this._Object = true; this._Interface = true;
            this._ServerId = true; this._ServerName = true;
            this._ServerType = true;
            this._Started = true; this._StartTypeSendData = true;
            this._TimeToSendData = true; this._SendDataInterval = true;
            this._GoodsGroupList = true;
            this._OnlyTimeToSendData = true; this._DriverID = true;
            this._PortNumber = true;      this._BaudRate = true;
            this._DataBits = true;        this._Parity = true;
            this._StopBit = true;         this._Interface = true;  
            this._SupportedInterfaces = true;
            this._IPAddress = true;       this._IPPort = true;

            this._GoodsIDField = true;   this._BoolOption0 = true;
            this.LicenseRequired = true;
            this._MIPrice = true;

            List<Interfaces> ints = new List<Interfaces>();
            ints.Add(Interfaces.Ethernet);
            ints.Add(Interfaces.RS232);
            ints.Add(Interfaces.USB);
            this.SupportedInterfaces = ints;

            
            Encoding dos866 = Encoding.GetEncoding(866);

            // Stores the full assembly display name, not just the version number.
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        public override void Initialize()
        {
            InitDriverInterface();

            // Each key is removed and then added in all four languages, so the text set here
            // replaces any earlier entry; the ro entry gets the English text.
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Add("GoodsIDField", "Дополнительное описание");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("GoodsIDField", "Допълнително описание");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Add("GoodsIDField", "Additional description");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Add("GoodsIDField", "Additional description");

            GlobalData.GlobalTranslateManager[this.ToString()].ru.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Add("BoolOption0", "Использовать дополнительное описание");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("BoolOption0", "Използване допълнително описание");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Add("BoolOption0", "Use additional description");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Add("BoolOption0", "Use additional description");

            PropertyAttributes attr = new PropertyAttributes("GoodsIDField");
            attr.Order = 1000;
            // Whether GoodsIDField is shown is read from BoolOption0 only once, here, when
            // Initialize runs.
            attr.IsBrowsable = this.BoolOption0;
            attr.IsReadOnly = false;

            AttributesList.Add(attr);
        }

        public override void Init()
        {
            base.Init();
        }
        #endregion

        #region Переопределенные методы базового класса
        //1. start / stop of the device handling
        public override void StartWorking()
        {
            try
            {
                // Started guards against a second start. If WHPro is still null after init, the
                // method returns with Started left false, so a later call can try again.
                if (!this.Started)
                {
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null)
                        return;
                    this.Started = true;

                    this.ServerActiveState = ServerActiveState.Processing;
                    // Lets the UI process pending messages, such as the new Processing state,
                    // before the timers are set up.
                    Application.DoEvents();
                    
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    InitializeConnection();

                    InitializeGetTimer();
                    // The get timer starts 100 ms before the send timer, so with equal intervals
                    // their ticks are offset.
                    Thread.Sleep(100);
                    InitializeSendTimer();

                    JalreTia.Managers.Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            System.GC.Collect();
        }
        public override void StopWorking()
        {
            try
            {
                if (this.Started == true)
                {
                    // Clearing Started first makes repeated calls do nothing. That includes calls
                    // from a tick handler's catch block after the server has already stopped.
                    this.Started = false;

                    base.StopWorking();

                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();

                    // The timers are dropped here, and StartWorking builds new ones on the next
                    // start.
                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;

                    this.Started = false;

                    JalreTia.Managers.Logger.RegisterMessage(this, "Stopped");
                }
            }

            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }

            GC.Collect();
        }

        void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }
        void InitializeSendTimer()
        {
            SendDataTimer = new Timer();
            // For example, EveryTime with SendDataInterval 5 gives 5 * 60000 = 300000 ms. Time and
            // DateAndTime poll once a minute, and Now overrides this to 1000 ms, so it runs about
            // a second after start.
            SendDataTimer.Interval = this.StartTypeSendData == StartTypes.EveryTime ? this.SendDataInterval * 60000 : 1 * 60 * 1000;
            SendDataTimer.Tag = false;

            if (this.StartTypeSendData == StartTypes.Now) SendDataTimer.Interval = 1000;

            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);

            // Select never starts the timer. Its Tag is set to true at once, so the watchdog
            // counts this schedule as already finished.
            if (this.StartTypeSendData != StartTypes.Select)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }
        void InitializeGetTimer()
        {
            GetDataTimer = new Timer();
            // Same interval rules as the send timer, driven by the get settings: GetDataInterval
            // minutes for EveryTime, one minute otherwise, 1000 ms for Now.
            GetDataTimer.Interval = this.StartTypeGetData == StartTypes.EveryTime ? this.GetDataInterval * 60000 : 1 * 60 * 1000;
            GetDataTimer.Tag = false;

            if (this.StartTypeGetData == StartTypes.Now) GetDataTimer.Interval = 1000;

            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);

            if (this.StartTypeGetData != StartTypes.Select)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)
                    return;

                deviceBusy = true;
                // The timer is stopped while the job runs so ticks cannot pile up. Each branch
                // decides whether to restart it.
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    case StartTypes.Now:
                        SendDataToERP();
                        // Now is a single run. Leaving the timer stopped and setting Tag to true
                        // hands the shutdown decision to the watchdog.
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.EveryTime:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.Time:
                        // Compares only hour and minute, so with the one-minute poll the job runs
                        // at most about once in the matching minute on each day. Tag never becomes
                        // true in this mode, so the watchdog never stops the server.
                        if (DateTime.Now.ToString("HH:mm") == this.TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // One-shot schedule. Tag is set to true only when the date and minute match.
                    // Until then the timer is restarted, and after that run it is not.
                    case StartTypes.DateAndTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == this.TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }
                // The flag is cleared on the normal path, and also after an exception, before
                // StopWorking discards the timers.
                deviceBusy = false;

            }
            catch (Exception ex)
            {

                deviceBusy = false;
                Logger.RegisterMessage(this, ex);
                this.StopWorking();
            }
        }
        void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)
                    return;

                deviceBusy = true;

                // Mirrors SendDataTimerTick: the same four scheduling cases, using the get
                // settings and GetDataTimer.Tag.
                GetDataTimer.Stop();
                switch (StartTypeGetData)
                {
                    case StartTypes.Now:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.EveryTime:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.Time:
                        if (DateTime.Now.ToString("HH:mm") == this.TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.DateAndTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == this.TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            // Marks the get schedule as finished for the watchdog. The timer is
                            // not restarted after this run.
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                }
                deviceBusy = false;
                                
            }
            catch (Exception ex)
            {

                // Cleared before StopWorking, just as in the send handler.
                deviceBusy = false;
                Logger.RegisterMessage(this, ex);
                this.StopWorking();
            }
        }
        void ThreadTimerTick(object sender, EventArgs e)
        {
            // The watchdog stops itself before checking, so a stop inside this tick needs no extra
            // handling. Otherwise it restarts for the next second.
            ThreadTimer.Stop();
            // The casts rely on both Tags having been given bool values in InitializeGetTimer and
            // InitializeSendTimer.
            if (((bool)SendDataTimer.Tag == true) && ((bool)GetDataTimer.Tag == true))
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }


        private string DMPath()
        {
            // The path is built once and cached. The directory check still runs on every call, so
            // a folder removed later is created again.
            if (string.IsNullOrEmpty(dmPath))
            {
                string mi_path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Telbebex");

                dmPath = Path.Combine(mi_path, "Device Test Tool");
            }

            if (!Directory.Exists(dmPath))
                Directory.CreateDirectory(dmPath);

            return dmPath;
        }

        private void FileItemPrograming(string code, string name, int qtty, double price, string barcode, string description)
        {
            string path = Path.Combine(DMPath(), "items.csv");

            // CreateText overwrites the file, so it holds only the last item written. For example,
            // code 12, name Apple, qtty 2, price 1.5 gives "12;Apple;2.000;1.50;" followed by the
            // barcode, a semicolon, the description and a trailing semicolon. The decimal
            // separator follows the current culture.
            using (TextWriter fileItem = File.CreateText(path))
            {
                fileItem.WriteLine(string.Format("{0};{1};{2:f3};{3:f2};{4};{5};",
                code, name, qtty, price, barcode, description));
                fileItem.Flush();
                fileItem.Close();
            }

        }

        private void ScaleItemPrograming()
        {
            // The Warning state is set before the uploader runs and is not reset by this method.
            ServerActiveState = JalreTia.ServerActiveState.Warning;
            string filename = Path.Combine(DMPath(), "ScaleUploader.exe");

            Process processScale;

            Process process = new Process();
            process.StartInfo.FileName = filename;
            // The uploader receives the server name as its only argument and runs without a
            // window.
            process.StartInfo.Arguments = this.ServerName;
            process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            process.StartInfo.CreateNoWindow = true;
            processScale = process;

            processScale.Start();
            // Blocks until the uploader exits, polling every 100 ms. DoEvents keeps the UI and the
            // Windows Forms timers responding meanwhile, which is why deviceBusy is needed.
            while (!processScale.HasExited)
            {
                Application.DoEvents();
                Thread.Sleep(100);
            }
        }

        private void GetDataFromERP()
        {
        }

        #endregion
    }
}
