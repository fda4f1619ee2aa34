/*
 * Exchanges data between the WHPro database and an ERP through XML files in the IN and OUT
 * subfolders of GlobalExchangeFolder, driven by three WinForms timers that StartWorking creates.
 * The send side writes PRODUCTS, CUSTOMERS and SALES files from goods, partners and sales
 * operations, then marks each exported operation's note so it is not sent again. The get side
 * reads order XML files from IN, turns each ORDER and its DETAIL entries into an order operation,
 * then zips the folder into ARCHIVE and deletes the imported files. The deviceBusy flag keeps the
 * two sides from overlapping, and the timers' Tag values tell the watchdog when both one-shot
 * schedules are done so it can stop the server. SFTP helpers download and upload files over one
 * reused connection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using JalreTia.PropertyGridExt;
using SharpSsh;
using Timer = System.Windows.Forms.Timer;
using PropertyAttributes = JalreTia.PropertyGridExt.PropertyAttributes;
using Ionic.Zip;

namespace IxtaRo
{
	/// <summary>
	/// Derives from DeviceServer, whose settings (folders, schedules, group filters, ID field
	/// names, Started) the methods below read; ToString returns the server type name, which also
	/// keys the translation table and the registration lookup.
	/// </summary>
	public class IxtaRo : DeviceServer
	{
		#region Public Constants
		public const string SERVER_TYPE_NAME = "Import/Export ERP Hellenic";
		public const string COMPANY_CODE = "BG10";
		#endregion //Public Constants
		
		#region Private Fields
		private System.Text.Encoding defaultEncoding;
		private string _Customers;
		private string _POAs;
		private string _Orders;
		/// <summary>
		/// Order id that CurrentOrderDetailsMatch compares against; ProcessOrders sets it before
		/// each FindAll.
		/// </summary>
		private string matchString;
		private double matchValue;
		private List<CustomerRecord> customers;
		private List<OrderHeaderRecord> orders;
		private List<OrderDetailRecord> ordersDetails;		
		private List<OrderFeedBack> orderFeedBackList;
		private List<ArticleRecord> articles;
		private List<string> filesList;
		private OrderOperation Operation;
		private string folderToWrite;
		private string folderToWatch;
		/// <summary>
		/// Full paths of the XML files handled in the current get run; MakeArchive deletes only
		/// these.
		/// </summary>
		private List<string> importedFiles;
		private string sequenceNumber;
		private List<Client> actualClients;
		private Timer SendDataTimer;
		private Timer GetDataTimer;
	    private Timer ThreadTimer;
		/// <summary>
		/// Shared by both timer handlers: the Application.DoEvents calls inside send and get work
		/// can deliver another timer tick, and this flag makes that tick return instead of starting
		/// a second run.
		/// </summary>
		private bool deviceBusy = false;
		/// <summary>
		/// Name of the archive subfolder under GlobalExchangeFolder, holding copies of written OUT
		/// files and zips of the IN folder.
		/// </summary>
		private string ArchiveDirectory = "ARCHIVE";
        private SharpSsh.Sftp sshCp;
        /// <summary>
        /// Set by zip_SaveProgress while a zip is being saved and polled by WaitForZip.
        /// </summary>
        private bool zipIsWorking = false;
        /// <summary>
        /// One writer shared by WriteOperations, WriteGoods and WriteCustomers; each creates and
        /// closes it in turn.
        /// </summary>
        private XmlWriter xmlWriter;
	    private string tempExchangeOutFolder;
        /// <summary>
        /// Counters are reset in StartWorking and added to ServerMessage after each run, so they
        /// hold totals for all runs since the last start.
        /// </summary>
        private int ordersCount;
        private int invoicesCount;
        private int despatchCount;
        private int receivingCount;
        /// <summary>
        /// Cache for DistributorNo, filled on first use and kept for the life of the instance,
        /// across restarts as well.
        /// </summary>
        private string distrNumber = null;
        /// <summary>
        /// Cache of the KIDField column for all goods, loaded once by GoodRatio and never
        /// refreshed.
        /// </summary>
        private DataSet dsRatio;
        #endregion //Private Fields

        #region Records
        /// <summary>
        /// WriteXmlObj writes this field by field as one PRODUCTS ENTRY, in field order;
        /// SelectGoods fills only the number and the name, so the other elements come out empty.
        /// </summary>
        private struct ArticleRecord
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
        /// One CUSTOMERS ENTRY; SelectCustomers fills the outlet number, name, VAT number, delivery
        /// address, first phone and contact person, and the remaining fields are written empty.
        /// </summary>
        private struct CustomerRecord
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
            public string ACCOUNT;
            public string PROFESSION_CODE;
            public string PROFESSION_DESC;
            public string LAST_CHARGE;
            public string STATISTIC_CODE;
            public string OTHER_COSTUMER;
            public string TARIC_CODE;
            public string MYF_PROFESSION;
            public string AUXILIARY_KEY;
        }

        /// <summary>
        /// One SALES ENTRY, built for each exported operation by SelectOperations, with every value
        /// already formatted as a string.
        /// </summary>
        private struct OrderFeedBack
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
        #endregion //Records

        #region Constructor
        /// <summary>
        /// Turns on the base class flags this server type uses and requires both licenses; the
        /// UTF-8 encoding set here is used for every XML file the writers create.
        /// </summary>
        public IxtaRo()
            : base()
	    {	
            _AutoStart = true;
            _Enabled = true;
            _Interface = true;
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
            _GoodsIDField = true;
            _GoodsGroupList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _KIDField = true;
            _ServerObject = true;
            _PartnerIDField = true;

		    LicenseRequired = true;
		    ExtendedLicenseRequired = true;
			SupportedInterfaces = new List<Interfaces> { Interfaces.loServer };
		    defaultEncoding = System.Text.Encoding.GetEncoding("utf-8");
			AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
		}
		#endregion //Constructor

		#region IDevice Members
        /// <summary>
        /// After the base setup, installs its own Bulgarian label for AlternativeUnload and exposes
        /// KIDField as an editable property at order 2004; GoodRatio reads that column.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            // Removing the key first makes the Add below replace the entry instead of duplicating
            // it.
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("AlternativeUnload");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("AlternativeUnload", "Изпращане на трансфер");
            PropertyAttributes attribute = new PropertyAttributes("KIDField");
            attribute.Order = 2004;
            attribute.IsBrowsable = true;
            attribute.IsReadOnly = false;
            AttributesList.Add(attribute);
        }
		/// <summary>
		/// Resets the run counters, prepares the folders and creates the timers; if WHPro cannot be
		/// initialized it returns with Started still false and no timers are created.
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
                    // With no interface configured, the exchange folder falls back to Exchange
                    // under the application working folder.
                    if (Interface == Interfaces.none)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder))
                            Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                    // Files for the ERP are written to OUT, and incoming order files are read from
                    // IN.
                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";
                    tempExchangeOutFolder = GlobalData.AppWorkingFolder + "Exchange\\OUT";

                    if (!Directory.Exists(folderToWrite))
                        Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch))
                        Directory.CreateDirectory(folderToWatch);
                    if (!Directory.Exists(tempExchangeOutFolder))
                        Directory.CreateDirectory(tempExchangeOutFolder);
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT"))
                        Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT");
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN"))
                        Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN");
                    
                    // None of the database queries can run without a WHPro instance, so the server
                    // is not marked started.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null)
                        return;

                    Started = true;
                    // Watchdog that checks once a second whether both schedules have finished.
                    ThreadTimer = new Timer { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();
                    InitializeConnection();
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
		/// Acts only while Started: it closes the SFTP connection if it is open, then stops and
		/// drops all three timers, so a later StartWorking builds new ones.
		/// </summary>
		public override void StopWorking()
		{
            try
            {
                if (Started)
                {
                    Started = false;
                    // Clears the busy flag so that a run cut short by an exception does not block
                    // the next start.
                    this.deviceBusy = false;
                    base.StopWorking();
                    if (sshCp != null && sshCp.Connected)
                        sshCp.Close();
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
		#endregion //Idevice Members

		#region Private Methods
		private void InitializeConnection()
		{
		    GlobalData.WHProInit(true);
		}

		/// <summary>
		/// Interval schedules tick every SendDataInterval minutes (15 gives 900000 ms), time and
		/// date-time schedules poll once a minute, and app-start fires after one second.
		/// </summary>
		private void InitializeSendTimer()
		{
		    SendDataTimer = new Timer
                           {
                               Interval = StartTypeSendData == StartTypes.sdtInterval ? SendDataInterval * 60000 : 60000,
                               Tag = false
                           };
            if (StartTypeSendData == StartTypes.sdtAppStart) SendDataTimer.Interval = 1000;
			SendDataTimer.Tick += SendDataTimerTick;
            // A Tag of true means this side has nothing more to run; sdtNever sets it at once so
            // the watchdog does not wait on it.
            if (StartTypeSendData != StartTypes.sdtNever) SendDataTimer.Start();
            else SendDataTimer.Tag = true;            
		}

        private void InitializeGetTimer()
		{
			// Same rules as the send timer, using the get settings.
			GetDataTimer = new Timer { Interval = StartTypeGetData == StartTypes.sdtInterval ? GetDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeGetData == StartTypes.sdtAppStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.sdtNever) GetDataTimer.Start();
            else GetDataTimer.Tag = true;            
		}     

		/// <summary>
		/// The timer is stopped during the run, so the next interval counts from the end of the
		/// run; only the interval and time schedules restart it, while app-start and a matched
		/// date-time set Tag to true and end this side.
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
					case StartTypes.sdtAppStart:
						SendDataToERP();
						SendDataTimer.Tag = true;
						break;
					case StartTypes.sdtInterval:
						SendDataToERP();
						SendDataTimer.Start();
						break;
					case StartTypes.sdtTime:
						// Matches to the minute: with the one-minute poll, the run happens on the
						// tick that falls inside the configured minute, so a setting of 14:30
						// matches any tick from 14:30:00 to 14:30:59.
						if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
						{
							SendDataToERP();
						}
						SendDataTimer.Start();
						break;
					case StartTypes.sdtDateTime:
						// One-shot schedule: the full date and minute must match, after which Tag
						// is set and the timer is not restarted.
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
						{
							SendDataToERP();
							SendDataTimer.Tag = true;
						}
						else
						{
							SendDataTimer.Start();
						}
						break;
				}
				// Not reached after an exception; StopWorking in the catch clears the flag
				// instead.
				deviceBusy = false;
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex);
				StopWorking();
			}
        
        }

		/// <summary>
		/// Mirrors SendDataTimerTick for GetDataFromERP, using the get schedule settings; the
		/// shared deviceBusy flag keeps it from overlapping a send run.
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
					case StartTypes.sdtAppStart:
						GetDataFromERP();
						GetDataTimer.Tag = true;
						break;
					case StartTypes.sdtInterval:
						GetDataFromERP();
						GetDataTimer.Start();
						break;
					case StartTypes.sdtTime:
						if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
						{
							GetDataFromERP();
						}
						GetDataTimer.Start();
						break;
					case StartTypes.sdtDateTime:
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
						{
							GetDataFromERP();
							GetDataTimer.Tag = true;
						}
						else
						{
							GetDataTimer.Start();
						}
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
	    /// Logs a heartbeat on every one-second tick during minutes 0, 15 and 30 of each hour, then
	    /// stops the server once both timers' Tag values are true; otherwise it rearms itself.
	    /// </summary>
	    private void ThreadTimerTick(object sender, EventArgs e)
	    {
            if (DateTime.Now.Minute == 15 || DateTime.Now.Minute == 30 || DateTime.Now.Minute == 0)
                Logger.RegisterMessage(this, string.Format("{0} - Working", DateTime.Now));
            ThreadTimer.Stop();
	        if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
	        {
	            this.StopWorking();
	        }
            else
            {
                ThreadTimer.Start();
            }
	    }

        /// <summary>
        /// Polls up to 1000 times at 10 ms, about 10 seconds plus message pumping, and returns as
        /// soon as zipIsWorking is false; a timeout is only logged.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                Thread.Sleep(10);
                if (zipIsWorking == false)
                    return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Zips every file in the given folder under GlobalExchangeFolder into ARCHIVE plus that
        /// folder name, naming the zip after the current time as yyyy_MM_dd_HHmmss.zip, and can
        /// then delete the imported files.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            string fileName = "";
            try
            {
                string[] files;
                using (ZipFile zip = new ZipFile())
                {
                    zip.SaveProgress += zip_SaveProgress;
                    files = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                    foreach (string file in files)
                    {
                        fileName = Path.GetFileName(file);
                        // Each entry is stored under its bare file name, so the zip has no folder
                        // structure.
                        zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + fileName).FileName = fileName;
                    }
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                        Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                    // An empty folder produces no zip file.
                    if (zip.Count > 0)
                        zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }
                WaitForZip();
                // Deletion is limited to paths recorded in importedFiles; these match because both
                // lists come from Directory.GetFiles on GlobalExchangeFolder plus \IN. Any other
                // file stays in the folder and is zipped again on the next run.
                if (deleteAfterOperation)
                {
                    files = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                    foreach (string file in files)
                    {
                        if (importedFiles.Contains(file))
                            File.Delete(file);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged by message only and do not reach the timer handler, so the
                // server keeps running.
                Logger.RegisterMessage(this, ex.Message);
            }
        }

        /// <summary>
        /// Raised repeatedly during zip.Save: any event marks the save as running, and
        /// Saving_Completed clears the mark.
        /// </summary>
        void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType == ZipProgressEventType.Saving_Completed)
                zipIsWorking = false;
        }

	    /// <summary>
	    /// Creates the Sftp client once from the FTP settings and reuses it, connects when needed,
	    /// then polls Connected for up to about 10 seconds and returns false if it never connects.
	    /// </summary>
	    private bool CheckSFTP()
	    {
            if (sshCp == null)
                sshCp = new Sftp(this.FTPServerAddress,
                                     this.UserLogin, this.UserPassword);
            if (!sshCp.Connected)
                sshCp.Connect(Convert.ToInt32(this.FTPServerPort));
            for (int i = 0; i < 1000; i++)
            {
                ServerActiveState = ServerActiveState.sasSftpSending;
                Application.DoEvents();
                if (sshCp.Connected) return true;
                Thread.Sleep(10);
            }
            return false;            
	    }

        /// <summary>
        /// Downloads matching files from the remote out folder into the local IN folder. A name
        /// qualifies when it is longer than three characters and contains ".export" or ".txt"
        /// anywhere, so "a.txt" and "a.txt.old" both pass, while "." and ".." fail on length.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP())
                return false;
            ArrayList localFileList = sshCp.GetFileList("out");
            List<string> filesListToGet = new List<string>();            
            foreach (object file in localFileList)
            {
                if (file.ToString().Length > 3 && (file.ToString().Contains(".export") || file.ToString().Contains(".txt")))
                {
                    filesListToGet.Add("out/" + file);
                }
            }
            sshCp.Get(filesListToGet.ToArray(), folderToWatch);               
            return true;
        }
        
        /// <summary>
        /// Uploads every *.status file in the local IN folder to the remote out folder and deletes
        /// each local file right after its upload, so if a call fails midway the remaining files
        /// are left for the next call.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP())
                return false;
            ArrayList localFileList = sshCp.GetFileList(".");   
            localFileList = sshCp.GetFileList("out");
            string[] layers = Directory.GetFiles(folderToWatch, "*.status");                    
            foreach (string layer in layers)
            {
                sshCp.Put(layer, "out");
                File.Delete(layer);
            }     
            return true;
        }

		/// <summary>
		/// Writes products, then customers, then sales into OUT; exceptions from goods and customer
		/// selection reach SendDataTimerTick and stop the server, while SelectOperations logs its
		/// own.
		/// </summary>
		private void SendDataToERP()
		{
            GlobalData.WHProInit(true);
            SelectGoods();
            SelectCustomers();
			SelectOperations();
            ServerActiveState = ServerActiveState.sasNone;
            ServerMessage += string.Format("\r\nПродажби {0}", despatchCount);
		}
				      
		/// <summary>
		/// Exports unmarked sales operations for goods in the selected groups as the SALES file,
		/// then prepends ProcessedHellenic to each exported row's note so that the NOT LIKE filter
		/// skips it next time.
		/// </summary>
		private void SelectOperations()
		{
            try
            {
                // Drops the first and last character of the group list, so a list written as (3,5)
                // becomes 3,5 for the IN clause; the list needs at least two characters.
                string goodGroupFilter = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
                string partnerGroupFilter = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
                string operationType = "2";
                // AlternativeUnload adds operation types 8 and 16 to type 2.
                if (AlternativeUnload)
                    operationType = "2, 8, 16";
                DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT [ID], [OperType], [Acct], [PartnerID], [UserRealTime], [Date], [Note], [GoodID], [Qtty], [ObjectID] FROM operations WHERE [GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" +
                    goodGroupFilter +
                    "))) AND [OperType] IN (" + operationType + ") AND [Note] NOT LIKE '%ProcessedHellenic%'",
                    "operations");
                Logger.RegisterMessage(this, "SELECT DISTINCT [ID], [OperType], [Acct], [PartnerID], [UserRealTime], [Date], [Note], [GoodID], [Qtty], [ObjectID] FROM operations WHERE [GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" +
                    goodGroupFilter +
                    "))) AND [OperType] IN (" + operationType + ") AND [Note] NOT LIKE '%ProcessedHellenic%'");
                Logger.RegisterMessage(this, "Rows count:" + ds.Tables[0].Rows.Count);
                // With no rows, no SALES file is written and nothing is marked.
                if (ds.Tables[0].Rows.Count < 1) return;
                orderFeedBackList = new List<OrderFeedBack>();
                List<string> idList = new List<string>();
                List<string> noteList = new List<string>();
                // The id and note lists stay index-aligned, and this first pair is applied as
                // well: rows with OperType 0 and Acct 0 get the note " ProcessedHellenic ".
                idList.Add(" (operations.OperType = 0 And operations.Acct = 0) ");
                noteList.Add(" ProcessedHellenic ");
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    Application.DoEvents();
                    // Operations whose object code is shorter than 10 characters are left out and
                    // stay unmarked, so they come up again on every run.
                    if (GetObjectCode(Convert.ToInt32(row["ObjectID"]).ToString()).Length < 10)
                    {
                        Logger.RegisterMessage(this, "Object code length less than 10:" + GetObjectCode(Convert.ToInt32(row["ObjectID"]).ToString()).Length);
                        continue;
                    }
                    // Removes the "Electronic Order " prefix, the same prefix ProcessOrders writes
                    // into order notes, leaving the bare order number for ORDER_NUMBER.
                    string note = row["Note"].ToString().Replace("Electronic Order ", "");
                    OrderFeedBack orderFeedBack = new OrderFeedBack();
                    object sourceObjectID = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ObjectID FROM Operations WHERE Acct = " + row["Acct"].ToString() + " AND OperType = 7");
                    // Type 8 rows are reported under the distributor number instead of the
                    // partner's code.
                    orderFeedBack.WS_OUTLET = Convert.ToInt32(row["OperType"]) != 8 ? GetCustomerCode(row["PartnerID"].ToString()) : DistributorNo();
                    orderFeedBack.DOCUMENT_NUMBER = "";
                    orderFeedBack.DOCUMENT_SEQUENCE = row["Acct"].ToString();
                    orderFeedBack.DOCUMENT_TYPE = "0";
                    orderFeedBack.MOVEMENT_CODE = "0";
                    orderFeedBack.MOV_DESC = "";
                    // Dates are written as dd/MM/yy by taking 2000 from the year, so the year 2024
                    // becomes 24.
                    orderFeedBack.TRANSACTION_DATE = string.Format("{0:D2}/{1:D2}/{2:D2}", Convert.ToDateTime(row["UserRealTime"].ToString()).Day, Convert.ToDateTime(row["UserRealTime"].ToString()).Month, Convert.ToDateTime(row["UserRealTime"].ToString()).Year - 2000);
                    orderFeedBack.EXTRACTION_DATE = string.Format("{0:D2}/{1:D2}/{2:D2}", DateTime.Now.Day, DateTime.Now.Month, DateTime.Now.Year - 2000);
                    orderFeedBack.DELIVERY_DATE = string.Format("{0:D2}/{1:D2}/{2:D2}", Convert.ToDateTime(row["Date"].ToString()).Day, Convert.ToDateTime(row["Date"].ToString()).Month, Convert.ToDateTime(row["Date"].ToString()).Year - 2000);
                    orderFeedBack.WS_TRA_NUM = GetGoodCode(row["GoodID"].ToString());
                    // Quantity in the good's larger unit, as computed by GetGoodQtty.
                    orderFeedBack.QUANTITY = GetGoodQtty(row["ID"].ToString());
                    orderFeedBack.VALUE = "";
                    orderFeedBack.FREE_CASE = "";
                    orderFeedBack.ORDER_NUMBER = note;
                    orderFeedBack.FLAG = "";

                    orderFeedBackList.Add(orderFeedBack);
                    idList.Add(" ID = " + row["ID"].ToString());
                    string customNote = "ProcessedHellenic " + row["Note"];
                    // Notes are capped at 250 characters, and anything longer is cut.
                    if (customNote.Length > 250) customNote = customNote.Substring(0, 250);
                    noteList.Add(customNote);
                }
                // The file is written before any row is marked, so if writing fails the catch
                // skips the updates and the same rows are exported next time.
                WriteOperations();
                // The two branches differ only in how the Note column is named in the SET clause,
                // one form for PostgreSQL and one for other database types; quotes in the note are
                // doubled in both.
                if (GlobalData.WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.mdbtPostgreSql)
                {
                    for (int i = 0; i < idList.Count; i++)
                    {
                        if (!string.IsNullOrEmpty(idList[i]))
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(
                                "UPDATE operations SET operations.Note = '" + noteList[i].Replace("'", "''") + "' WHERE " + idList[i]);
                    }
                }
                else
                {
                    for (int i = 0; i < idList.Count; i++)
                    {
                        if (!string.IsNullOrEmpty(idList[i]))
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(
                                "UPDATE operations SET [Note] = '" + noteList[i].Replace("'", "''") + "' WHERE " + idList[i]);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
		}
        
        /// <summary>
        /// Writes every good in the selected groups as a PRODUCTS entry, and writes no file when
        /// there are none; each code comes from the configured GoodsIDField through one extra query
        /// per good.
        /// </summary>
        private void SelectGoods()
        {
            string goodGroupFilter = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
            DataSet ds =
                GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT ID, Code, Name FROM Goods WHERE GroupID IN (" + goodGroupFilter + ")",
                    "operations");
            if (ds.Tables[0].Rows.Count < 1) return;
            articles = new List<ArticleRecord>();
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                Application.DoEvents();
                ArticleRecord article = new ArticleRecord();
                article.WS_ART_NUM = GetGoodCode(row["ID"].ToString());
                article.WS_ART_NAME = row["Name"].ToString();
                articles.Add(article);
            }
            WriteGoods();
        }

        /// <summary>
        /// Builds CUSTOMERS entries from partners in the selected groups and skips any whose
        /// configured code is empty or whitespace; a null code makes Trim throw, and that case is
        /// logged and skipped too.
        /// </summary>
        private void SelectCustomers()
        {
            string partnerGroupFilter = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
            DataSet ds =
                GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT ID, Code, Company, Bulstat, City, Address, Phone, MOL " +
                    " FROM partners WHERE GroupID IN (" + partnerGroupFilter + ")",
                    "partners");
            // If no partner matches, the method returns before the objects below are added, and no
            // file is written.
            if (ds.Tables[0].Rows.Count < 1) return;
            customers = new List<CustomerRecord>();
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                Application.DoEvents();
                CustomerRecord customer = new CustomerRecord();
                customer.WS_OUTLET_NUMBER = GetCustomerCode(row["ID"].ToString());
                try
                {
                    if (string.IsNullOrEmpty(customer.WS_OUTLET_NUMBER.Trim()))
                    {
                        continue;
                    }
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, ex);
                    continue;
                }
                customer.SDO_NAME = row["Company"].ToString();
                customer.SDO_VAT_NUMBER = row["Bulstat"].ToString();
                customer.SDO_DEL_ADDRESS1 = row["City"].ToString() + " " + row["Address"].ToString();
                customer.SDO_PHONE1 = row["Phone"].ToString();
                customer.SDO_CONTACT_PERSON = row["MOL"].ToString();
                customers.Add(customer);
            }
            // With AlternativeUnload, each object row is added as a customer under the single
            // distributor number, with blank fields taken from the query's ' ' constants.
            if (AlternativeUnload)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT ID, Code, Name AS Company, ' ' AS Bulstat, ' ' AS City, ' ' AS Address, ' ' AS Phone, ' ' AS MOL " +
                    " FROM objects"
                    );
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    Application.DoEvents();
                    CustomerRecord customer = new CustomerRecord();
                    customer.WS_OUTLET_NUMBER = DistributorNo();
                    try
                    {
                        if (string.IsNullOrEmpty(customer.WS_OUTLET_NUMBER.Trim()))
                        {
                            continue;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                        continue;
                    }
                    customer.SDO_NAME = row["Company"].ToString();
                    customer.SDO_VAT_NUMBER = row["Bulstat"].ToString();
                    customer.SDO_DEL_ADDRESS1 = row["City"].ToString() + " " + row["Address"].ToString();
                    customer.SDO_PHONE1 = row["Phone"].ToString();
                    customer.SDO_CONTACT_PERSON = row["MOL"].ToString();
                    customers.Add(customer);
                }
            }
            WriteCustomers();
        }
				
		/// <summary>
		/// Returns the partner's value in the column named by PartnerIDField; DBNull becomes an
		/// empty string, and a missing partner makes Rows[0] throw.
		/// </summary>
		private string GetCustomerCode(string ID)
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + PartnerIDField.ToString() + " AS IDField FROM partners WHERE ID = " + ID, "partners");
			return ds.Tables[0].Rows[0]["IDField"].ToString();
		}
        
        /// <summary>
        /// Same pattern for objects, always reading the Code column.
        /// </summary>
        private string GetObjectCode(string ID)
        {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS IDField FROM objects WHERE ID = " + ID, "objects");
            return ds.Tables[0].Rows[0]["IDField"].ToString();
        }

        /// <summary>
        /// Looks up the registration row whose Company starts with this server's type name and
        /// falls back to the row with IsDefault = -1, throwing if neither exists; the result is
        /// cached in distrNumber.
        /// </summary>
        private string DistributorNo()
        {
            if (distrNumber != null) return distrNumber;
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE Company LIKE '" + this.ToString() + "%'", "registration");
            if (ds.Tables[0].Rows.Count < 1)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1 ", "registration");
            }
            distrNumber = GetMyID(ds.Tables[0].Rows[0]["Wanted"], ds.Tables[0].Rows[0]["Code"]);
            return distrNumber;
        }

        /// <summary>
        /// Prefers the trimmed code; a blank code gives "I" followed by the id, so id 7 gives "I7".
        /// </summary>
        private string GetMyID(object id, object code)
        {
            if (code != null && !string.IsNullOrEmpty(code.ToString().Trim()))
                return code.ToString().Trim();
            return "I" + id.ToString();
        }
        
		/// <summary>
		/// Returns the good's value in the column named by GoodsIDField and throws when the good is
		/// missing.
		/// </summary>
		private string GetGoodCode(string ID)
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " AS Code FROM goods WHERE ID = " + ID, "goods");
			return ds.Tables[0].Rows[0]["Code"].ToString();
		}


        /// <summary>
        /// Divides the operation quantity by the good's Ratio and rounds to two places, so 24 with
        /// a ratio of 12 gives 2. A ratio of 0 or a failing query falls back to the plain rounded
        /// quantity, and a missing operation gives "0".
        /// </summary>
        private string GetGoodQtty(string ID)
        {
            DataSet ds;
            try
            {
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty/b.Ratio,2) AS Quantity FROM goods b, operations a WHERE b.Ratio<>0 AND a.GoodID = b.ID AND a.ID = " + ID);
                    if (ds.Tables[0].Rows.Count < 1) ds =
                        GlobalData.WHPro.dbApp.ExecuteDataset(
                            "SELECT Round(a.Qtty,2) AS Quantity FROM operations a WHERE a.ID = " + ID);
            }
            catch (Exception)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty,2) AS Quantity FROM operations a WHERE a.ID = " + ID);   
            }
           
            if (ds.Tables[0].Rows.Count < 1)
            {
                return "0";
            }
            else
                return ds.Tables[0].Rows[0]["Quantity"].ToString();
        }

		/// <summary>
		/// Writes orderFeedBackList as ENTRY elements under INVOICES into a new OUT file named
		/// ServerName_SALES_ plus the current time, then copies the file into ARCHIVE\OUT;
		/// despatchCount grows by one per entry.
		/// </summary>
		private void WriteOperations()
		{
            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Encoding = defaultEncoding;
            xmlWriterSettings.ConformanceLevel = ConformanceLevel.Auto;
        
            string fileName = folderToWrite + "\\" + ServerName + "_SALES_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml";
            int fileIndex = 1;
            // If the name is taken, three-digit suffixes are tried from 001 upward, giving
            // _HHmmss_001.xml, then _002, and so on.
            while (File.Exists(fileName))
            {
                fileName = folderToWrite + "\\" + ServerName + "_SALES_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss_") + fileIndex.ToString("000") + ".xml";
                fileIndex++;
            }
            xmlWriter = XmlWriter.Create(fileName, xmlWriterSettings);
			xmlWriter.WriteStartElement("INVOICES");	// Global node

			for (int i = 0; i < orderFeedBackList.Count; i++)
			{
                despatchCount++;
				OrderFeedBack orderFeedBack = orderFeedBackList[i];
				Application.DoEvents();
				WriteXmlObj("ENTRY",xmlWriter, orderFeedBack);
			}

			xmlWriter.WriteEndElement();				//	GLOBAL
			xmlWriter.Flush();			
			xmlWriter.Close();
            // File.Copy does not overwrite, so an archive file with the same name raises an
            // exception to the caller.
            File.Copy(fileName, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + Path.GetFileName(fileName));
		}
        
        /// <summary>
        /// Same file pattern as WriteOperations, with PRODUCTS in the name and as the root element.
        /// </summary>
        private void WriteGoods()
        {
            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Encoding = defaultEncoding;
            xmlWriterSettings.ConformanceLevel = ConformanceLevel.Auto;
        
            string fileName = folderToWrite + "\\" + ServerName + "_PRODUCTS_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml";
            int fileIndex = 1;
            while (File.Exists(fileName))
            {
                fileName = folderToWrite + "\\" + ServerName + "_PRODUCTS_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss_") + fileIndex.ToString("000") + ".xml";
                fileIndex++;
            }
            xmlWriter = XmlWriter.Create(fileName, xmlWriterSettings);
			xmlWriter.WriteStartElement("PRODUCTS");	// Global node

			for (int i = 0; i < articles.Count; i++)
			{
				ArticleRecord article = articles[i];
				Application.DoEvents();
				WriteXmlObj("ENTRY",xmlWriter, article);
			}

			xmlWriter.WriteEndElement();				//	GLOBAL
			xmlWriter.Flush();			
			xmlWriter.Close();
            File.Copy(fileName, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + Path.GetFileName(fileName));
        }			

        /// <summary>
        /// Same file pattern, with CUSTOMERS in the name and as the root element.
        /// </summary>
        private void WriteCustomers()
        {
            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Encoding = defaultEncoding;
            xmlWriterSettings.ConformanceLevel = ConformanceLevel.Auto;
        
            string fileName = folderToWrite + "\\" + ServerName + "_CUSTOMERS_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml";
            int fileIndex = 1;
            while (File.Exists(fileName))
            {
                fileName = folderToWrite + "\\" + ServerName + "_CUSTOMERS_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss_") + fileIndex.ToString("000") + ".xml";
                fileIndex++;
            }
            xmlWriter = XmlWriter.Create(fileName, xmlWriterSettings);
			xmlWriter.WriteStartElement("CUSTOMERS");	// Global node

			for (int i = 0; i < customers.Count; i++)
			{
				CustomerRecord customerRecord = customers[i];
				Application.DoEvents();
				WriteXmlObj("ENTRY",xmlWriter, customerRecord);
			}

			xmlWriter.WriteEndElement();				//	GLOBAL
			xmlWriter.Flush();			
			xmlWriter.Close();
            File.Copy(fileName, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + Path.GetFileName(fileName));
        }

		/// <summary>
		/// Writes one element named nodeName with a child for each public field of obj, named after
		/// the field, in the order GetFields returns them. Tags are written raw while values go
		/// through WriteString, so characters such as &lt; and &amp; in values are escaped; a null
		/// field gives an empty element.
		/// </summary>
		private void WriteXmlObj(string nodeName, XmlWriter _xmlWriter, Object obj)
		{
			_xmlWriter.WriteStartElement(nodeName);	// Global node
            
			for (int i = 0; i < obj.GetType().GetFields().Length; i++)
			{
				FieldInfo field = obj.GetType().GetFields()[i];
                _xmlWriter.WriteRaw("<" + field.Name + ">");
                _xmlWriter.WriteString(field.GetValue(obj) == null ? "" : field.GetValue(obj).ToString());
                _xmlWriter.WriteRaw("</" + field.Name + ">");
			}

			_xmlWriter.WriteEndElement();		//	GLOBAL
			_xmlWriter.Flush();
		}

		/// <summary>
		/// Returns a good's GoodsIDField value, or "" when no row matches or the value is DBNull;
		/// the cast expects a string column.
		/// </summary>
		private string GetIDFieldValue(long goodID)
		{
			string itemIDValue = "";
			DataSet ds =
				GlobalData.WHPro.dbApp.ExecuteDataset(
					"SELECT " + GoodsIDField.ToString() + " FROM goods WHERE goods.ID =" + goodID, "goods");
			if (ds.Tables[0].Rows.Count > 0)
			{
				if (ds.Tables[0].Rows[0][GoodsIDField.ToString()].GetType() == typeof(DBNull)) return "";
				itemIDValue = (string)ds.Tables[0].Rows[0][GoodsIDField.ToString()];
			}
			return itemIDValue;
		}

		/// <summary>
		/// Imports every *.xml file in IN, parsing each into fresh order and detail lists and
		/// processing it on its own, so details join only the orders in the same file; after the
		/// loop the folder is zipped and the imported files are deleted.
		/// </summary>
		private void GetDataFromERP()
		{
			GlobalData.WHProInit(true);          
                                                                                                           
            importedFiles = new List<string>();
            if (Directory.Exists(folderToWatch))
            {
                string[] layers = Directory.GetFiles(folderToWatch, "*.xml");
                string soNumber = "";
                foreach (string layer in layers)
                {
                    filesList = new List<string>();
                    filesList.Add(Path.GetFileName(layer));
                    XmlDocument xmlDocument = new XmlDocument();
                    // With no resolver, external DTDs and entities that the file references are
                    // not fetched.
                    xmlDocument.XmlResolver = null;
                    xmlDocument.Load(layer);
                    orders = null;
                    ordersDetails = null;
                    // Walks the children of each top-level node, so ORDER and DETAIL are expected
                    // directly under the root element; ParseNode ignores any other name.
                    foreach (XmlNode node in xmlDocument.ChildNodes)
                    {
                        foreach (XmlNode nod in node.ChildNodes) ParseNode(nod);
                    }
                    xmlDocument = null;
                    ProcessOrders();
                    // If loading or processing a file throws, the file is not added, the exception
                    // reaches GetDataTimerTick before MakeArchive runs, and every file stays in
                    // IN.
                    importedFiles.Add(layer);
                }
            }	
            MakeArchive("IN", true);
            ServerActiveState = ServerActiveState.sasNone;
            ServerMessage += string.Format("\r\nПоръчки {0}", ordersCount);
		}

	    private void ParseNode(XmlNode node)
	    {
	        switch (node.Name)
	        {
                case "ORDER":
	                ParseOrderNode(node);
	                break;
	            case "DETAIL":
                    ParseDetailNode(node);
                    break;
	        }
        }

        /// <summary>
        /// Header values kept as read, all as strings; DeliveryDate is parsed only when the
        /// operation is built.
        /// </summary>
        private struct OrderHeaderRecord
        {
            public string ID;
            public string SubID;
            public string CompanyCode;
            public string DepotID;
            public string DeliveryDate;
            public string CustomerID;
        }

        /// <summary>
        /// Copies the known child elements of an ORDER into a header; missing tags leave fields
        /// null and unknown tags are ignored. TRANUM becomes the id used for the duplicate check
        /// and for matching details.
        /// </summary>
        private void ParseOrderNode(XmlNode node)
	    {
            if (orders == null) orders = new List<OrderHeaderRecord>();
            OrderHeaderRecord orderHeader = new OrderHeaderRecord();
            foreach (XmlNode childNode in node.ChildNodes)
            {
                switch (childNode.Name)
                {
                    case "TRANUM":
                        orderHeader.ID = childNode.InnerText;
                        break;
                    case "TRANUMSUF":
                        orderHeader.SubID = childNode.InnerText;
                        break;
                    case "DELLOC":
                        orderHeader.CompanyCode = childNode.InnerText;
                        break;
                    case "DELDAT":
                        orderHeader.DeliveryDate = childNode.InnerText;
                        break;
                    case "ACTGRINUM":
                        orderHeader.DepotID = childNode.InnerText;
                        break;
                    case "WS_OUTLET_NUMBER":
                        orderHeader.CustomerID = childNode.InnerText;
                        break;
                }
            }
            orders.Add(orderHeader);
	    }

        /// <summary>
        /// OrderID and SubID come from TRANUM and TRANUMSUF of a DETAIL.
        /// </summary>
        private struct OrderDetailRecord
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
	    /// UNI and SUU hold the two quantities that ProcessOrders combines, and WS_ART_NUM is the
	    /// article number looked up through GoodsIDField.
	    /// </summary>
	    private void ParseDetailNode(XmlNode node)
	    {
	        if (ordersDetails == null) ordersDetails = new List<OrderDetailRecord>();
	        OrderDetailRecord orderDetail = new OrderDetailRecord();
	        foreach (XmlNode childNode in node.ChildNodes)
	        {
	            switch (childNode.Name)
	            {
	                case "TRANUM":
	                    orderDetail.OrderID = childNode.InnerText;
	                    break;
	                case "TRANUMSUF":
	                    orderDetail.SubID = childNode.InnerText;
	                    break;
	                case "UNI":
	                    orderDetail.FirstMeasureQtty = childNode.InnerText;
	                    break;
	                case "SUU":
	                    orderDetail.SecondMeasureQtty = childNode.InnerText;
	                    break;
	                case "FREE_CASE":
                        orderDetail.FreeCaseQtty = childNode.InnerText;
	                    break;
	                case "CCHBC_ARTNUM":
	                    orderDetail.HostArticulNumber = childNode.InnerText;
	                    break;
	                case "WS_ART_NUM":
	                    orderDetail.CustomerArticulNumber = childNode.InnerText;
	                    break;
	            }
	        }
	        ordersDetails.Add(orderDetail);
	    }

        /// <summary>
        /// For each header not yet imported, collects its details, checks the partner and the
        /// object, builds an OrderOperation and saves it; ordersCount counts every header, skipped
        /// ones included.
        /// </summary>
        private void ProcessOrders()
        {
            if (orders == null) return;
            if (ordersDetails == null) ordersDetails = new List<OrderDetailRecord>();
            foreach (OrderHeaderRecord orderHeader in orders)
            {
                ordersCount++;
                // Skipped when a type 19 operation already has the note "Electronic Order <id>",
                // the note set below, so a file delivered again does not create a second order.
                if (OrderExist(orderHeader.ID)) continue;
                matchString = orderHeader.ID;
                // Details are matched on TRANUM only, not on TRANUMSUF.
                List<OrderDetailRecord> currentOrdersDetails = ordersDetails.FindAll(CurrentOrderDetailsMatch);
                // The partner is found by its WS_OUTLET_NUMBER value in the PartnerIDField column,
                // and an unknown partner skips the order.
                if (GlobalData.WHPro.partners.Find(GetPartnerID(orderHeader.CustomerID)) !=
                    Telbebex.Nomenclatures.INomenclature.SearchResultsType.srtExistingObject) continue;
                // Without a ServerObject the order's ACTGRINUM depot must exist; when ServerObject
                // is set, it is looked up instead and the depot is ignored.
                if (GlobalData.WHPro.objects.Find(orderHeader.DepotID) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.srtExistingObject && string.IsNullOrEmpty(ServerObject))
                    continue;
                if (!string.IsNullOrEmpty(ServerObject) && GlobalData.WHPro.objects.Find(ServerObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.srtExistingObject)
                    continue;

                Operation = new OrderOperation(GlobalData.WHPro);
                // Init reads the current partner and object from the nomenclatures, so it depends
                // on the Find calls above having run.
                Operation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                // DELDAT is parsed using the current culture's date rules.
                Operation.baseOperation.DocDate = DateTime.Parse(orderHeader.DeliveryDate);
                Operation.baseOperation.DocNote = "Electronic Order " + orderHeader.ID;

                int goodID;
                double ratio;
                double oliko1;
                double oliko2;
                double finalQuantity;
                foreach (OrderDetailRecord orderDetail in currentOrdersDetails)
                {
                    // GetGoodID returns 1 when no good has this article number.
                    goodID = GetGoodID(orderDetail.CustomerArticulNumber);
                    ratio = GoodRatio(goodID);
                    finalQuantity = 0;
                    oliko1 = Convert.ToDouble(orderDetail.FirstMeasureQtty);
                    oliko2 = Convert.ToDouble(orderDetail.SecondMeasureQtty);
                    GlobalData.WHPro.goods.Find(goodID);
                    // A ratio below 1 scales only the first quantity and a ratio above 1 only the
                    // second: ratio 12 with UNI 2 and SUU 3 gives 2 + 36 = 38, and ratio 0.5 with
                    // UNI 4 and SUU 1 gives 2 + 1 = 3. A ratio of exactly 1, or one that is not
                    // positive, adds the two as they are.
                    if (ratio > 0.0)
                    {
                        if (oliko1 > 0.0)
                        {
                            if (ratio < 1.0)
                                oliko1 *= ratio;
                        }
                        if (oliko2 > 0.0)
                        {
                            if (ratio > 1.0)
                                oliko2 *= ratio;
                        }
                        finalQuantity = oliko1 + oliko2;
                    }
                    else
                    {
                        finalQuantity = oliko1 + oliko2;
                    }


                    Operation.AddByID(goodID, finalQuantity);
                }

                // When a save fails, only the invalid column reported by the operation, if any, is
                // logged, and the order is not retried in this run.
                if (Operation.Save()) continue;
                if (Operation.InvalidData != null)
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings") + " " +
                        Operation.InvalidData.Value.ColumnName);
            }
        }

        /// <summary>
        /// Reads the good's KIDField value from the cached table; a good that is not in the table,
        /// or a value that does not convert such as DBNull, gives 1.
        /// </summary>
        double GoodRatio(int id)
        {
            double itemIDValue = 1;
            if (dsRatio == null)
                dsRatio =
                    GlobalData.WHPro.dbApp.ExecuteDataset(
                        "SELECT " + KIDField.ToString() + " AS ItemID, ID FROM goods", "goods");
            if (dsRatio.Tables[0].Rows.Count > 0)
            {
                DataRow[] result = dsRatio.Tables[0].Select("ID = " + id.ToString());
                if (result.Length == 0) return itemIDValue;
                try
                {
                    itemIDValue = Convert.ToDouble(result[0]["ItemID"]);
                }
                catch
                {
                }
            }
            return itemIDValue;
        }

	    /// <summary>
	    /// True when a type 19 operation already carries the note "Electronic Order " plus the id,
	    /// with quotes doubled for the query.
	    /// </summary>
	    private bool OrderExist(string id)
	    {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = 'Electronic Order " + (id == null ? null : id.Replace("'", "''")) + "'",
                "operations");
            return ds.Tables[0].Rows.Count > 0;
        }
        
        /// <summary>
        /// Predicate for FindAll, comparing against the shared matchString.
        /// </summary>
        bool CurrentOrderDetailsMatch(OrderDetailRecord orderDetailRecord)
	    {
            return orderDetailRecord.OrderID == matchString;
        }
        
        /// <summary>
        /// Finds the first good whose GoodsIDField value equals the article number, with quotes
        /// doubled; no match returns 1, and a DBNull id returns 0.
        /// </summary>
        private int GetGoodID(string skuLinkId)
        {
            int itemIDValue = 1;
            DataSet ds =
                GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField.ToString() + " ='" + (skuLinkId == null ? null : skuLinkId.Replace("'", "''")) + "'",
                    "goods");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
                itemIDValue = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return itemIDValue;
        }

	    /// <summary>
	    /// Same lookup on partners through PartnerIDField, returning 0 when nothing matches.
	    /// </summary>
	    private int GetPartnerID(string parameter)
	    {
	        int itemIDValue = 0;
            DataSet ds =
                GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT TOP 1 ID FROM partners WHERE " + PartnerIDField.ToString() + " ='" + (parameter == null ? null : parameter.Replace("'", "''")) + "'",
                    "partners");
	        if (ds.Tables[0].Rows.Count > 0)
	        {
	            if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
	            itemIDValue = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
	        }
	        return itemIDValue;
	     }

	    /// <summary>
	    /// Also used as the translation key in Initialize and as the Company prefix in
	    /// DistributorNo.
	    /// </summary>
	    public override string ToString()
		{
			return SERVER_TYPE_NAME;
		}
		#endregion //Private Methods
	}
}
