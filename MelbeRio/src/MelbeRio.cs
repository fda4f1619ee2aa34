/*
 * Runs an electronic-invoice exchange server on top of DeviceServer. Starting it prepares the
 * exchange and XML-database folders, initializes the warehouse backend and starts three WinForms
 * timers. The send timer exports unprocessed sales documents as invoice XML. Under the INET
 * interface it also uploads them over HTTP, then marks them processed and zips the OUT folder. The
 * get timer downloads invoices over HTTP and turns each one into an operation. Both tick handlers
 * share the deviceBusy flag and mark their timer's Tag true once it will not run again; a
 * one-second watchdog stops the server when both Tags are true.
 */
using System;
using System.IO;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using System.Collections.Generic;
using JalreTia;
using JalreTia.Managers;
using Ionic.Zip;
#pragma warning disable 618

namespace MelbeRio
{
    /// <summary>
    /// Registered under SERVER_TYPE_NAME, which ToString returns and which Initialize uses as the
    /// key for its translation entries.
    /// </summary>
    public class MelbeRio : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "ValroRex Electronic Invoices";

        /// <summary>
        /// Set in StartWorking to the working folder plus XMLDatabaseECODE. Each exported invoice
        /// is copied here, and it is passed to every EDIDocument; the despatch builder loads ORDER
        /// files from it.
        /// </summary>
        public String XmlDatabaseFolder;

        /// <summary>
        /// OUT under the exchange folder: exported XML is written here and then archived.
        /// </summary>
        private string folderToWrite;
        /// <summary>
        /// IN under the exchange folder; StartWorking creates it.
        /// </summary>
        private string folderToWatch;

        /// <summary>
        /// Tag holds a bool that turns true once the timer has finished for good, and
        /// ThreadTimerTick reads it.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;

        /// <summary>
        /// Shared by both tick handlers so that one returns at once while the other is working.
        /// Application.DoEvents calls inside the work can dispatch further ticks on the same
        /// thread, so this flag is what keeps them out.
        /// </summary>
        private bool deviceBusy = false;
        /// <summary>
        /// Relative to GlobalExchangeFolder; archives go to ARCHIVE\&lt;folder&gt;.
        /// </summary>
        private String ArchiveDirectory = "ARCHIVE";
        /// <summary>
        /// Set by zip_SaveProgress and polled by WaitForZip.
        /// </summary>
        private bool zipIsWorking = false;

        /// <summary>
        /// Reset in StartWorking. Downloads increment ordersCount or receivingCount, invoice
        /// exports increment invoicesCount, and despatch exports increment despatchCount.
        /// </summary>
        private int ordersCount;
        private int invoicesCount;
        private int despatchCount;
        private int receivingCount;

