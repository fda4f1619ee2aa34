/*
 * Runs a timer-driven exchange server that pushes warehouse sales to remote waybill and invoice
 * web services and pulls incoming waybills back in as deliveries. StartWorking prepares the
 * exchange and XML folders, loads the warehouse database into the shared WHPro object and starts
 * three Windows Forms timers: one for sending, one for receiving, and a one-second supervisor that
 * stops the server once both data timers are finished. Sending selects unprocessed sale
 * operations, writes them as XML documents, posts them to the services, and rewrites each
 * operation's note with a processed marker so later runs skip it. Receiving downloads waybills
 * from a stored date onward, adds unknown sellers as partners and unknown goods as stock items,
 * and saves each waybill once as a delivery keyed by its waybill number. Both service clients are
 * created on first use and then reused, and the deviceBusy flag keeps a send and a receive from
 * overlapping.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using JalreTia;
using JalreTia.Operations;
using JalreTia.Managers;
using System.Xml.Serialization;
using Invoices;
using System.Reflection;
using WayBill;
using Ionic.Zip;
namespace RevenueDataExchange
{
    /// <summary>
    /// Exchange server built on DeviceServer: the base class supplies the settings read here (start
    /// types, intervals, logins, HTTPAddress, StringOption0/1, ServerObject) and the Started state.
    /// </summary>
    public class RevenueDataExchange : DeviceServer
    {
        /// <summary>
        /// Folder where copies of every sent XML document and every downloaded waybill are kept;
        /// set in StartWorking.
        /// </summary>
        public string XmlDatabaseFolder;

        /// <summary>
        /// OUT subfolder of the exchange folder; EDI documents are written here and MakeArchive
        /// zips its contents after each send.
        /// </summary>
        private string folderToWrite;
        private string folderToWatch;

        /// <summary>
        /// These are System.Windows.Forms timers, so their Tick handlers run on the UI thread. Tag
        /// holds a bool that becomes true once a data timer will not run again; ThreadTimer watches
        /// both Tags.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;

        /// <summary>
        /// Shared by both data timers so a send and a receive never run at once. Ticks can re-enter
        /// while Application.DoEvents runs during zipping, and this flag turns such a tick into a
        /// no-op.
        /// </summary>
        bool deviceBusy = false;
        public const string SERVER_TYPE_NAME = "Revenue Georgia Electronic Invoices/WayBills";
        string ArchiveDirectory = "ARCHIVE";
        /// <summary>
        /// Set by zip_SaveProgress while a ZIP is being written and cleared on Saving_Completed;
        /// WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking = false;
        private int ordersCount = 0;

        /// <summary>
        /// Running totals shown in ServerMessage after each send; StartWorking resets them to zero.
        /// </summary>
        private int invoicesCount = 0;
        private int despatchCount = 0;
        private int receivingCount = 0;
        /// <summary>
        /// Service clients created lazily by ConnectToHostRService and ConnectToHostWService and
        /// reused for the life of the server object.
        /// </summary>
        NtosService rService = null;
        WayBills wService = null;
        /// <summary>
        /// Warehouse database handle captured from GlobalData.WHPro once it has initialised and
        /// loaded its nomenclatures.
        /// </summary>
        private WarehousePro WHPro;
        /// <summary>
        /// Current delivery being built by SaveOrder; each call replaces it with a new
        /// DeliveryOperation.
        /// </summary>
        private WarehouseProOperation operation;

        /// <summary>
        /// Sets every base-class underscore flag to true and limits SupportedInterfaces to the web
        /// service interface, with MultiDevice off.
        /// </summary>
        public RevenueDataExchange()
        {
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
            _FTPServerAddress = true;
            _FTPServerPort = true;
            _UserLogin = true;
            _UserPassword = true;
            _HTTPAddress = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            LicenseRequired = true;
            _StringOption0 = true;
            _StringOption1 = true;
            MultiDevice = false;
            SupportedInterfaces = new List<Interfaces>();
            SupportedInterfaces.Add(Interfaces.WebService);
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }
        /// <summary>
        /// Replaces the captions for StringOption0 and StringOption1 in the ru, bg, en and ro
        /// tables. These two options carry the service user login and password used by the waybill
        /// and invoice calls. Each caption is removed before it is added, so this server's wording
        /// takes the place of any entry already there.
        /// </summary>
        public override void Initialize()
        {
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StringOption0", "Служебный пользователь");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("StringOption0", "Служебен потребител");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("StringOption0", "Service user");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("StringOption0", "Service user");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StringOption1", "Служебный пароль");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("StringOption1", "Служебна парола");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("StringOption1", "Service password");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("StringOption1", "Service password");
        }
        public override void StartWorking()
        {
            // Counters restart on each start, so the totals appended to ServerMessage cover only
            // the current run.
            ordersCount = 0;
            invoicesCount = 0;
            despatchCount = 0;
            receivingCount = 0;
            base.StartWorking();
            try
            {
                // A second call while already started does nothing.
                if (!Started)
                {
                    // Only the CSV interface puts the exchange folder under the application
                    // working folder; otherwise the base class's GlobalExchangeFolder is used as
                    // is.
                    if (Interface == Interfaces.CsvFile)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "ExchangeRevenue";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";
                    XmlDatabaseFolder = GlobalData.AppWorkingFolder + "XMLDatabaseRevenue";

                    if (!Directory.Exists(XmlDatabaseFolder)) Directory.CreateDirectory(XmlDatabaseFolder);
                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    // If the warehouse database fails to initialise or load, the method returns
                    // with Started still false and no timers created.
                    GlobalData.WHProInit(false);
                    if (GlobalData.WHPro.Init() != WhProInitResult.Successful) return;
                    if (!GlobalData.WHPro.LoadNomenclatures(true)) return;
                    if (GlobalData.WHPro == null) return;
                    WHPro = GlobalData.WHPro;

                    // Started is set before the timers are created so that an exception from here
                    // on reaches StopWorking with Started true.
                    Started = true;
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    // The get timer is created before the send timer, with a short pause between
                    // them.
                    InitializeConnection();

                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();

                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
                // Any start-up exception is logged and the server is stopped.
                StopWorking();
            }
            GC.Collect();
        }
        /// <summary>
        /// Clears Started and deviceBusy, then stops and drops all three timers. Nothing happens
        /// when the server is not started.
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
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
            }

            GC.Collect();
        }
        public override void Init()
        {
            base.Init();
        }
        /// <summary>
        /// Re-runs the global warehouse initialisation with true; the service clients themselves
        /// are created later, on first use.
        /// </summary>
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }       
        /// <summary>
        /// Interval: OnInterval uses SendDataInterval minutes (for example 5 gives 300000 ms),
        /// OnStart fires after 1000 ms, and every other type ticks each 60000 ms to compare the
        /// clock. Manually never starts the timer and sets Tag at once, which counts it as finished
        /// for ThreadTimerTick.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer();
            SendDataTimer.Interval = (StartTypeSendData == StartTypes.OnInterval) ? SendDataInterval * 60000 : 60000; //Интервал в минутах
            SendDataTimer.Tag = false;
            if (StartTypeSendData == StartTypes.OnStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);
            if (StartTypeSendData != StartTypes.Manually) SendDataTimer.Start(); else SendDataTimer.Tag = true;
        }
        /// <summary>
        /// Same rules as InitializeSendTimer, applied to GetDataInterval and StartTypeGetData.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer();
            GetDataTimer.Interval = (StartTypeGetData == StartTypes.OnInterval) ? GetDataInterval * 60000 : 60000; //Интервал в минутах
            GetDataTimer.Tag = false;
            if (StartTypeGetData == StartTypes.OnStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);
            if (StartTypeGetData != StartTypes.Manually) GetDataTimer.Start(); else GetDataTimer.Tag = true;
        }


        /// <summary>
        /// While a run is in progress the tick returns at once and the timer keeps going, so the
        /// run is only postponed. Otherwise the timer is stopped during the work so that a long run
        /// cannot stack up ticks behind it.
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
                    // OnStart runs once and is then marked finished through Tag.
                    case StartTypes.OnStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.OnInterval:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Runs when the tick falls inside the configured minute of the day; for
                    // example, with 14:30 set, a tick at 14:30:40 matches and one at 14:31:05 does
                    // not. The timer restarts either way.
                    case StartTypes.EveryDayTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // One-shot: runs only when date and minute both match, then marks itself
                    // finished; until that minute it keeps polling.
                    case StartTypes.EveryDayTimeAndDate:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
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
        /// Mirrors SendDataTimerTick for receiving, sharing the same deviceBusy flag, so a get tick
        /// that arrives during a send is skipped and retried on its next interval.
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
                    case StartTypes.OnStart:
                        GetDataFromERP();                        
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.OnInterval:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.EveryDayTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.EveryDayTimeAndDate:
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
        /// Supervisor tick every second: once both data timers have Tag true (finished, or set to
        /// Manually) the server stops itself. For example, send OnStart with get OnInterval never
        /// reaches that state, so the server keeps running.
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
        /// Polls up to 1000 times with 10 ms sleeps, about 10 seconds, pumping messages each time,
        /// and returns as soon as zipIsWorking is false. When no ZIP was saved the flag is already
        /// false and the first pass returns. On timeout it only logs.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Zips every file in the named exchange subfolder into
        /// ARCHIVE\&lt;folder&gt;\yyyy_MM_dd_HHmmss.zip, storing each entry under its bare file
        /// name. No ZIP is written when the folder is empty. Files are deleted afterwards only when
        /// deleteAfterOperation is true.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            String FileName = "";
            using (ZipFile z = new ZipFile())
            {
                z.SaveProgress += zip_SaveProgress;
                foreach (String FileToArchive in System.IO.Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    FileName = System.IO.Path.GetFileName(FileToArchive);
                    z.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + FileName).FileName = FileName;
                }
                if (!System.IO.Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                    System.IO.Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                if (z.Count > 0)
                    z.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
            }
            WaitForZip();
            if (deleteAfterOperation)
            {
                foreach (String FileToArchive in System.IO.Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    System.IO.File.Delete(FileToArchive);
                }
            }
        }
       
        /// <summary>
        /// Raised by ZipFile.Save; it marks zipping active on every progress event and clears the
        /// flag on Saving_Completed.
        /// </summary>
        void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType == ZipProgressEventType.Saving_Completed)
            {
                zipIsWorking = false;
            }
        }

        #region SendDataToERP
        /// <summary>
        /// Despatch advices are sent before invoices. The OUT files are archived but kept, and the
        /// running counts are appended to ServerMessage.
        /// </summary>
        private void SendDataToERP()
        {
            SelectOperations();
            MakeArchive("OUT", false);
            ServerActiveState = ServerActiveState.Started;
            ServerMessage = ServerMessage + string.Format("\r\nInvoices {0} \r\nSales {1}", invoicesCount, despatchCount);
        }
        private void SelectOperations()
        {
            SelectDespatchAdvices();
            SelectInvoices();
        }
        /// <summary>
        /// Selects sale operations (OperType 2) whose note has neither processed marker. For each
        /// one it fills an EDI despatch advice, sets ShipFrom from the waybill service user check,
        /// writes the XML to OUT, marks the operation as processed, keeps a copy, and posts the
        /// document with save_waybill.
        /// </summary>
        private void SelectDespatchAdvices()
        {
            var dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.OperType, a.Acct, a.Note, a.PartnerID FROM operations a WHERE a.Note NOT LIKE '%ProcessedRevenueDESADV%' AND a.Note NOT LIKE '%ProcessedRevenueINVOICE%' AND a.OperType = 2", "operations");
            if (dataset.Tables[0].Rows.Count<1) return;
            foreach (DataRow operationtable in dataset.Tables[0].Rows)
            {
                despatchCount++;
                // The tick count makes the marker and copy name unique per document and ties the
                // rewritten note to the DESADV copy in XmlDatabaseFolder.
                string xmlfilename = DateTime.Now.Ticks.ToString();
                EDIDocument ediDocument = new EDIDocument("DespatchAdvice");
                ediDocument.mainOperationNumber = Convert.ToInt32(operationtable["Acct"]);
                ediDocument.mainOperationType = MIOperation.Sale;

                ediDocument.XmlDatabaseFolder = XmlDatabaseFolder;
                ediDocument.FillOperation();
                // Type 1 also creates wService, which save_waybill below depends on.
                int[] UN_AND_SU = Get_SELLER_UN_ID_AND_S_USER_ID(1);
                ediDocument.Parties.ShipFrom.ILN = UN_AND_SU[0].ToString();
                ediDocument.Parties.ShipFrom.TaxID = UN_AND_SU[1].ToString();
                ediDocument.WriteDocumentToXml(folderToWrite);
                string note = operationtable["Note"].ToString();
                // The old note is cut to 200 characters before the marker is prepended. For
                // example, note abc becomes ProcessedRevenueDESADV<ticks>;abc, and single quotes
                // are doubled to keep the SQL literal intact.
                if (note.Length > 200) note = note.Substring(0, 200);

                // Only the INVOICE marker excludes an operation from SelectInvoices, so an
                // operation marked here is still picked up for invoicing in the same run.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'ProcessedRevenueDESADV" + xmlfilename + ";" + note.Replace("'", "''") + "' WHERE operations.OperType = 2 AND operations.Acct = " + operationtable["Acct"].ToString() + "");
                File.Copy(ediDocument.XmlFileName, XmlDatabaseFolder + "\\DESADV" + xmlfilename + ".xml", true);

                string login = StringOption0;
                string password = StringOption1;


                // Drops the first 40 characters of the written file; the rest must parse as a
                // complete XML document for LoadXml to succeed.
                string xmlText = File.ReadAllText(ediDocument.XmlFileName, Encoding.GetEncoding(Encoding.UTF8.WebName));
                xmlText = xmlText.Remove(0, 40);
                XmlDocument doc3 = new XmlDocument();

                doc3.LoadXml(xmlText);

                // The service is called with the service user from StringOption0/1, and both the
                // document sent and the reply are logged.
                var resultNode = wService.save_waybill(login, password, doc3);

                Logger.RegisterMessage(this, string.Format("Written:\r\n {1}\r\nResult:\r\n{0}", resultNode.InnerXml, doc3.InnerXml), true);

            }
        }

        /// <summary>
        /// Joins documents to sale operations whose note lacks the INVOICE marker. Rows where the
        /// seller or buyer tax ID is blank are skipped without marking, so they are selected again
        /// on every run. Each remaining row is written as an EDI invoice, marked, copied, and then
        /// registered through the invoice service.
        /// </summary>
        private void SelectInvoices()
        {
            var dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT documents.ID, documents.Acct, documents.OperType, documents.Description FROM documents, operations WHERE operations.Note NOT LIKE '%ProcessedRevenueINVOICE%' AND operations.OperType = 2 AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType", "operations");
            if (dataset.Tables[0].Rows.Count<1) return;
            foreach (DataRow operationtable in dataset.Tables[0].Rows)
            {
                invoicesCount++;
                EDIDocument ediDocument = new EDIDocument("Invoice");
                ediDocument.mainOperationNumber = Convert.ToInt32(operationtable["Acct"]);
                ediDocument.mainOperationType = MIOperation.ProformaInvoice;
                ediDocument.mainDocumentID = Convert.ToInt32(operationtable["ID"]);
                ediDocument.XmlDatabaseFolder = XmlDatabaseFolder;
                ediDocument.UserLogin = UserLogin;
                ediDocument.UserPassword = UserPassword;
                // The current note of the sale operation is read here so that it can be kept,
                // truncated, behind the INVOICE marker.
                DataRow dataInvoice = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.Note, a.PartnerID FROM operations a WHERE a.OperType = 2 AND a.Acct = " + ediDocument.mainOperationNumber, "operations").Tables[0].Rows[0];

                string xmlfilename = DateTime.Now.Ticks.ToString();
                ediDocument.FillOperation();
                if (String.IsNullOrEmpty(ediDocument.Parties.Seller.TaxID.Trim()) || String.IsNullOrEmpty(ediDocument.Parties.Buyer.TaxID.Trim()))
                {
                    continue;
                }
                // Type 2 authenticates with UserLogin/UserPassword and also creates rService,
                // which every rService call below in this iteration relies on.
                int[] UN_AND_SU = Get_SELLER_UN_ID_AND_S_USER_ID(2);
                ediDocument.Parties.ShipFrom.ILN = UN_AND_SU[0].ToString();
                ediDocument.Parties.ShipFrom.TaxID = UN_AND_SU[1].ToString();
                ediDocument.WriteDocumentToXml(folderToWrite);
                string note = dataInvoice["Note"].ToString();
                if (note.Length > 200) note = note.Substring(0, 200);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'ProcessedRevenueINVOICE" + xmlfilename + ";" + note.Replace("'", "''") + "' WHERE operations.OperType = 2 AND operations.Acct = " + operationtable["Acct"].ToString() + "");
                File.Copy(ediDocument.XmlFileName, XmlDatabaseFolder + "\\INVOICE" + xmlfilename + ".xml", true);                

                string login = StringOption0;
                string password = StringOption1;
                bool result = false;        
                int j_su_id = 0;
                string temp;
                // get_ser_users yields the user id j_su_id that the later calls need;
                // update_ser_user then registers the service user from StringOption0/1 with this
                // machine's IP as reported by the service.
                var get_ser_user = rService.get_ser_users(UserLogin, UserPassword, out j_su_id);
                result = rService.update_ser_user(UserLogin, UserPassword, rService.what_is_my_ip(), "my shop", login, password);
                // Seller and buyer are resolved to service unit ids from their company
                // registration numbers.
                int seller_un_id = rService.get_un_id_from_tin(j_su_id, ediDocument.Parties.Seller.CompanyRegistrationNumber, login, password, out temp);
                int buyer_un_id = rService.get_un_id_from_tin(j_su_id, ediDocument.Parties.Buyer.CompanyRegistrationNumber, login, password, out temp);
                int record_id = 0; // отримання з потрібного сервісу
                int b_su_un = 0;

                // When the buyer has service user notes, the first column of the first row is
                // passed as b_su_un; otherwise 0 is sent.
                var get_ser_user_notes = rService.get_ser_users_notes(ediDocument.Parties.Buyer.CompanyRegistrationNumber); //Notes of users
                if(get_ser_user_notes.Rows.Count!=0)
                    b_su_un = Convert.ToInt32(get_ser_user_notes.Rows[0][0]);
                
                // save_invoice returns the new invoice id through record_id, and each line is then
                // stored under that id. A failed line is logged and the loop continues; a failed
                // header is logged and no lines are sent.
                result = rService.save_invoice(j_su_id, ref record_id, DateTime.Now, seller_un_id, buyer_un_id, "", DateTime.Now, b_su_un, login, password);

                if (result)
                {
                    foreach (EDIDocument.LineItem item in ediDocument.LineItems)
                    {
                        int l_record_id = 0;
                        result = rService.save_invoice_desc(j_su_id, ref l_record_id, login, password, record_id, item.Line_Item.ItemDescription, item.Line_Item.UnitOfMeasure, Convert.ToDecimal(item.Line_Item.InvoiceQuantity), Convert.ToDecimal(item.Line_Item.GrossAmount), Convert.ToDecimal(item.Line_Item.TaxAmount), 0, 0);
                        if (!result)
                        {
                            Logger.RegisterMessage(this, string.Format("ediDocument.mainOperationNumber {4}, record_id {0}, ref_invoice_number {1}, item.Line_Item.ItemDescription{2}, item.Line_Item.UnitOfMeasure {3}", l_record_id, record_id, item.Line_Item.ItemDescription, item.Line_Item.UnitOfMeasure, ediDocument.mainOperationNumber), true);
                        }
                    }
                }
                else
                {
                    Logger.RegisterMessage(this, string.Format("ediDocument.mainOperationNumber {4}, ref_invoice_number {0}, seller_id {1}, buyer_id {2}, b_su_un {3}", record_id, seller_un_id, buyer_un_id, b_su_un, ediDocument.mainOperationNumber), true);
                }

            }
        }
        #endregion


        #region GetDataFromERP
        /// <summary>
        /// Fetches buyer waybills from the date stored under ServerName + LastWayBillDate, falling
        /// back to the default literal when the property is missing. It then downloads each waybill
        /// in full, keeps a raw copy, and imports the collected list.
        /// </summary>
        private void GetDataFromERP()
        {
            string login = StringOption0;
            string password = StringOption1;
            ConnectToHostWService();
            XmlNode service_users = wService.get_service_users(UserLogin, UserPassword);
            
            string lastWayBillDate = GlobalData.GetApplicationProperty(ServerName+"LastWayBillDate", "2015-01-01");

            string currentDate = DateTime.Now.ToString("yyyy-MM-dd");
            // The stored date is the only filter passed; every other argument is null.
            XmlNode data = wService.get_buyer_waybills(login, password, null, null, null, null, null, null, Convert.ToDateTime(lastWayBillDate), null, null, null, null, null, null, null, null, null, null);
            
            XmlSerializer serializer = new XmlSerializer(typeof(WAYBILLS));
            XmlSerializer serializer2 = new XmlSerializer(typeof(WAYBILL));

            WAYBILLS waybills = new WAYBILLS();            

            // The returned list items are wrapped in an ArrayOfWAYBILL root so the collection can
            // be deserialized in one call.
            string xmlFromStorage = "<?xml version=\"1.0\" encoding=\"utf-8\"?><ArrayOfWAYBILL>" + data.InnerXml + "</ArrayOfWAYBILL>";
            WAYBILLS list = (WAYBILLS)serializer.Deserialize(new StringReader(xmlFromStorage));
            
            // The list entries are only used for their IDs; get_waybill returns the full record,
            // goods included, which is saved to XmlDatabaseFolder under a timestamp name and
            // deserialized as a WAYBILL.
            foreach (WAYBILL item in list)
            {
                data = wService.get_waybill(login, password, Convert.ToInt32(item.ID));
                xmlFromStorage = "<?xml version=\"1.0\" encoding=\"utf-8\"?><WAYBILL>" + data.InnerXml + "</WAYBILL>";
                File.WriteAllText(Path.Combine(XmlDatabaseFolder, DateTime.Now.ToString("yyyyMMddHHmmssssss") + ".xml"), xmlFromStorage);
                serializer2 = new XmlSerializer(typeof(WAYBILL));
                waybills.Add((WAYBILL)serializer2.Deserialize(new StringReader(xmlFromStorage)));
            }
            if (waybills.Count > 0)
            {
                // The next start date is the CREATE_DATE of the last waybill minus one day, so a
                // last waybill created on day D stores D-1 and the next query overlaps by a day.
                // Repeats are skipped by the DeliveryExist check in SaveOrder. When nothing was
                // returned the stored date stays as it was.
                currentDate = Convert.ToDateTime(waybills[waybills.Count - 1].CREATE_DATE).AddDays(-1).ToString("yyyy-MM-dd");
                GlobalData.UpdateProperty(ServerName + "LastWayBillDate", currentDate);
                ImportWayBills(waybills);
            }
        }

        /// <summary>
        /// SaveCustomer runs before SaveOrder because SaveOrder builds the delivery from
        /// WHPro.partners.Partner, the shared current-partner slot that SaveCustomer works on.
        /// </summary>
        private void ImportWayBills(WAYBILLS waybills)
        {
            foreach (WAYBILL xitem in waybills)
            {
                WAYBILL customer = xitem;
                SaveCustomer(customer);

                WAYBILL order = xitem;
                SaveOrder(order);
            }
        }


        /// <summary>
        /// XmlSerializer model of one waybill; every public field maps to a child element of the
        /// same name and is kept as text, so numbers and dates are converted only where they are
        /// used.
        /// </summary>
        public class WAYBILL
        {
            public string ID;
            public string TYPE;
            public string CREATE_DATE;
            public string BUYER_TIN;
            public string BUYER_NAME;
            public string SELLER_NAME;
            public string SELLER_TIN;
            public string START_ADDRESS;
            public string END_ADDRESS;
            public string DRIVER_TIN;
            public string DRIVER_NAME;
            public string TRANSPORT_COAST;
            public string STATUS;
            public string ACTIVATE_DATE;
            public string FULL_AMOUNT;
            public string CAR_NUMBER;
            public string WAYBILL_NUMBER;
            public string S_USER_ID;
            public string BEGIN_DATE;
            public string IS_CONFIRMED;
            public string IS_CORRECTED;
            public string SELLER_ST;
            [XmlElement("SUB_WAYBILLS")]
            public SubWayBillsList SUB_WAYBILLS;
            [XmlElement("GOODS_LIST")]
            public GoodsList GOODS_LIST;



            public string CHEK_BUYER_TIN;
            public string CHEK_DRIVER_TIN;
            public string RECEPTION_INFO;
            public string RECEIVER_INFO;
            public string DELIVERY_DATE;
            public string SELER_UN_ID;
            public string PAR_ID;
            public string CLOSE_DATE;
            public string TRAN_COST_PAYER;
            public string TRANS_ID;
            public string TRANS_TXT;
            public string COMMENT;
            /// <summary>
            /// XmlElement on the list makes repeated GOODS elements sit directly inside GOODS_LIST.
            /// The constructor gives an empty list when the wrapper has no children.
            /// </summary>
            public class GoodsList
            {
                [XmlElement("GOODS")]
                public List<GOODS> goods;
                public GoodsList()
                {
                    this.goods = new List<GOODS>();
                }
            };
            /// <summary>
            /// Same pattern for SUB_WAYBILL elements inside SUB_WAYBILLS.
            /// </summary>
            public class SubWayBillsList
            {
                [XmlElement("SUB_WAYBILL")]
                public List<SUB_WAYBILL> subWaybills;
                public SubWayBillsList()
                {
                    this.subWaybills = new List<SUB_WAYBILL>();
                }
            };
            public class GOODS
            {
                public string ID;
                public string W_NAME;
                public string UNIT_ID;
                public string QUANTITY;
                public string PRICE;
                public string AMOUNT;
                public string BAR_CODE;
                public string QUANTITY_EXT;// количество у получателя
            };
            public class SUB_WAYBILL
            {
                public string ID;
                public string WAYBILL_NUMBER;
            };
        };
        /// <summary>
        /// Collection type deserialized in GetDataFromERP and passed to ImportWayBills.
        /// </summary>
        public class WAYBILLS : List<WAYBILL>
        {
        };

        /// <summary>
        /// Adds the waybill's seller as a partner when no partner has its TIN in Bulstat. It
        /// returns quietly when the TIN, name or SELER_UN_ID is empty or the warehouse objects are
        /// not ready.
        /// </summary>
        public void SaveCustomer(WAYBILL customer)
        {
            if (customer == null) return;
            if (string.IsNullOrEmpty(customer.SELLER_TIN)) return;
            if (string.IsNullOrEmpty(customer.SELLER_NAME)) return;
            if (string.IsNullOrEmpty(customer.SELER_UN_ID)) return;
            if (WHPro == null) return;
            if (WHPro.dbApp == null) return;
            if (WHPro.config == null) return;
            if (WHPro.partners == null) return;
            
            try
            {
                // The lookup syntax depends on the database: MySql takes LIMIT 1, the others take
                // TOP 1. The TIN's quotes are doubled for the literal.
                var id = WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MySql ? null : WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE Bulstat = '" + customer.SELLER_TIN.Replace("'", "''") + "'");
                if (WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MySql)
                {
                    id = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE Bulstat = '" + customer.SELLER_TIN.Replace("'", "''") + "' LIMIT 1");
                }
                int idNum = 0;
                // A missing or non-numeric id becomes 0, which is then searched like any other id.
                if (id == null || !int.TryParse(id.ToString(), out idNum)) idNum=0;
                
                if (WHPro.partners.Find(idNum) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Nothing)
                {
                    // A new partner takes SELER_UN_ID as Code, the seller name as Company and
                    // Search, and the TIN as Bulstat; most text fields are filled with a single
                    // space, and the type is both customer and supplier.
                    Telbebex.Common.CommonModule.TPartner partner = new Telbebex.Common.CommonModule.TPartner();
                    partner.Code = customer.SELER_UN_ID;
                    partner.Company = customer.SELLER_NAME;
                    partner.Bulstat = customer.SELLER_TIN; 
                    partner.Address = " ";
                    partner.Phone = " ";
                    partner.Fax = " ";
                    partner.email = " ";
                    partner.TaxNo = " ";
                    partner.MOL = " ";
                    partner.City = " ";
                    partner.Search = partner.Company;
                    partner.DisplayAddress = " ";
                    partner.DisplayCompany = " ";
                    partner.DisplayCity = " ";
                    partner.DisplayPhone = " ";
                    partner.DisplayMOL = partner.MOL;
                    partner.GroupID = -1;
                    partner.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.PriceIn1;
                    partner.Discount = 0;
                    partner.BankAcct = " ";
                    partner.BankCode = " ";
                    partner.BankName = " ";
                    partner.BankVATAcct = " ";
                    partner.Type = Telbebex.Common.CommonModule.PartnerType.BothCustomerAndSupplier;
                    partner.Note1 = "";
                    partner.Note2 = " ";
                    partner.IsVeryUsed = true;
                    partner.Disabled = false;
                    partner.CardNumber = " ";
                    WHPro.partners.Partner = partner;
                    bool result = WHPro.partners.Add();
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message + "\r\nPartner.Company:" + WHPro.partners.Partner.Company + "\r\nCustomer TIN:" + customer.SELLER_TIN);
            }
        }
        /// <summary>
        /// Saves a waybill as a delivery in ServerObject, falling back to object 1 when it is not
        /// found. It returns true without saving when a delivery note already starts with
        /// Document&lt;number&gt;; — for number 123 the prefix Document123; does not match
        /// Document1234; because of the semicolon.
        /// </summary>
        public bool SaveOrder(WAYBILL order)
        {
            if (WHPro.objects.Find(ServerObject) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Nothing) WHPro.objects.Find(1);
            string docComment = "Document" + order.WAYBILL_NUMBER + ";";
            if (DeliveryExist(docComment)) return true;
            operation = new DeliveryOperation(WHPro);
            ((DeliveryOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);

            operation.baseOperation.DocDate = DateTime.Now;
            operation.baseOperation.DocNote = "Document" + order.WAYBILL_NUMBER + ";";

            double DocTotal = Convert.ToDouble(order.FULL_AMOUNT);
            double priceKoef = 1;

            foreach (WAYBILL.GOODS good in order.GOODS_LIST.goods)
            {
                int goodID = GetGoodID(good);
                WHPro.goods.Find(goodID);
                double retailPrice = Convert.ToDouble(good.PRICE) * priceKoef;
                double quantity = Convert.ToDouble(good.QUANTITY);
                string serialNumber = "";
                string batchNumber = "";
                string date = "";
                // In the EnterpriseStoks work method, lines get batch NA since the waybill carries
                // no batch.
                if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.EnterpriseStoks)
                    if (string.IsNullOrEmpty(batchNumber)) batchNumber = "NA";
                // If the good cannot be added by its id, the line is added as good 1 with the same
                // quantity and price.
                if (!operation.AddByID(goodID, (double)quantity, (double)retailPrice, batchNumber, serialNumber, date))
                    operation.AddByID(1, (double)quantity, (double)retailPrice, batchNumber, serialNumber, date);                
            }
            if (operation.Save()) {
                return true;
            }
            else
            {
                // On a failed save the offending column name is shown in a message box and false
                // is returned.
                if (operation.InvalidData != null) MessageBox.Show(operation.InvalidData.Value.ColumnName);
                return false;
            }
        }

        private bool SaleExist(string id)
        {
            var dataset = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note LIKE '" + id.Replace("'", "''") + "%'", "operations");
            return (dataset.Tables[0].Rows.Count > 0);
        }
        /// <summary>
        /// True when any delivery (OperType 1) has a note starting with the given text; the text's
        /// quotes are doubled for the LIKE pattern.
        /// </summary>
        private bool DeliveryExist(string id)
        {
            var dataset = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 1 AND a.Note LIKE '" + id.Replace("'", "''") + "%'", "operations");
            return (dataset.Tables[0].Rows.Count > 0);
        }

        /// <summary>
        /// Finds a good whose Code equals the waybill good ID, whose Barcode1 or Barcode2 equals
        /// BAR_CODE, or whose Barcode3 contains it, and returns the first match, or 1 when that
        /// match has a null ID. With no match a new stockable good is created and its new ID is
        /// returned.
        /// </summary>
        private int GetGoodID(WAYBILL.GOODS parameter)
        {
            int goodID = 1;
            var goodsDataset = WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE Code = '" + parameter.ID + "' OR Barcode1 ='" + parameter.BAR_CODE + "' OR  Barcode2 ='" + parameter.BAR_CODE + "' OR Barcode3 LIKE '%" + parameter.BAR_CODE + "%' " , "goods");
            if (goodsDataset.Tables[0].Rows.Count > 0)
            {
                if (goodsDataset.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                goodID = Convert.ToInt32(goodsDataset.Tables[0].Rows[0]["ID"]);
            }
            else
            {
                Telbebex.Common.CommonModule.TGood good = new Telbebex.Common.CommonModule.TGood();
                good.Name = parameter.W_NAME;
                good.Code = parameter.ID;
                good.DisplayName = parameter.W_NAME;
                good.GroupID = -1;
                good.IsRecipe = false;
                good.IsVeryUsed = false;
                good.Measure1 = "pcs";
                good.Measure2 = "pcs";
                good.MinQtty = 0;
                good.NominalQtty = 0;
                good.PriceIn = 0;
                good.PriceOut = 0;
                good.PriceOut1 = 0;
                // The waybill price goes into PriceOut2 only; every other price is 0.
                good.PriceOut2 = Convert.ToDouble(parameter.PRICE);
                good.PriceOut3 = 0;
                good.PriceOut4 = 0;
                good.PriceOut5 = 0;
                good.PriceOut6 = 0;
                good.PriceOut7 = 0;
                good.PriceOut8 = 0;
                good.PriceOut9 = 0;
                good.PriceOut10 = 0;
                good.Ratio = 1;
                good.BarCode1 = parameter.BAR_CODE;
                good.BarCode2 = " ";
                good.BarCode3 = " ";
                good.Catalog1 = " ";
                good.Catalog2 = " ";
                good.Catalog3 = " ";

                good.Type = Telbebex.Common.CommonModule.GoodType.Stockable;
                good.VATGroupID = 1;
                GlobalData.WHPro.goods.Good = good;
                GlobalData.WHPro.goods.Add();
                goodID = WHPro.goods.Good.ID;
                // In the EnterpriseStoks and OneWarehouse work methods, the new good also gets a
                // zero-priced delivery of 1000000 units with batch NA from partner 1 into the
                // server's object.
                if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.EnterpriseStoks || WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.OneWarehouse)
                {
                    var adv = new DeliveryOperation(WHPro);
                    WHPro.partners.Find(1);
                    if (WHPro.objects.Find(ServerObject) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Nothing) WHPro.objects.Find(1);
                    adv.Init(WHPro.partners.Partner, WHPro.objects.Object);
                    adv.AddByID(goodID, 1000000, 0, "NA", "", "");
                    adv.Save();adv.Clear();
                }
            }
            return goodID;
        }
        #endregion

        private void SetUsers()
        {
            ConnectToHostRService();
            int j_su_id = 0;
            int seller_un_id = 0;
            int record_id = 156;
            int b_su_un = 0;
            string temp;

            string login1 = "<service-user>";
            string password1 = "<service-password>";
            bool reslt = rService.chek(login1, password1, ref j_su_id, out seller_un_id);
            int un_id1 = rService.get_un_id_from_user_id(j_su_id, login1, password1);
            string organisationName = rService.get_org_name_from_un_id(j_su_id, un_id1, login1, password1);
            int hs_seller_un_id1 = rService.get_un_id_from_tin(j_su_id, "000000001", login1, password1, out temp);
            int hs_buyer_un_id1 = rService.get_un_id_from_tin(j_su_id, "000000002", login1, password1, out temp);

            reslt = rService.save_invoice(j_su_id, ref record_id, Convert.ToDateTime("2013-06-12"), hs_buyer_un_id1, hs_seller_un_id1, "", Convert.ToDateTime("2013-06-12"), j_su_id, login1, password1);
        }

        /// <summary>
        /// Returns a two-element array [unit id, service user id] for ShipFrom. Type 1 asks the
        /// waybill service using the StringOption0/1 service user; type 2 asks the invoice service
        /// using UserLogin/UserPassword, where get_ser_users fills the user id that chek then takes
        /// by ref. A failed check, or any other type, yields zeros, which reach ShipFrom as "0".
        /// </summary>
        private int[] Get_SELLER_UN_ID_AND_S_USER_ID(int type)
        {
            int[] UN_AND_SU = new int[2];
            bool RESULT_OPERATION = false;
            switch (type)
            {
                case 1:
                    ConnectToHostWService();
                    RESULT_OPERATION = wService.chek_service_user(StringOption0, StringOption1, out UN_AND_SU[0], out UN_AND_SU[1]);                    
                    break;
                case 2:
                    ConnectToHostRService();
                    var get_ser_user = rService.get_ser_users(UserLogin, UserPassword, out UN_AND_SU[1]);
                    RESULT_OPERATION = rService.chek(UserLogin, UserPassword, ref UN_AND_SU[1], out UN_AND_SU[0]);
                    break;
            }           
            return (RESULT_OPERATION) ? UN_AND_SU : new int[2]; ;
        }

        private int GetUniqueNumber(string data)
        {
            ConnectToHostRService();
            int sellerID = 0;
            string temp = "";
            var get_ser_user = rService.get_ser_users(UserLogin, UserPassword, out sellerID);
            sellerID = rService.get_un_id_from_tin(sellerID, data, UserLogin, UserPassword, out temp);
            return sellerID;
        }

        private void SetUsersW()
        {
            ConnectToHostWService();
            string my_ip = wService.what_is_my_ip();
            bool rezult = wService.create_service_user(UserLogin, UserPassword, my_ip, "my shop3", "<new-service-user>", "<new-service-password>");
            XmlNode service_users = wService.get_service_users(UserLogin, UserPassword);
            string UN_ID = "";
            string TIN = "";
            foreach (XmlNode item in service_users.ChildNodes)
            {
                UN_ID = "";
                TIN = "";
            }


            int j_su_id = 0;
            int seller_un_id = 0;
            int record_id = 156;
            int b_su_un = 0;
            string temp;

            string login1 = "<service-user>";
            string password1 = "<service-password>";
            rezult = rService.chek(login1, password1, ref j_su_id, out seller_un_id);
            int un_id1 = rService.get_un_id_from_user_id(j_su_id, login1, password1);
            string organisationName = rService.get_org_name_from_un_id(j_su_id, un_id1, login1, password1);
            int hs_seller_un_id1 = rService.get_un_id_from_tin(j_su_id, "000000001", login1, password1, out temp);
            int hs_buyer_un_id1 = rService.get_un_id_from_tin(j_su_id, "000000002", login1, password1, out temp);

            rezult = rService.save_invoice(j_su_id, ref record_id, Convert.ToDateTime("2013-06-12"), hs_buyer_un_id1, hs_seller_un_id1, "", Convert.ToDateTime("2013-06-12"), j_su_id, login1, password1);
        }

        /// <summary>
        /// Creates the invoice client once, at HTTPAddress when one is set and otherwise with the
        /// default constructor; a later change of HTTPAddress does not replace an existing client.
        /// </summary>
        void ConnectToHostRService()
        {
            if (rService == null)
                rService = String.IsNullOrEmpty(HTTPAddress) ? new NtosService() : new NtosService(HTTPAddress);            
        }

        /// <summary>
        /// Same lazy creation for the waybill client.
        /// </summary>
        void ConnectToHostWService()
        {
            if (wService == null)
                wService = String.IsNullOrEmpty(HTTPAddress) ? new WayBills() : new WayBills(HTTPAddress);            
        }

        /// <summary>
        /// Also used as the key into GlobalTranslateManager in Initialize.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}
