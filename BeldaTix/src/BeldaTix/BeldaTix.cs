/*
 * Exports sales data from the local operations database as an XML payload and, with the FTP
 * interface, uploads it over FTP with explicit TLS through WinSCP. StartWorking prepares the
 * exchange folders, initialises database access and starts three Windows Forms timers: a
 * one-second watchdog, a send timer and a get timer. The modes of the send and get timers decide
 * when work runs and when each timer is marked finished through its Tag. Each send builds a
 * payload from SelectCustomers, SelectGoods and SelectOperations, saves it into the OUT folder and
 * hands it to FTPUpload, which renames uploaded files so they are not sent twice. A configuration
 * row holds a date marker so automatic runs continue from where the previous one stopped, and the
 * deviceBusy flag lets only one timer handler work at a time.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Xml;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using System.Text.RegularExpressions;
using System.Reflection;
using Telbebex.WHProCentralSetup;
using WinSCP;

namespace BeldaTix
{
    /// <summary>
    /// Device server that turns local sales, partners and goods into one XML payload per send. The
    /// send timer drives the work, the get timer only resets the server state, and the watchdog
    /// stops the server once both timers have finished.
    /// </summary>
    public class BeldaTix : DeviceServer
    {
        /// <summary>
        /// Hides the base constant of the same name and is what ToString returns.
        /// </summary>
        public new const string SERVER_TYPE_NAME = "Import/Export ERP Hellenic FTP";
		public const string COMPANY_CODE = "BG10";

        #region Contracts

        private FtpClient ftp; 
        private  Encoding defaultEncoding;

        private string _Customers;
        private string _POAs;
        private string _Orders;

        string matchString;
        double matchValue;

        List<CustomerRecord> customers;
        List<OrderHeaderRecord> orders;
        List<OrderDetailRecord> ordersDetails;
        List<OrderFeedBack> orderFeedBackList;
        List<ArticleRecord> articles;

        List<string> filesList;
        OrderOperation Operation;

        string
            folderToWrite, folderToWatch,
            sequenceNumber;

        List<Client> actualClients;


        /// <summary>
        /// These are Windows Forms timers, so their Tick handlers run on the UI thread. The
        /// Application.DoEvents calls inside the long export loops can let another tick run in the
        /// middle of an export, which is what deviceBusy guards against.
        /// </summary>
        private  Timer
            SendDataTimer,
            GetDataTimer,
            ThreadTimer;

        /// <summary>
        /// Set by whichever timer handler starts working and cleared when it finishes; the other
        /// handler returns at once while it is set. StopWorking also clears it, because a handler
        /// that throws never reaches its own reset line.
        /// </summary>
        private bool deviceBusy;
        /// <summary>
        /// Folder name under the exchange folder; StartWorking creates its IN and OUT subfolders.
        /// </summary>
        private string ArchiveDirectory = "ARCHIVE";

		/// <summary>
		/// Created lazily by CheckFTP and reused across sends while it is open; StopWorking
		/// disposes an open session and sets it to null, so the next start builds a fresh one.
		/// </summary>
		private WinSCP.Session ftpsSession;
        private bool zipIsWorking = false;

		private XmlWriter xmlWriter;

		/// <summary>
		/// Always the OUT folder under the application's own Exchange folder, created at start even
		/// when GlobalExchangeFolder points somewhere else.
		/// </summary>
		private string tempExchangeOutFolder;
        /// <summary>
        /// Reset to zero at the top of StartWorking.
        /// </summary>
        private int ordersCount = 0;
        private int invoicesCount = 0;
        private int despatchCount = 0;
        private int receivingCount = 0;

        /// <summary>
        /// Dates as yyyy-MM-dd text, written by SelectOperations and read back by SendDataToERP in
        /// automatic mode, so SelectOperations must run before they are read.
        /// </summary>
        private string endDate;
        private string startDate;

        /// <summary>
        /// Cache of the configured goods ID column for all goods, loaded on first use by
        /// GetGoodIDFieldvalue and kept for the life of this object.
        /// </summary>
        private DataSet dsIDField = null;
        /// <summary>
        /// Filled together on the first DistributorNo call. SelectCustomers uses the city and
        /// address as fallbacks, so DistributorNo must have run before it.
        /// </summary>
        private string distrNumber = null;
        private string distrCity = null;
        private string distrAddress = null;

        /// <summary>
        /// Cache of the configured ratio column for all goods, loaded on first use by GetRatio.
        /// </summary>
        private DataSet dsRatio = null;
        #endregion

        #region Initialization

        /// <summary>
        /// Sets the base class flags for this server type, limits the supported interfaces to
        /// Directory and FTP, and records the full name of the executing assembly.
        /// </summary>
        public BeldaTix()
        {
            _AutoStart = true;
            _BaudRate = false;
            _Clients = true;
            _DatabasePath = false;
            _DataBits = false;
            _Enabled = true;
            _ExchangeFileIn = false;
            _ExchangeFileOut = false;
            _ExchangeFolderInbox = false;
            _ExchangeFolderOutbox = false;
            _Interface = true;
            _IPAddress = false;
            _IPPort = false;
            _MACAddress = false;
            _MultiDevice = true;
            _Parity = false;
            _Permission = false;
            _PortNumber = false;
            _Prefix = false;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTime = false;
            _StopBit = false;
            _Suffix = false;
            _SupportedInterfaces = false;
            _TerminatorKey = false;
            _UseEnter = false;
            _UseExtraSymbols = false;
            _UsePrefixes = false;
            _UseSuffixes = false;
            _UseTerminatorKey = false;
            _UseDriver = false;
            _ECRSerialNumber = false;
            _Partner = false;
            _Object = false;
            _RecordId = false;
            _StartTypeSendData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GlobalExchangeFolder = true;
            _FTPServerAddress = true;       
            _FTPServerPort = true;
            _GoodsIDField = true; 
            _GoodsGroupList = true;
            _PartnersGroupsList = true;
            _ObjectsGroupsList = true;
            _OnlyTimeToSendData = true;
            _AlternativeUnload = true;

			_BoolOption1 = true;

			_StartDate = true;
            _EndDate = true;
            _UserLogin = true;
            _UserPassword = true;

			_StringOption0 = true;
			_KIDField = true;
			_PartnerIDField = true;

            LicenseRequired = true;
            ExtendedLicenseRequired = true;
            MultiDevice = false;
            SupportedInterfaces = new List<Interfaces>()
                                       {
                                           Interfaces.Directory, Interfaces.FTP
                                       };

            defaultEncoding = Encoding.GetEncoding("utf-8");
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Replaces the labels of three option keys in the translation tables, then registers grid
        /// attributes that decide which extra settings are shown. Visibility is computed from
        /// BoolOption1 and Interface as they stand when this method runs.
        /// </summary>
        public override void Initialize()
        {
			base.Initialize();

			// попълване на имена на полетата за конфигурация
			// -------------------------------------------------

			GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("AlternativeUnload");
			// Only the bg table gets this label. Each key is removed before it is added, so
			// running Initialize more than once does not meet an entry that is already there.
			GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("AlternativeUnload", "Изпращане на трансфер");


			GlobalData.GlobalTranslateManager[this.ToString()].ru.Remove("BoolOption1");
			GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("BoolOption1");
			GlobalData.GlobalTranslateManager[this.ToString()].en.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Remove("BoolOption1");

			GlobalData.GlobalTranslateManager[this.ToString()].ru.Add("BoolOption1", "Автоматический режим");
			GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("BoolOption1", "Автоматичен режим");
			GlobalData.GlobalTranslateManager[this.ToString()].en.Add("BoolOption1", "Automatic mode");
			GlobalData.GlobalTranslateManager[this.ToString()].ro.Add("BoolOption1", "Automatic mode");


			GlobalData.GlobalTranslateManager[this.ToString()].ru.Remove("StringOption0");
			GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("StringOption0");
			GlobalData.GlobalTranslateManager[this.ToString()].en.Remove("StringOption0");
			GlobalData.GlobalTranslateManager[this.ToString()].ro.Remove("StringOption0");
			GlobalData.GlobalTranslateManager[this.ToString()].ru.Add("StringOption0", "Папка организации");
			GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("StringOption0", "Папка за организация");
			GlobalData.GlobalTranslateManager[this.ToString()].en.Add("StringOption0", "Firm folder");
			GlobalData.GlobalTranslateManager[this.ToString()].ro.Add("StringOption0", "Firm folder");


			// скриване и показване  на допълнителни полета според текущите настойки
			// -------------------------------------------------

			JalreTia.PropertyGridExt.PropertyAttributes pa;

			// StartDate and EndDate are hidden in automatic mode because SelectOperations and
			// SendDataToERP then take the dates from the stored marker. The orders 2000 to 2004
			// keep these five entries together in this sequence.
			pa = new JalreTia.PropertyGridExt.PropertyAttributes("StartDate");
			pa.Order = 2000;
			pa.IsBrowsable = !BoolOption1;
			pa.IsReadOnly = false;
			AttributesList.Add(pa);

			pa = new JalreTia.PropertyGridExt.PropertyAttributes("EndDate");
			pa.Order = 2001;
			pa.IsBrowsable = !BoolOption1;
			pa.IsReadOnly = false;
			AttributesList.Add(pa);

			// StringOption0 is the first folder of the remote upload path built in FTPUpload, so
			// it is only shown for the FTP interface.
			pa = new JalreTia.PropertyGridExt.PropertyAttributes("StringOption0");
			pa.Order = 2002;
			pa.IsBrowsable = Interface == Interfaces.FTP;
			pa.IsReadOnly = false;
			AttributesList.Add(pa);

			pa = new JalreTia.PropertyGridExt.PropertyAttributes("AlternativeUnload");
			pa.Order = 2003;
			pa.IsBrowsable = true;
			pa.IsReadOnly = false;
			AttributesList.Add(pa);

			// KIDField names the goods column that GetRatio reads to choose between unit and kilo.
			pa = new JalreTia.PropertyGridExt.PropertyAttributes("KIDField");
			pa.Order = 2004;
			pa.IsBrowsable = true;
			pa.IsReadOnly = false;
			AttributesList.Add(pa);
		}

		/// <summary>
		/// If the server is not already started, prepares the folders, initialises the database and
		/// starts the timers. With the FTP interface the exchange folder is forced to the
		/// application's Exchange folder, so files are staged there before upload. Any exception is
		/// logged and the server is stopped.
		/// </summary>
		public override void StartWorking()
        {
			// The counters are reset on every call, even when the server is already running.
			ordersCount = 0;
			invoicesCount = 0;
			despatchCount = 0;
			receivingCount = 0;
			base.StartWorking();
			try
			{
				if (!Started)
				{
					if (Interface == Interfaces.FTP)
					{
						GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
						if (!System.IO.Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
					}

					// OUT holds the generated XML before and after upload and IN is created for
					// incoming files; the matching ARCHIVE subfolders are created below.
					folderToWrite = GlobalExchangeFolder + "\\OUT";
					folderToWatch = GlobalExchangeFolder + "\\IN";
					tempExchangeOutFolder = GlobalData.AppWorkingFolder + "Exchange\\OUT";

					if (!Directory.Exists(folderToWrite))
						Directory.CreateDirectory(folderToWrite);
					if (!Directory.Exists(folderToWatch))
						Directory.CreateDirectory(folderToWatch);
					if (!Directory.Exists(tempExchangeOutFolder))
						Directory.CreateDirectory(tempExchangeOutFolder);
					if (!System.IO.Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT"))
						System.IO.Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT");
					if (!System.IO.Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN"))
						System.IO.Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN");

					GlobalData.WHProInit(true);

					// Without a database object nothing can be queried, so the method returns
					// before Started is set and before any timer exists.
					if (GlobalData.WHPro == null) return;

					Started = true;
					// ThreadTimerTick reads the Tag of the send and get timers, so both must be
					// created before its first tick is handled.
					ThreadTimer = new Timer { Interval = 1000 };
					ThreadTimer.Tick += ThreadTimerTick;
					ThreadTimer.Start();
					InitializeConnection();
					InitializeGetTimer();
					System.Threading.Thread.Sleep(100);
					InitializeSendTimer();
					Logger.RegisterMessage(this, "Started");

				}
			}
			catch (Exception exc)
			{
				Logger.RegisterMessage(this, exc);
				StopWorking();
			}
			GC.Collect();
        }

        /// <summary>
        /// Acts only while started: it clears Started and deviceBusy, disposes an open FTP session,
        /// then stops and drops all three timers. A session that exists but is not open is kept for
        /// reuse by CheckFTP. Exceptions are logged and not rethrown, so the timer handlers can
        /// call this from their catch blocks.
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

					if (ftpsSession != null && ftpsSession.Opened)
					{
						ftpsSession.Dispose();
						ftpsSession = null;
					}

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
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
            }
            GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }
        #endregion

        #region Timers

        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// In Interval mode the export runs every SendDataInterval minutes, e.g. 5 gives 300000 ms.
        /// Schedule and FixedTime tick every 60000 ms to compare the clock once a minute, and
        /// Operation ticks after 1000 ms for a single run. In UtilityStart mode the timer is never
        /// started and its Tag marks it finished at once.
        /// </summary>
        private void InitializeSendTimer() //формира интервала за изпращане
        {
            SendDataTimer = new Timer
                                {
                                    Interval =
                                                            StartTypeSendData == StartTypes.Interval
                                                                ? SendDataInterval * 60 * 1000
                                                                : 60 * 1000,
                                    Tag = false
                                };
            if (StartTypeSendData == StartTypes.Operation) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (StartTypeSendData != StartTypes.UtilityStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Same scheme as the send timer, driven by StartTypeGetData, GetDataInterval and
        /// TimeToGetData.
        /// </summary>
        private void InitializeGetTimer() //формира интервала за получаване
        {
            GetDataTimer = new Timer
                               {
                                   Interval =
                                       StartTypeGetData == StartTypes.Interval
                                           ? GetDataInterval * 60 * 1000
                                           : 60 * 1000,
                                   Tag = false
                               };
            if (StartTypeGetData == StartTypes.Operation) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.UtilityStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// Runs the export according to StartTypeSendData. A Tag of true marks this timer as
        /// finished, which the watchdog uses to stop the server; the Interval and Schedule modes
        /// never set it. An exception is logged and stops the whole server.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
				deviceBusy = true;
                // The timer is stopped while working so ticks cannot pile up during a long export.
                // The Interval and Schedule cases restart it, and FixedTime does until its minute is reached.
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    case StartTypes.Operation:
						SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Interval:
						SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.Schedule:
                        // Only hour and minute are compared, so with a 60-second tick the export
                        // runs on any tick that falls inside the matching minute of a day, e.g.
                        // TimeToSendData at 18:30 matches a tick at 18:30:40.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                        {
							SendDataToERP();
                        }
                        SendDataTimer.Start();
                        break;
                    case StartTypes.FixedTime:
                        // Date, hour and minute must all match, so this is a one-off run and the
                        // timer stays stopped after it.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                            TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
							SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
				deviceBusy = false;
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
                StopWorking();
            }
        }

        /// <summary>
        /// Mirrors SendDataTimerTick for the get side, using StartTypeGetData and TimeToGetData;
        /// GetDataFromERP only resets the server state.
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
                    case StartTypes.Operation:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Interval:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.Schedule:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                        {
                            GetDataFromERP();
                        }
                        GetDataTimer.Start();
                        break;
                    case StartTypes.FixedTime:
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                            TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else GetDataTimer.Start();
                        break;
                }

                deviceBusy = false;
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
                StopWorking();
            }
        }

        /// <summary>
        /// Watchdog that runs every second. While the minute is 0, 15 or 30 it logs a working
        /// message on each tick, and once the send and get timers both carry a Tag of true it stops
        /// the server instead of restarting itself.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            if (DateTime.Now.Minute == 15 || DateTime.Now.Minute == 30 || DateTime.Now.Minute == 0)
				Logger.RegisterMessage(this, String.Format("{0} - Working", DateTime.Now));
            ThreadTimer.Stop();
            if (((bool) SendDataTimer.Tag && (bool) GetDataTimer.Tag))
            {
                StopWorking();
                return;
            }
            ThreadTimer.Start();
        }

		/// <summary>
		/// Pumps messages and polls zipIsWorking every 10 ms for up to 1000 rounds, about 10
		/// seconds plus the time spent in DoEvents, and returns as soon as the flag is false.
		/// Otherwise it logs a timeout and returns normally, without throwing.
		/// </summary>
		private void WaitForZip()
		{
			for (int i = 0; i < 1000; i++)
			{
				Application.DoEvents();
				System.Threading.Thread.Sleep(10);
                if (!zipIsWorking)
                    return;
			}
			Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
		}

        #endregion

        #region Actions

		/// <summary>
		/// Makes sure WinSCP.exe exists by writing it from the embedded resource, then opens or
		/// reuses the session with passive FTP over explicit TLS and returns whether it is open.
		/// Connection errors, and a port value that Convert.ToInt32 cannot parse, are logged and
		/// give false.
		/// </summary>
		private bool CheckFTP()
		{
			string WinSCPPath = GlobalData.AppWorkingFolder + @"Third Party Drivers\WinSCP\WinSCP.exe";
			if (!File.Exists(WinSCPPath))
			{
				// The folder is created first because File.WriteAllBytes does not create missing
				// directories.
				if (!System.IO.Directory.Exists(GlobalData.AppWorkingFolder + @"Third Party Drivers\WinSCP\")) System.IO.Directory.CreateDirectory(GlobalData.AppWorkingFolder + @"Third Party Drivers\WinSCP\");
				System.IO.File.WriteAllBytes(WinSCPPath, IxtaRo.Properties.Resources.winscp);
			}


			try
			{
				SessionOptions sessionOptions = new SessionOptions
				{
					Protocol = WinSCP.Protocol.Ftp,
					HostName = FTPServerAddress,
					UserName = UserLogin,
					Password = UserPassword,
					PortNumber = Convert.ToInt32(FTPServerPort),
					FtpMode = FtpMode.Passive,
					FtpSecure = FtpSecure.ExplicitTls
				};
				// ExecutablePath and the version check setting are applied only when the session
				// is created. Later calls only reopen a closed session with freshly built options.
				if (ftpsSession == null)
				{
					ftpsSession = new WinSCP.Session();
					ftpsSession.ExecutablePath = WinSCPPath;
					ftpsSession.DisableVersionCheck = true;
				}
				if (!ftpsSession.Opened)
					ftpsSession.Open(sessionOptions);
				Logger.RegisterMessage(this, FTPServerAddress + " connected");
				return ftpsSession.Opened;      
			}
			catch (Exception E)
			{
				Logger.RegisterMessage(this, E.Message);
				return false;
			}
			
		}

		/// <summary>
		/// Uploads every .xml file in the OUT folder to /StringOption0/distributor number/file
		/// name, then renames each one to .old so the *.xml search skips it next time, e.g.
		/// OUT\A_1.xml becomes OUT\A_1.old. With the Directory interface, or when CheckFTP fails,
		/// the files stay in OUT as .xml.
		/// </summary>
		private void FTPUpload()
		{
			// Called even when no upload happens; the number is cached after the first call.
			string nameOfFirma = this.DistributorNo();

			if (Interface == Interfaces.FTP && CheckFTP())
			{
				string[] Files = Directory.GetFiles(folderToWrite, "*.xml"); 

				foreach (string file in Files)
				{
					TransferOptions transferOptions = new TransferOptions();
					transferOptions.TransferMode = TransferMode.Binary;

					TransferOperationResult transferResult;
					// The false argument keeps the local file after upload; it is renamed below
					// instead.
					transferResult = ftpsSession.PutFiles(file, "/" + StringOption0 + "/" + nameOfFirma + "/" + Path.GetFileName(file), false, transferOptions);
					// Check throws when a transfer failed. That leaves this file and the later
					// ones as .xml and sends the exception up to the send timer handler, which
					// stops the server.
					transferResult.Check();

					foreach (TransferEventArgs transfer in transferResult.Transfers)
					{
						Logger.RegisterMessage(this, "Transferred to remote host " + transfer.FileName);
					}
					File.Move(file, file.Substring(0, file.Length - 3) + "old");
				}
			}
		}



        #region SendDataToRemoteServer

        /// <summary>
        /// Builds one payload per run, saves it as WholesalerID_yyyyMMddHHmmss.xml in OUT and calls
        /// FTPUpload, which also picks up any earlier .xml files that were not uploaded. The state
        /// is Sending during the run and Normal afterwards, and the number of transactions is
        /// appended to ServerMessage. Exceptions are not caught here; they reach the timer handler.
        /// </summary>
        private void SendDataToERP()
        {
			ServerActiveState = ServerActiveState.Sending;
			GlobalData.WHProInit(true);

            //Clear temporary records List 
            filesList = new List<string>();

            //==== Fill Payload data type 

            // Main structure = v1.00
            Payload payload = new Payload();
            // Called before the period is built. It also fills the distributor city and address
            // that SelectCustomers uses for partners whose own values are short or empty.
            payload.WholesalerID = DistributorNo();
            payload.StructureVersion = "1";

            // Query data into period and transactions (Sales) - outlets - products
            PayloadPeriod period = new PayloadPeriod
            {
                // дати
                PeriodType = PayloadPeriodPeriodType.Date,
                DateFrom = StartDate.AddDays(1),
                DateTo = EndDate,

                // пълнене от таблиците и сумиране
                Outlets = SelectCustomers(),
                Products = SelectGoods(),
                Sales = SelectOperations()
            };

            //добавка и промяна
			if (BoolOption1)
            {
                // startDate and endDate were written by SelectOperations while the initializer
                // above ran. startDate is the stored marker and endDate is today, so a marker of
                // day D gives DateFrom D+1 and DateTo today.
                period.DateFrom = Convert.ToDateTime(startDate).AddDays(1);
				period.DateTo = Convert.ToDateTime(endDate);
            }

            //странични неща които трябва да направим..
            if (period.DateFrom > period.DateTo) period.DateFrom = period.DateTo;

			//общ обем        
			int totalRecorsCount = 0;
			// Counts detail lines across all transactions, e.g. two transactions with 3 and 2
			// details give "5".
			period.Sales.Transaction.ForEach(item => item.TransactionDetails.ForEach(item0 => totalRecorsCount++));
			period.TotalRecordsCount = totalRecorsCount.ToString("0");

			//count total volume of sended values : transactions detail's quantity
			double totalSales = 0;
			// Sums the detail quantities, rounds the total to three decimals through a string and
			// parses it back with the same current culture, e.g. 1.5 and 2.25 give the decimal
			// 3.750.
			period.Sales.Transaction.ForEach(item => item.TransactionDetails.ForEach(item0 => totalSales += Convert.ToDouble(item0.Quantity)));
			period.TotalVolume = Convert.ToDecimal(totalSales.ToString("0.000"));

			payload.Period.Add(period);

            // Save XML toж files 
            string filePath = Path.Combine(folderToWrite, payload.WholesalerID + "_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml");
            Logger.RegisterMessage(this, "SaveToFile=>" + filePath);
            payload.SaveToFile(filePath);
            filesList.Add(filePath);

            // Finish
			FTPUpload();
			ServerActiveState = ServerActiveState.Normal;
			// This counts transactions, which SelectOperations forms by grouping rows by Acct and
			// OperType, not individual operation rows.
			ServerMessage += string.Format("\r\nПродажби {0}", period.Sales.Transaction.Count);
        }

        /// <summary>
        /// Reads operations for goods in the selected groups, with the selected operation types,
        /// for objects in the selected groups. Consecutive rows with the same Acct and OperType
        /// become one transaction, with quantities summed per product. In automatic mode the range
        /// runs from the stored marker, exclusive, to today, inclusive; otherwise it is StartDate
        /// to EndDate, both inclusive. Any exception is logged, and the transactions completed so
        /// far are returned without updating the marker.
        /// </summary>
        PayloadPeriodSales SelectOperations()
        {
            PayloadPeriodSales periodSales = new PayloadPeriodSales();
            periodSales.TransactionType = PayloadPeriodSalesTransactionType.Sales;

            // -------------------------------------------------------------------------------
            string pGroups = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
            // Both default to today. startDate is then replaced from the marker, and endDate stays
            // today only in automatic mode.
            endDate = DateTime.Now.ToString("yyyy-MM-dd");
            startDate = DateTime.Now.ToString("yyyy-MM-dd");
            // -------------------------------------------------------------------------------
            string g1 = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
            // The group lists have their first and last characters stripped, e.g. ",3,5," becomes
            // "3,5", so they can sit inside an SQL IN list.
            string pGroupss = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
            // ---------------------------------------
            string opts = "2";
            // По желание на клиента добавяме TranzitIn и TranzitOut артикулите
            if (AlternativeUnload) opts = "2, 8, 16";
            // ---------------------------------------
            string AllObjects = ObjectsGroupsIDList;


            try
            {
                //тук се взима от оперативната база данни
                object obj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Value FROM Configuration WHERE [Key] = 'UCHellenic'");
                // With no 'UCHellenic' marker, the first run starts at the earliest OperType 2
                // date. It then stores yesterday's date as the marker. Later runs start from the
                // stored marker.
                if (obj == null)
                {
                    obj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Min(Date) FROM operations WHERE OperType = 2");

					// A null result falls back to the current time.
					if (obj == null) obj = DateTime.Now;
                    startDate = Convert.ToDateTime(obj).ToString("yyyy-MM-dd") ;
					GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO Configuration ([Key], [Value], [UserID]) VALUES ('UCHellenic','" + DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd") + "', 1)");
                }
                else
                {
                        startDate = Convert.ToDateTime(obj).ToString("yyyy-MM-dd");
                }



                DataSet data;
                if (BoolOption1)
                {
					// The object list is wrapped as 0 ... 0, so ",3,5," becomes IN (0,3,5,0). The
					// strict > on startDate leaves out the marker day itself.
					data = GlobalData.WHPro.dbApp.ExecuteDataset(
						"SELECT DISTINCT [ID], [OperType], [Acct], [PartnerID], [UserRealTime], [Date], [Note], [GoodID], [Qtty], [ObjectID], [PriceOut] " +
						"FROM operations " +
						"WHERE [GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + g1 + "))) " +
						"AND [OperType] IN (" + opts + ") " +
						"AND operations.[Date] > '" + startDate + "' " +
						"AND operations.[Date] <='" + endDate + "'" +
						"AND operations.ObjectID IN (SELECT Id FROM Objects WHERE GroupID IN (0" + AllObjects + "0)) " +
						"ORDER BY operations.[Date], operations.Acct", "operations");
                }
                else
                {
                    // endDate takes EndDate here, while the query uses StartDate and EndDate
                    // directly, with BETWEEN including both ends.
                    endDate = EndDate.ToString("yyyy-MM-dd");
					data = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT [ID], [OperType], [Acct], [PartnerID], [UserRealTime], [Date], [Note], [GoodID], [Qtty], [ObjectID], [PriceOut] " +
						"FROM operations " +
						"WHERE [GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + g1 + "))) " +
						"AND [OperType] IN (" + opts + ") " +
						"AND operations.[Date] BETWEEN '" + StartDate.ToString("yyyy-MM-dd") + "' AND '" + EndDate.ToString("yyyy-MM-dd") + "' " +
						"AND operations.ObjectID IN (SELECT Id FROM Objects WHERE GroupID IN (0" + AllObjects + "0)) " +
						"ORDER BY operations.[Date], operations.[Acct]", "operations");
                }

                // An empty result returns before the marker update at the end of the try block, so
                // the marker stays where it was.
                if (data.Tables[0].Rows.Count < 1) return periodSales;


                PayloadPeriodSalesTransaction currentDayTransaction = null;

                int
                    tmpOperType = 0,
                    tmpAcct = 0, iOperType = 0, iAcct = 0;

                foreach (DataRow row in data.Tables[0].Rows)
                {
                    Application.DoEvents();
					// Looked up for every row but used only when the row's OperType is 8. The
					// outlet is then the code of the object on the OperType 7 operation with the
					// same Acct.
					object objID = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ObjectID FROM Operations WHERE Acct = " + row["Acct"].ToString() + " AND OperType = 7");
                    // new period when Acct and OperType changing!
                    iOperType = Convert.ToInt32(row["OperType"]);
                    iAcct = Convert.ToInt32(row["Acct"]);
                    // Rows are ordered by Date and then Acct, so the rows of one document arrive
                    // together. A change of Acct or OperType closes the current transaction and
                    // opens a new one, e.g. Acct 10, 10, 11 gives two transactions.
                    if (tmpAcct != iAcct || tmpOperType != iOperType || currentDayTransaction == null)
                    {
                        if (currentDayTransaction != null) periodSales.Transaction.Add(currentDayTransaction);

                        currentDayTransaction = new PayloadPeriodSalesTransaction();

                        tmpOperType = Convert.ToInt32(row["OperType"]);
                        tmpAcct = Convert.ToInt32(row["Acct"]);
                    }

					// These header fields are overwritten by every row of the transaction, so the
					// last row's outlet, date, Acct and note decide them.
					currentDayTransaction.OutletNumber = Convert.ToInt32(row["OperType"]) != 8 ? GetCustomerCode(row["PartnerID"].ToString()) : GetObjectCode(objID.ToString());

                    string text = row["Note"].ToString();
                    string oID = null;
                    // Only notes containing "Electronic Order" get an order number; for all other
                    // notes it stays null.
                    if (text.Contains("Electronic Order")) oID = FilterOrderID(text);

                    currentDayTransaction.DeliveryDateSpecified = true; 
                    currentDayTransaction.DeliveryDate = Convert.ToDateTime(row["Date"].ToString()); 
                    currentDayTransaction.InvoiceNumber = row["Acct"].ToString();
					currentDayTransaction.OrderNumberEvdevik = oID;

                    if (currentDayTransaction.TransactionDetails == null)
                        currentDayTransaction.TransactionDetails = new List<PayloadPeriodSalesTransactionTransactionDetails>();


					// Product numbers come from the cached goods ID column. Goods missing from the
					// cache map to "0", so several such goods in one transaction merge into a
					// single detail line.
					string tmpProductNumber = GetGoodIDFieldvalue(Convert.ToInt32(row["GoodID"]));

					decimal quantity = Convert.ToDecimal(row["Qtty"].ToString()); // Общата наличност в брой бройки 

					//search if there is any transaction with the searched code 

					PayloadPeriodSalesTransactionTransactionDetails item = currentDayTransaction.TransactionDetails.Find(s => s.ProductNumber == tmpProductNumber);
					
					// A repeated product adds to the existing detail, e.g. quantities 2 and 3 give
					// 5. The item is removed and added back, so it moves to the end of the list.
					if (item == null)
					{
						currentDayTransaction.TransactionDetails.Add(new PayloadPeriodSalesTransactionTransactionDetails
						{
							ProductNumber = tmpProductNumber,
							Quantity = quantity
						});
					}
					else
					{
						currentDayTransaction.TransactionDetails.Remove(item);
						item.Quantity += quantity;
						currentDayTransaction.TransactionDetails.Add(item);
					}
				}
                // Adds the last open transaction; the loop adds a transaction only when the next
                // one starts.
                if (currentDayTransaction != null) periodSales.Transaction.Add(currentDayTransaction);
                // In automatic mode the marker is advanced to the day before endDate, which is
                // today, once the rows above have been read without error. The next run then
                // begins with today, so sales booked later today are sent too.
                if (BoolOption1) GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE Configuration SET [Value] = '" + Convert.ToDateTime(endDate).AddDays(-1).ToString("yyyy-MM-dd") + "' WHERE [Key] = 'UCHellenic'");
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            return periodSales;
        }

        /// <summary>
        /// Lists the goods in the selected groups whose Deleted value is not -1. The product number
        /// comes from the configured ID column and the unit from GetRatio.
        /// </summary>
        List<PayloadPeriodProductEntry> SelectGoods()
        {
            List<PayloadPeriodProductEntry> dataList = new List<PayloadPeriodProductEntry>();

            string strG = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
            DataSet data = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ID, Code, Name, Ratio FROM Goods WHERE GroupID IN (" + strG + ") AND Goods.Deleted<>-1", "operations");

            if (data.Tables[0].Rows.Count < 1) return dataList;

            foreach (DataRow row in data.Tables[0].Rows)
            {
                Application.DoEvents();

                PayloadPeriodProductEntry ppp = new PayloadPeriodProductEntry();
                ppp.ProductNumber = GetGoodIDFieldvalue(Convert.ToInt32(row["ID"]));
                ppp.ProductName = row["Name"].ToString();
                double ratio = GetRatio(row["ID"].ToString());

                // A ratio of 1 or more gives Unit and a ratio below 1 gives Kilo, e.g. 0.5 gives
                // Kilo. A missing or non-numeric ratio defaults to 1, so it gives Unit.
                ppp.UnitOfQuantity = ratio >= 1 ? PayloadPeriodProductEntryUnitOfQuantity.Unit : PayloadPeriodProductEntryUnitOfQuantity.Kilo;

                dataList.Add(ppp);
            }
            return dataList;
        }

        /// <summary>
        /// Builds one outlet entry per partner in the selected groups whose Deleted value is not
        /// -1, with identical DeliverTo and BillTo data. Partners whose configured ID field is
        /// blank are left out.
        /// </summary>
        PayloadPeriodOutlets SelectCustomers()
        {
            PayloadPeriodOutlets periodOutlets = new PayloadPeriodOutlets();

            string pGroups = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
			DataSet data = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ID, Code, Company, Bulstat, City, Address, Phone, MOL " +
				" FROM partners " +
				"WHERE GroupID IN (" + pGroups + ") AND partners.Deleted<>-1",
				"partners");

            if (data.Tables[0].Rows.Count < 1) return periodOutlets;

            foreach (DataRow row in data.Tables[0].Rows)
            {
                Application.DoEvents();

                PayloadPeriodOutletsOutletEntry outletEntry = new PayloadPeriodOutletsOutletEntry();
                outletEntry.DeliverTo = new PayloadPeriodOutletsOutletEntryDeliverTo();
                outletEntry.BillTo = new PayloadPeriodOutletsOutletEntryBillTo();

                // GetCustomerCode reads the partner again by ID to get the configured ID column.
                // This call is outside the try below, so a failure here is not caught inside this
                // method.
                outletEntry.DeliverTo.OutletNumber = GetCustomerCode(row["ID"].ToString());
                try
                {
                    // A code of only whitespace counts as blank; an error in this check is logged
                    // and the partner is skipped.
                    if (string.IsNullOrEmpty(outletEntry.DeliverTo.OutletNumber.Trim()))
                    {
                        continue;
                    }

                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, ex);
                    continue;
                }

                outletEntry.DeliverTo.Name1 = row["Company"].ToString();
                try
                {
                    // The postal code is fixed at "1000" for every outlet.
                    outletEntry.DeliverTo.PostalCode = "1000";
                    outletEntry.DeliverTo.City = row["City"].ToString();
                }
                catch (Exception)
                {
                    outletEntry.DeliverTo.PostalCode = "1000";
                    outletEntry.DeliverTo.City = row["City"].ToString();
                }
                // Values of two characters or fewer, e.g. "Sf", are replaced by the distributor's
                // city loaded by DistributorNo. The address line below follows the same rule.
                if (string.IsNullOrEmpty(outletEntry.DeliverTo.City) || outletEntry.DeliverTo.City.Length <= 2) outletEntry.DeliverTo.City = distrCity;
                outletEntry.DeliverTo.VatNumber = row["Bulstat"].ToString();             
                outletEntry.DeliverTo.Address1 = row["Address"].ToString();
                if (string.IsNullOrEmpty(outletEntry.DeliverTo.Address1) || outletEntry.DeliverTo.Address1.Length <= 2) outletEntry.DeliverTo.Address1 = distrAddress;
                outletEntry.DeliverTo.Telephone1 = row["Phone"].ToString();
                outletEntry.DeliverTo.ContactPerson = row["MOL"].ToString();         
                // BillTo copies every DeliverTo field.
                outletEntry.BillTo.OutletNumber = outletEntry.DeliverTo.OutletNumber;
                outletEntry.BillTo.Name1 = outletEntry.DeliverTo.Name1;
                outletEntry.BillTo.PostalCode = outletEntry.DeliverTo.PostalCode;
                outletEntry.BillTo.City = outletEntry.DeliverTo.City;
                outletEntry.BillTo.VatNumber = outletEntry.DeliverTo.VatNumber;
                outletEntry.BillTo.Address1 = outletEntry.DeliverTo.Address1;
                outletEntry.BillTo.Telephone1 = outletEntry.DeliverTo.Telephone1;
                outletEntry.BillTo.ContactPerson = outletEntry.DeliverTo.ContactPerson;
                periodOutlets.OutletEntry.Add(outletEntry);
            }
            return periodOutlets;
        }


        #endregion


		/// <summary>
		/// Returns the partner column named by PartnerIDField for the given ID, as text. A missing
		/// partner makes Rows[0] throw IndexOutOfRangeException.
		/// </summary>
		private string GetCustomerCode(string ID)
		{
			DataSet data = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + PartnerIDField.ToString() + " AS IDField FROM partners WHERE ID = " + ID, "partners");
			return data.Tables[0].Rows[0]["IDField"].ToString();
		}

        /// <summary>
        /// Returns the Code column of the object with this ID; like GetCustomerCode, it throws when
        /// no row matches.
        /// </summary>
        private string GetObjectCode(string ID)
        {
            DataSet data = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS IDField FROM objects WHERE ID = " + ID, "objects");
            return data.Tables[0].Rows[0]["IDField"].ToString();
        }

        /// <summary>
        /// Returns the goods column named by GoodsIDField for one ID, querying the database on
        /// every call instead of using the dsIDField cache.
        /// </summary>
        private string GetGoodCode(string ID)
        {
			DataSet data = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " AS Code FROM goods WHERE ID = " + ID, "goods");
			return data.Tables[0].Rows[0]["Code"].ToString();
        }

		/// <summary>
		/// Връща полето в което се пази кода според настойките на потребителя
		/// </summary>
		/// <param name="id">ID на артикула който се търси</param>
		/// <returns>ID на полето което се търси</returns>
		private string GetGoodIDFieldvalue(int id)
		{
			// An empty goods table, or a goods ID that is absent from it, yields "0".
			string result = "0";
			// The first call loads the configured column for all goods into dsIDField. Later calls
			// filter that cached table, so goods changed afterwards are not seen by this object.
			if (dsIDField == null) dsIDField = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " AS ItemID, ID FROM goods", "goods");
			if (dsIDField.Tables[0].Rows.Count > 0)
			{
				DataRow[] rows = dsIDField.Tables[0].Select("ID = " + id.ToString("0"));
				if (rows.Length == 0) return result;

				result = rows[0]["ItemID"].ToString();
			}
			return result;
			
		}

        /// <summary>
        /// Reads nothing; it only returns the server state to Normal, which lets the get timer
        /// finish its schedule.
        /// </summary>
        private void GetDataFromERP()
        {
			ServerActiveState = ServerActiveState.Normal;
        }

		/// <summary>
		/// Returns the cached distributor number. On the first call it loads it from the
		/// registration row whose Company equals ToString(), or from a row marked IsDefault = -1 if
		/// none matches. The first matching row is used, and when neither query returns a row,
		/// Rows[0] throws. The city and address from the same row are cached as well.
		/// </summary>
		private string DistributorNo()
		{
			if (string.IsNullOrEmpty(distrNumber))
			{
				DataSet registration = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code, City, Address FROM registration WHERE Company = '" + ToString() + "'", "registration");
				if (registration.Tables[0].Rows.Count < 1)
				{
					registration = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code, City, Address FROM registration WHERE IsDefault = -1 ", "registration");
				}
				distrNumber = GetMyID(registration.Tables[0].Rows[0]["Wanted"], registration.Tables[0].Rows[0]["Code"]);
				distrCity = registration.Tables[0].Rows[0]["City"].ToString();
				distrAddress = registration.Tables[0].Rows[0]["Address"].ToString();
			}
			return distrNumber;
		}

        private string GetMyID(object id, object code)
        {
            if (code != null && !string.IsNullOrEmpty(code.ToString().Trim()))
                return code.ToString().Trim();
            else
                return "I" + id.ToString();
        }
        #endregion

        /// <summary>
        /// Looks up the goods column named by KIDField for this ID in a table cached on the first
        /// call. Returns 1 when the table is empty, the ID is absent or the value cannot be
        /// converted to double.
        /// </summary>
        double GetRatio(string id)
        {
            double result = 1;
            if (dsRatio == null) dsRatio = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + KIDField.ToString() + " AS ItemID, ID FROM goods", "goods");
            if (dsRatio.Tables[0].Rows.Count > 0)
            {
                DataRow[] rows = dsRatio.Tables[0].Select("ID = " + id);
                if (rows.Length == 0) return result;

                try
                {
                    result = Convert.ToDouble(rows[0]["ItemID"]);
                }
                catch { }
            }
            return result;

        }

        /// <summary>
        /// Takes the 11 characters after "Electronic Order ", which is 17 characters long, and
        /// returns the first run of two or more digits, optionally followed by a dot and more
        /// digits. The padding of "a" characters keeps Substring within bounds near the end of the
        /// note. E.g. "Electronic Order 12345 x" gives "12345 xaaaa" and then "12345"; a single
        /// digit such as "7" gives an empty string.
        /// </summary>
        private string FilterOrderID(string text)
        {
            string tmp = text + "aaaaaaaaaaaaaaaaaaaaaaaaaaaa";
            tmp = tmp.Substring(tmp.IndexOf("Electronic Order ") + 17, 11);
            
            string input = tmp;
            Match m = Regex.Match(input, @"[0-9][0-9]+(?:\.[0-9]*)?");
            if (m.Success) tmp = m.Value; else { tmp = ""; }

            return tmp;
        }

		/// <summary>
		/// Initialize uses this name as the translation key, and DistributorNo matches it against
		/// registration.Company.
		/// </summary>
		public override string ToString()
		{
			return SERVER_TYPE_NAME;
		}

        #region StructureDefinition
        
        /// <summary>
        /// Record of article attributes, each held as a string with no conversion.
        /// </summary>
        struct ArticleRecord
        {
            public string WS_ART_NUM;
            public string WS_ART_NAME;
            public string DESCRIPTION;
            public string REMARKS;
            public string AUXILIARY_KEY;
            public string PLANT_CODE;
            public string ORIGIN;
            public string COMBINATION;
            public string PURCHASE_ACCOUNT_G;
            public string SALES_ACCOUNT_G;
            public string PURCHASE_ACCOUNT_A;
            public string SALES_ACCOUNT_A;
            public string UNIT_QTY_A_CODE;
            public string UNIT_QTY_A_DESC;
            public string UNIT_QTY_A_TARIC;
            public string UNIT_QTY_B_CODE;
            public string UNIT_QTY_B_DESC;
            public string UNIT_QTY_B_TARIC;
            public string QTY_RELATIONSHIP;
            public string DIV_QTY_RELATIONSHIP;
            public string QTY_PACK_A;
            public string QTY_PACK_B;
            public string QTY_A_WEIGHT;
            public string QTY_B_WEIGHT;
            public string LAST_TARIC;
            public string MAX_DISCOUNT_PERC;
            public string ACCOUNT_CHR_CODE;
            public string ACCOUNT_CHR_DESC;
            public string PROPOSED_INV_VAL;
            public string WEIGTH_PER_UNIT;
        }

        /// <summary>
        /// Record of customer attributes as strings; the second group holds sales profile fields.
        /// </summary>
        struct CustomerRecord
        {
            public string WS_OUTLET_NUMBER;
            public string SDO_NAME;
            public string SDO_VAT_NUMBER;
            public string SDO_TAX_OFFICE;
            public string SDO_CONTACT_PERSON;
            public string SDO_MESSAGE;
            public string SDO_ADDRESS1;
            public string SDO_ADDRESS2;
            public string SDO_POSTCODE;
            public string SDO_CITY;
            public string SDO_DEL_ADDRESS1;
            public string SDO_DEL_ADDRESS2;
            public string SDO_DEL_POSTCODE;
            public string SDO_DEL_CITY;
            public string SDO_PHONE1;
            public string SDO_PHONE2;
            public string SDO_FAX;
            public string SDO_MARKET_TYPE;
            public string SDO_GROUP_MARKET_TYPE;
            public string SDO_COUNTRY;
            public string SDO_CURRENCY;
            public string SDO_DEL_TYPE;
            public string SDO_FPA;
            public string SDO_PUBLICSERVICE;
            public string SDO_PERMISSION;
            public string SDO_SUPPRESION_CODE;
            public string SDO_EMAIL;
            public string SDO_TRADE_CHANNEL;

            // SALES PROFILE
            public string ACCOUNT; //pelatis apo tin kartella sto megliki
            public string PROFESSION_CODE; //er code epaggelmatia
            public string PROFESSION_DESC;//er description epaggelmatia
            public string LAST_CHARGE; //grammnata[periodos]
            public string STATISTIC_CODE; //statistkos kodikos
            public string OTHER_COSTUMER; //3nwn pelatis
            public string TARIC_CODE; //tariki
            public string MYF_PROFESSION;//dimosio salgeio ime
            public string AUXILIARY_KEY;
        }

        /// <summary>
        /// Order line keyed by OrderID and SubID, with the quantities kept as text.
        /// </summary>
        struct OrderDetailRecord
        {
            public string OrderID;
            public string SubID;
            public string FirstMeasureQtty;
            public string SecondMeasureQtty;
            public string FreeCaseQtty;
            public string HostArticulNumber;
            public string CustomerArticulNumber;
        }
        /// <summary>
        /// Feedback line for one document, with quantities, value and dates kept as text.
        /// </summary>
        struct OrderFeedBack
        {
            public string WS_OUTLET;
            public string DOCUMENT_NUMBER;
            public string DOCUMENT_SEQUENCE;
            public string DOCUMENT_TYPE;
            public string MOVEMENT_CODE;
            public string MOV_DESC;
            public string TRANSACTION_DATE;
            public string EXTRACTION_DATE;
            public string DELIVERY_DATE;
            public string WS_TRA_NUM;
            public string QUANTITY;
            public string VALUE;
            public string FREE_CASE;
            public string ORDER_NUMBER;
            public string FLAG;

        }
        /// <summary>
        /// Order header keyed by ID and SubID, with the delivery date and customer ID kept as text.
        /// </summary>
        struct OrderHeaderRecord
        {
            public string ID;
            public string SubID;
            public string CompanyCode;
            public string DepotID;
            public string DeliveryDate;
            public string CustomerID;
        }

        #endregion

    }
}