        /// <summary>
        /// Each marker is searched for as a plain substring in HTTP responses, and any hit marks
        /// the response as failed. Initialize fills the list, so it must run before any send or
        /// get.
        /// </summary>
        private List<string> errorCodes;
        ///<summary>
        ///Constructor
        ///</summary>
        public MelbeRio()
        {
            //Initialize default properties
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _Interface = true;
            _GlobalExchangeFolder = true;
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
            _UserLogin = true;
            _UserPassword = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _FTPServerAddress = true;
            _FTPServerPort = true;
            _HTTPAddress = true;

            LicenseRequired = true;

            MultiDevice = false;
            _ServerObject = true;

            // Of these interfaces, only INET triggers an upload in SelectInvoices.
            SupportedInterfaces = new List<Interfaces>()
            {
                Interfaces.FTP,
                Interfaces.INET
            };

            // GetName().ToString() gives the full assembly name: name, version, culture and public
            // key token.
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        public override void Initialize()
        {
            // The list is rebuilt on every call, so calling Initialize again does not duplicate
            // entries.
            errorCodes = new List<string>();
            errorCodes.Add("<errcode>500</errcode>");
            errorCodes.Add("<errcode>501</errcode>");
            errorCodes.Add("<errcode>701</errcode>");
            errorCodes.Add("<errcode>702</errcode>");
            errorCodes.Add("<errcode>900</errcode>");
            errorCodes.Add("<errcode>901</errcode>");
            errorCodes.Add("<errcode>902</errcode>");
            errorCodes.Add("<errcode>903</errcode>");
            errorCodes.Add("<errcode>904</errcode>");
            errorCodes.Add("<errcode>1000</errcode>");
            errorCodes.Add("<errcode>1001</errcode>");
            errorCodes.Add("<errcode>1002</errcode>");
            errorCodes.Add("<errcode>1003</errcode>");
            errorCodes.Add("<errcode>1004</errcode>");
            errorCodes.Add("<errcode>2000</errcode>");
            // Each label is removed before it is added, so the new text replaces whatever was
            // stored under that key, for all four languages.
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Add("StringOption0", "Открытый ключ");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("StringOption0", "Публичния ключ");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Add("StringOption0", "Public key");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Add("StringOption0", "Public key");
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Add("StringOption1", "Закрытый ключ");
            GlobalData.GlobalTranslateManager[this.ToString()].bg.Add("StringOption1", "Частния ключ");
            GlobalData.GlobalTranslateManager[this.ToString()].en.Add("StringOption1", "Private key");
            GlobalData.GlobalTranslateManager[this.ToString()].ro.Add("StringOption1", "Private key");
        }

        public override void StartWorking()
        {
            // The counters are reset before the Started check, so they are cleared even when the
            // server is already running.
            ordersCount = 0;
            invoicesCount = 0;
            despatchCount = 0;
            receivingCount = 0;
            base.StartWorking();
            try
            {
                // Because of this guard, a second call changes nothing apart from the counter
                // reset.
                if (!Started)
                {
                    // With the ECODEDataExchange interface, the exchange folder is forced to
                    // ExchangeECODE under the working folder, replacing the configured value.
                    if (Interface == Interfaces.ECODEDataExchange)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "ExchangeECODE";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                
                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";
                    XmlDatabaseFolder = GlobalData.AppWorkingFolder + "XMLDatabaseECODE";

                    if (!Directory.Exists(XmlDatabaseFolder)) Directory.CreateDirectory(XmlDatabaseFolder);
                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    // Leaves exactly one trailing slash, for example "base//" becomes "base/", so
                    // the "invoice/..." suffixes appended later form a single path.
                    HTTPAddress = HTTPAddress.TrimEnd('/') + "/";

                    GlobalData.WHProInit(true);
                    // If backend initialization leaves WHPro null, the method returns with Started
                    // still false and creates no timers.
                    if (GlobalData.WHPro == null) return;
                    GlobalData.WHPro.LoadGoods();
                    Started = true;
                    // ThreadTimerTick reads both data timers, so they must exist before the
                    // message loop runs again; this method creates both before it returns.
                    ThreadTimer = new Timer {Interval = 1000};
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();
                    // This repeats the WHProInit(true) call made above.
                    InitializeConnection();
                    InitializeGetTimer();
                    // Staggers the creation of the get timer and the send timer by 100 ms.
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                // Any failure stops the server; StopWorking does nothing if Started never became
                // true.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }

            GC.Collect();
        }

        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    // Clearing deviceBusy here lets a later start run ticks again, even if a tick
                    // failed midway.
                    Started = false;
                    deviceBusy = false;
                    base.StopWorking();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    // Nulling the timers makes the next StartWorking build fresh ones with fresh
                    // handlers.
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
            // Only re-runs the backend initialization.
            GlobalData.WHProInit(true);
        }

        private void InitializeSendTimer()
        {
            // TimerRepeating uses minutes times 60000, so an interval of 5 gives 300000 ms. Daily
            // and Once poll every 60000 ms so their HH:mm comparison gets a chance each minute.
            // Immediately fires after 1000 ms. NeverRun leaves the timer stopped with Tag true, so
            // the watchdog counts it as finished.
            SendDataTimer = new Timer {Interval = StartTypeSendData == StartTypes.TimerRepeating ? SendDataInterval*60000 : 60000, Tag = false};
            if (StartTypeSendData == StartTypes.Immediately) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (StartTypeSendData != StartTypes.NeverRun) SendDataTimer.Start(); else SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            // Same scheme as the send timer, using GetDataInterval and StartTypeGetData.
            GetDataTimer = new Timer {Interval = StartTypeGetData == StartTypes.TimerRepeating ? GetDataInterval*60000 : 60000, Tag = false};
            if (StartTypeGetData == StartTypes.Immediately) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.NeverRun) GetDataTimer.Start(); else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// The timer is stopped during the work and restarted only by the repeating, daily and
        /// not-yet-matched once cases, so a run never overlaps its own next tick.
        /// </summary>
        private void SendDataTimerTick(Object sender, EventArgs e)
        {
            try
            {
                // Returns without stopping the timer, so a tick skipped while busy is retried at
                // the next interval.
                if (deviceBusy) return;
                deviceBusy = true;
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    case StartTypes.Immediately:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.TimerRepeating:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.TimerDaily:
                        // The comparison is made at minute precision: with TimeToSendData at
                        // 14:30, the tick that reads 14:30 runs the export. The timer restarts
                        // either way.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.TimerOnce:
                        // A one-shot run fires only in the exact matching minute. After that Tag
                        // is set so the watchdog can stop the server; until then the timer is restarted.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
                // Cleared only on success; after an exception, StopWorking resets the flag.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // After an exception the timer stays stopped and the whole server is stopped.
                StopWorking();
            }
        }

        /// <summary>
        /// Mirrors SendDataTimerTick, using the get settings and GetDataFromERP.
        /// </summary>
        private void GetDataTimerTick(Object sender, EventArgs e)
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
                    case StartTypes.TimerRepeating:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.TimerDaily:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.TimerOnce:
                        // Until a tick falls inside that exact date and minute, the timer keeps
                        // polling and Tag stays false, so the watchdog keeps the server running.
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
        /// Stops itself while checking and restarts unless both timers are done. For example, with
        /// send set to Immediately and get set to NeverRun, the server stops within a second after
        /// the first send.
        /// </summary>
        private void ThreadTimerTick(Object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            if ((bool) SendDataTimer.Tag && (bool) GetDataTimer.Tag) StopWorking(); else ThreadTimer.Start();
        }

        /// <summary>
        /// Polls up to 1000 times with a 10 ms sleep, about ten seconds in total, pumping messages
        /// each time. It returns as soon as zipIsWorking is false. On exhaustion it logs a timeout
        /// but still returns normally, so the caller continues.
        /// </summary>
        private void WaitForZip()
        {
            for (var i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Collects the files directly inside GlobalExchangeFolder\&lt;folder&gt;, adding each
        /// under its bare file name, and saves them as
        /// ARCHIVE\&lt;folder&gt;\yyyy_MM_dd_HHmmss.zip. GetFiles is not recursive, so
        /// partner-group subfolders are left out. An empty folder produces no zip, but the archive
        /// directory is still created.
        /// </summary>
        private void MakeArchive(string folderToArchive, Boolean deleteAfterOperation)
        {
            string fileNameToArchive = "";
            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                var filesToZip = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                for (var i = 0; i < filesToZip.Length; i++) 
                {
                    fileNameToArchive = filesToZip[i];
                    fileNameToArchive = Path.GetFileName(fileNameToArchive);
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + fileNameToArchive).FileName = fileNameToArchive;
                }
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive)) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                if (zip.Count > 0) zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
            }
            WaitForZip();
            if (!deleteAfterOperation) return;
            // Deletes only the top-level files, the same set that was archived, unless files
            // arrived in the meantime.
            var files = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
            for (var i = 0; i < files.Length; i++)
            {
                string file = files[i];
                File.Delete(file);
            }
        }

        /// <summary>
        /// Sets the flag on every progress event and clears it only on Saving_Completed.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;
        }

        private void SendDataToERP()
        {
            // Exports first, then archives OUT without deleting it, then reports the server as
            // idle.
            SelectOperations();
            MakeArchive("OUT", false);
            ServerActiveState = ServerActiveState.Idle;
        }

        private void SelectOperations()
        {
            // Runs only the invoice export.
            SelectInvoices();
        }

        /// <summary>
        /// Picks OperType 2 operations whose Note starts with ORDER. Stripping ORDER gives the
        /// order number, so "ORDER123" becomes "123" and ORDER123.xml is loaded from the XML
        /// database.
        /// </summary>
        private void SelectDespatchAdvices()
        {
            string ps = "";
            DataSet dsOpers = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.OperType, a.Acct, a.Note, a.PartnerID FROM operations a WHERE a.Note LIKE 'ORDER%' AND a.OperType = 2", "operations");
            if (dsOpers.Tables[0].Rows.Count < 1) return;

            foreach (DataRow drOper in dsOpers.Tables[0].Rows)
            {
                despatchCount++;
                string originalOrderNumber = drOper["Note"].ToString().Replace("ORDER", "");
                EDIDocument despDoc = new EDIDocument("DespatchAdvice");
                despDoc.mainOperationNumber = Convert.ToInt32(drOper["Acct"]);
                despDoc.mainOperationType = MIOperation.moOperPurchase;
                despDoc.XmlDatabaseFolder = XmlDatabaseFolder;
                despDoc.FillOperation();
                EDIDocument origOrder = new EDIDocument();
                origOrder.LoadXML(XmlDatabaseFolder + "\\ORDER" + originalOrderNumber + ".xml");

                // Copies the buyer-side references from the original order onto the despatch
                // advice.
                despDoc.Header.BuyerOrderNumber = origOrder.Header.DocumentNumber;
                despDoc.Parties.Seller.CodeByBuyer = origOrder.Parties.Seller.CodeByBuyer;
                despDoc.Parties.DeliveryPoint.ILN = origOrder.Parties.DeliveryPoint.ILN;
                despDoc.Parties.UltimateConsignee.ILN = despDoc.Parties.DeliveryPoint.ILN;
                // Each despatch line takes the buyer code, ordered quantity and unit from any
                // order line with the same EAN. When several order lines match, the last one wins;
                // lines with no match keep their own values.
                foreach (var item in despDoc.LineItems)
                {
                    foreach (var itemOrd in origOrder.LineItems)
                    {
                        if (itemOrd.Line_Item.EAN != item.Line_Item.EAN) continue;
                        item.Line_Item.BuyerItemCode = itemOrd.Line_Item.BuyerItemCode;
                        item.Line_Item.OrderedQuantity = itemOrd.Line_Item.OrderedQuantity;
                        if (!String.IsNullOrEmpty(itemOrd.Line_Item.UnitOfMeasure)) item.Line_Item.UnitOfMeasure = itemOrd.Line_Item.UnitOfMeasure;
                    }
                }

                // When the partner's group name is non-empty, the XML goes to
                // OUT\<group>\<mainDocType>, created on demand; otherwise it goes straight to OUT.
                if (AlternativeUnload)
                {
                    ps = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT a.Name FROM partnersgroups a, partners b WHERE a.ID = b.GroupID AND b.ID = " + drOper["PartnerID"]).ToString();
                    if (!String.IsNullOrEmpty(ps))
                    {
                        ps = Path.Combine(folderToWrite, ps + "\\" + despDoc.mainDocType);
                        if (!Directory.Exists(ps)) Directory.CreateDirectory(ps);
                        despDoc.WriteDocumentToXml(ps);
                    }
                    else
                    {
                        despDoc.WriteDocumentToXml(folderToWrite);
                    }
                }
                else
                {
                    despDoc.WriteDocumentToXml(folderToWrite);
                }
                // Rewrites the Note to DESADV<number>;<old note>, so it no longer starts with
                // ORDER and the selection skips it next time. Single quotes are doubled for the
                // SQL literal.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'DESADV" + originalOrderNumber.Replace("'", "''") + ";" + drOper["Note"].ToString().Replace("'", "''") + "' WHERE operations.OperType = 2 AND operations.Acct = "+ drOper["Acct"].ToString() +"");
                // Overwrites any earlier DESADV copy for the same order number.
                File.Copy(despDoc.XmlFileName, XmlDatabaseFolder + "\\DESADV" + originalOrderNumber + ".xml", true);
            }
        }

        /// <summary>
        /// Selects documents joined to OperType 2 operations whose Note lacks ProcessedIR. Rows are
        /// distinct per document, so an operation with several documents yields several invoices.
        /// </summary>
        private void SelectInvoices()
        {
            string ps = "";
            DataSet dsOpers = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT documents.ID, documents.Acct, documents.OperType, documents.Description FROM documents, operations WHERE operations.Note NOT LIKE '%ProcessedIR%' AND operations.OperType = 2 AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType", "operations");
             if (dsOpers.Tables[0].Rows.Count < 1) return;

            foreach (DataRow drOper in dsOpers.Tables[0].Rows)
            {
                invoicesCount++;
                EDIDocument invDoc = new EDIDocument("Invoice");
                invDoc.mainOperationNumber = Convert.ToInt32(drOper["Acct"]);
                invDoc.mainOperationType = MIOperation.moOperSalesInvoice;
                invDoc.mainDocumentID = Convert.ToInt32(drOper["ID"]);
                invDoc.XmlDatabaseFolder = XmlDatabaseFolder;
                invDoc.UserLogin = UserLogin;
                invDoc.UserPassword = UserPassword;

                // Rows[0] exists because the join above only returns documents whose operation row
                // is present.
                DataRow drOpers = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.Note, a.PartnerID FROM operations a WHERE a.OperType = 2 AND a.Acct = " + invDoc.mainOperationNumber, "operations").Tables[0].Rows[0];

                // Captured once, this value names the database copy INVOICE<tick>.xml and is
                // written into the ProcessedIR note, which links the two.
                string tick = DateTime.Now.Ticks.ToString();
                invDoc.FillOperation();
                if (AlternativeUnload)
                {
                    // Convert.ToString turns a null result into an empty string, so a partner
                    // without a group falls back to OUT.
                    ps = Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT a.Name FROM partnersgroups a, partners b WHERE a.ID = b.GroupID AND b.ID = " + drOpers["PartnerID"]));
                    if (!String.IsNullOrEmpty(ps))
                    {
                        ps = Path.Combine(folderToWrite, ps + "\\" + invDoc.mainDocType);
                        if (!Directory.Exists(ps)) Directory.CreateDirectory(ps);
                        invDoc.WriteDocumentToXml(ps);
                    }
                    else
                    {
                        invDoc.WriteDocumentToXml(folderToWrite);
                    }
                }
                else
                {
                    invDoc.WriteDocumentToXml(folderToWrite);
                }
                bool hasErrorCode = false;
                // The copy is made whatever the upload result.
                File.Copy(invDoc.XmlFileName, XmlDatabaseFolder + "\\INVOICE" + tick + ".xml", true);

                if (Interface == Interfaces.INET)
                {
                    // The same code page is used to read the file and is sent as encodingResult.
                    var encoding = "windows-1251";
                    var xmlStr = File.ReadAllText(invDoc.XmlFileName, System.Text.Encoding.GetEncoding(encoding));
                    // Drops the first 40 characters before the text is posted in the content
                    // field.
                    xmlStr = xmlStr.Remove(0, 40);
                    JalreTia.WEB_Tools w = new WEB_Tools();
                    w.set_url(HTTPAddress + "invoice/XML_uploadinvoices?encodingResult=" + encoding + "&lang=en");
                    w.set_encode(encoding);
                    w.set_method("POST");
                    w.add_post_data("content", xmlStr);
                    string buffer = w.send_request();
                    // The loop does not break, so a response that holds two codes is logged twice.
                    for (int i = 0; i < errorCodes.Count; i++)
                    {
                        if (buffer.Contains(errorCodes[i]))
                        {
                            Logger.RegisterMessage(this, buffer);
                            hasErrorCode = true;
                        }
                    }
                    // After a successful upload the export leaves OUT, so the OUT archive holds
                    // only failed uploads or non-INET exports.
                    if (!hasErrorCode)
                    {
                        File.Delete(invDoc.XmlFileName);
                        File.Delete("temp.xml");
                    }
                }
                // The Note is rewritten to start with "ProcessedIR" plus the tick value, and the
                // old Note is kept after a semicolon. The selection query skips notes containing
                // ProcessedIR, so this update is what stops the same invoice from being exported
                // again on the next run. It runs only when the upload reported no error code.
                if (!hasErrorCode) GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'ProcessedIR" + tick + ";" + drOpers["Note"].ToString().Replace("'", "''") + "' WHERE operations.OperType = 2 AND operations.Acct = " + drOper["Acct"].ToString() + "");
            }
        }

        private void GetDataFromERP()
        {
            string encoding = "windows-1251";
            String tempXmlName = "temp";
            // WriteStartDocument is never called, so the file holds only the userdata element,
            // with no XML declaration.
            System.Xml.XmlWriter writer = new XmlTextWriter(tempXmlName, System.Text.Encoding.GetEncoding(encoding));
            writer.WriteStartElement("userdata");
            writer.WriteElementString("username", UserLogin);
            writer.WriteElementString("password", UserPassword);
            writer.WriteEndElement();
            writer.Flush();
            writer.Close();
            var xmlStr = File.ReadAllText(tempXmlName, System.Text.Encoding.GetEncoding(encoding));
            string wHTTPPeriod = "";
            // Falls back to the default in the call when the property is unset.
            wHTTPPeriod = GlobalData.GetApplicationProperty("ValroRexPeriod", "01-01-2013");
            JalreTia.WEB_Tools w = new WEB_Tools();
            w.set_url(HTTPAddress + "invoice/XML_downloadinvoices?encodingResult=" + encoding + "&lang=en&add_date_great=" + wHTTPPeriod);
            w.set_encode(encoding);
            w.set_method("POST");
            w.add_post_data("content", xmlStr);
            string buffer = w.send_request();
            bool hasErrorCode = false;
            for (int i = 0; i < errorCodes.Count; i++)
            {
                if (buffer.Contains(errorCodes[i]))
                {
                    Logger.RegisterMessage(this, buffer);
                    hasErrorCode = true;
                }
            }

            // An empty response or any error code skips parsing and leaves the period unchanged,
            // so the next run requests the same range.
            if (buffer.Length > 0 && !hasErrorCode)
            {
                // A null XmlResolver stops external resources from being resolved during parsing.
                // Malformed text throws here, and the tick handler then stops the server.
                XmlNode doc = new XmlDocument { XmlResolver = null };
                doc.InnerXml = buffer;
                // Walks invoices, then invocelist, then invoice elements; nodes with other names
                // are skipped.
                foreach (XmlNode curNode in doc.ChildNodes)
                {
                    if (curNode.Name != "invoices") continue;
                    foreach (XmlNode xmlNode in curNode.ChildNodes)
                    {
                        if (xmlNode.Name != "invocelist") continue;
                        foreach (XmlNode childNode in xmlNode.ChildNodes)
                        {
                            if (childNode.Name != "invoice") continue;
                            EDIDocument cnvDoc;
                            cnvDoc = new EDIDocument("") {XmlDatabaseFolder = XmlDatabaseFolder, ServerObject = ServerObject};
                            cnvDoc.ParseNode(childNode);
                            cnvDoc.CreateOperation();
                            // Counts purchase orders as orders and every other operation type as
                            // receiving.
                            if (cnvDoc.mainOperationType == MIOperation.moPurchaseOrder) ordersCount++;
                            else receivingCount++;
                            // Keeps the UI responsive; any other timer tick dispatched here is
                            // turned away by deviceBusy.
                            Application.DoEvents();
                        }
                    }
                }
                // The saved period is the current date in dd-MM-yyyy form, the same shape as the
                // default value. It is written only when the response was non-empty and held no
                // error code, so the next download asks only for invoices added after today.
                GlobalData.UpdateProperty("ValroRexPeriod", DateTime.Now.ToString("dd-MM-yyyy"));
            }
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}
