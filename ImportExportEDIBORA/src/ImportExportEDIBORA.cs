/*
 * Exports invoices from the application database as a semicolon-separated exchange file, mails it
 * over SMTP when the interface is MailExchange, marks the exported operations and zips the output.
 * StartWorking prepares the OUT, IN and XML database folders, initializes database access and
 * starts three WinForms timers: send, get, and a one-second watchdog. The send and get ticks share
 * deviceBusy so they never overlap. Each timer's Tag turns true once its schedule is finished, and
 * when both are true the watchdog calls StopWorking. The send path runs SelectInvoices, which
 * writes a CONTRL header, one block per document through EDIDocument and a TRAILR line, then zips
 * the XML files, and MakeArchive copies OUT into ARCHIVE; the get path has no body.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Threading;
using System.Reflection;
using JalreTia;
using JalreTia.Managers;
using SharpSsh;
using Ionic.Zip;
using System.Data;
using System.Net.Mail;
using System.Net.Mime;
using System.Net;
using Timer = System.Windows.Forms.Timer;


namespace ImportExportEDIBORA
{
    public class ImportExportEDIBORA : DeviceServer
    {

        /// <summary>
        /// Returned by ToString as the display name of this server type.
        /// </summary>
        public const string SERVER_TYPE_NAME = "Import/Export EDI ZALVIVIA";
        /// <summary>
        /// Set in StartWorking to XMLDatabaseZALVIVIA under the application folder; handed to each
        /// EDIDocument and receives a copy of every invoice file.
        /// </summary>
        public string XmlDatabaseFolder;

        /// <summary>
        /// GlobalExchangeFolder plus \OUT; invoice CSV files are written here, and it is the folder
        /// that is zipped after a send.
        /// </summary>
        private string folderToWrite;
        /// <summary>
        /// GlobalExchangeFolder plus \IN; it is created in StartWorking.
        /// </summary>
        private string folderToWatch;
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        /// <summary>
        /// Watchdog that checks once per second whether both the send and get schedules have
        /// finished.
        /// </summary>
        private Timer ThreadTimer;

        /// <summary>
        /// Shared by both tick handlers so a send and a get never run at the same time; StopWorking
        /// resets it.
        /// </summary>
        private bool deviceBusy = false;

        /// <summary>
        /// Subfolder of GlobalExchangeFolder where MakeArchive stores zips, with one subfolder per
        /// archived folder name.
        /// </summary>
        private string ArchiveDirectory = "ARCHIVE";

        /// <summary>
        /// Closed in StopWorking when it is set and connected.
        /// </summary>
        private Sftp sshCp;       // SFTP connection

        /// <summary>
        /// Set true by zip_SaveProgress on each progress event and false on Saving_Completed;
        /// WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking = false;      // show if zip archive works not yet done

        // Statistic counters
        int ordersCount = 0;
        /// <summary>
        /// Incremented once per selected document in SelectInvoices, reset only in StartWorking,
        /// and reported in ServerMessage.
        /// </summary>
        int invoicesCount = 0;
        int despatchCount = 0;
        int receivingCount = 0;
        bool sendCompleted;
        /// <summary>
        /// Set by the mail send; while it is true the exported operations are not marked, so they
        /// are selected again on the next run. It keeps its previous value when the interface is
        /// not MailExchange.
        /// </summary>
        bool sendError;

        /// <summary>
        /// Sets the base-class flags and capabilities: only the HTTPServer and MailExchange
        /// interfaces are offered, both a license and an extended license are required, a single
        /// device is allowed, and the default port is 80.
        /// </summary>
        public ImportExportEDIBORA()
        {
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _Interface = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTypeSendData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GlobalExchangeFolder = true;
            _FTPServerAddress = true;
            _FTPServerPort = true;
            _HTTPAddress = true;
            _HTTPPort = true;
            _UserLogin = true;
            _UserPassword = true;
            _MailTo = true;
            _MailFrom = true;
            _OnlyTimeToSendData = true;

            LicenseRequired = true;
            ExtendedLicenseRequired = true;
            MultiDevice = false;
            SupportedInterfaces = new List<Interfaces>
                                      {
                                          Interfaces.HTTPServer,
                                          Interfaces.MailExchange,
                                      };

            DefaultPort = "80";
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Counters are reset before base.StartWorking. Setup runs only when not already Started,
        /// and any exception is logged and followed by StopWorking.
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
                    // FolderExchange always uses the fixed ExchangeZALVIVIA folder under the
                    // application folder. Other interfaces keep the configured
                    // GlobalExchangeFolder.
                    if (Interface == Interfaces.FolderExchange)
                    {
                        // The path is built by plain concatenation, so AppWorkingFolder must end
                        // with a path separator; the same holds for XmlDatabaseFolder below.
                        GlobalExchangeFolder = JalreTia.GlobalData.AppWorkingFolder + "ExchangeZALVIVIA";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                    folderToWrite = GlobalExchangeFolder + @"\OUT";
                    folderToWatch = GlobalExchangeFolder + @"\IN";

                    XmlDatabaseFolder = GlobalData.AppWorkingFolder + @"XMLDatabaseZALVIVIA";
                    if (!Directory.Exists(XmlDatabaseFolder)) Directory.CreateDirectory(XmlDatabaseFolder);
                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    GlobalData.WHProInit(true);
                    // If database access could not be created, the method returns with Started
                    // still false and no timers running.
                    if (GlobalData.WHPro == null) return;

                    Started = true;
                    ThreadTimer = new Timer { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();
                    InitializeConnection();
                    // The get timer is created before the send timer; both fire on the UI thread,
                    // so deviceBusy decides which one runs when both are due.
                    InitializeGetTimer();
                    Thread.Sleep(100);
                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Runs only while Started: it closes the SFTP session, then stops and drops all three
        /// timers. Exceptions are logged and not rethrown.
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
                    if (sshCp != null && sshCp.Connected) sshCp.Close();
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

        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// Interval by schedule: Timer uses minutes, so SendDataInterval 15 gives 900000 ms. Now
        /// gives 1000 ms for a single quick run. DayTime and DateTime use 60000 ms so the minute
        /// comparison is checked once per minute. With NotStart the timer never starts and Tag is
        /// set true at once, so it counts as finished for the watchdog.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer { Interval = StartTypeSendData == StartTypes.Timer ? SendDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeSendData == StartTypes.Now) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (StartTypeSendData != StartTypes.NotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Same setup as the send timer, driven by StartTypeGetData, GetDataInterval and the get
        /// tick handler.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer { Interval = StartTypeGetData == StartTypes.Timer ? GetDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeGetData == StartTypes.Now) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.NotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// The timer is stopped while working so ticks cannot pile up. Now runs once and tags the
        /// schedule done. Timer runs and restarts. DayTime compares hours and minutes only, so with
        /// TimeToSendData 14:30 any tick during 14:30 runs it, each day. On an exception the error
        /// is logged and the whole server stops.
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
                    case StartTypes.Now:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Timer:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.DayTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.DateTime:
                        // The full date must match. After a run the timer is left stopped and
                        // tagged done; otherwise it restarts to check again on the next tick.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP(); SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
                // Cleared only when the run completes without an exception.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Mirrors the send tick, using StartTypeGetData and TimeToGetData and calling
        /// GetDataFromERP.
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
                    case StartTypes.Now:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Timer:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.DayTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.DateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP(); GetDataTimer.Tag = true;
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
        /// Stops itself while checking. When both schedules are tagged finished, for example both
        /// set to Now after their single run, it stops the server; otherwise it restarts for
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
        /// Polls up to 1000 times with a 10 ms sleep, roughly ten seconds plus DoEvents time, and
        /// returns as soon as zipIsWorking is false. On timeout it only logs a TimeoutException, so
        /// the caller goes on to delete files regardless.
        /// </summary>
        private void WaitForZip()
        {
            int i = 0;
            while (i < 1000)
            {
                Application.DoEvents();
                Thread.Sleep(10);
                if (!zipIsWorking) return;
                i++;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Zips every file whose name ends in "xml" (case-sensitive, no dot check) into a
        /// timestamped yyyy_MM_dd_HHmmss.zip in the same folder, with each entry named by its bare
        /// file name. It then deletes those files whether or not a zip was saved. CSV files and
        /// earlier zips stay in place.
        /// </summary>
        private void ArchiveForExchange(string folderToArchive)
        {
            string fileName = "";
            using (var zip = new ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                string[] files = Directory.GetFiles(folderToArchive);
                for (int i = 0; i < files.Length; i++)
                {
                    string file = files[i];
                    fileName = Path.GetFileName(file);
                    if (!file.EndsWith("xml")) continue;
                    zip.AddFile(folderToArchive + "\\" + fileName).FileName = fileName;
                }
                if (zip.Count > 0)
                {
                    zip.Save(folderToArchive + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }
            }
            WaitForZip();
            {
                string[] files = Directory.GetFiles(folderToArchive);
                for (int i = 0; i < files.Length; i++)
                {
                    string file = files[i];
                    if (!file.EndsWith("xml")) continue;
                    File.Delete(file);
                }
            }
        }

        /// <summary>
        /// Zips every file in GlobalExchangeFolder\folderToArchive into
        /// ARCHIVE\folderToArchive\&lt;timestamp&gt;.zip. The archive folder is created even when
        /// there is nothing to save. Source files are deleted only when deleteAfterOperation is
        /// true.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            string fileName = "";
            using (var zip = new ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                string[] files = Directory.GetFiles(GlobalExchangeFolder + @"\" + folderToArchive);
                for (int i = 0; i < files.Length; i++)
                {
                    var file = files[i];
                    fileName = Path.GetFileName(file);
                    zip.AddFile(GlobalExchangeFolder + @"\" + folderToArchive + @"\" + fileName).FileName = fileName;
                }
                if (!Directory.Exists(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive))
                    Directory.CreateDirectory(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive);
                if (zip.Count > 0)
                {
                    zip.Save(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive + @"\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }
            }
            WaitForZip();
            if (!deleteAfterOperation) return;
            {
                string[] files = Directory.GetFiles(GlobalExchangeFolder + @"\" + folderToArchive);
                for (int i = 0; i < files.Length; i++)
                {
                    var file = files[i];
                    File.Delete(file);
                }
            }
        }

        /// <summary>
        /// DoEvents keeps the UI responsive while the zip library saves.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;
        }

        /// <summary>
        /// After OUT is written, it is archived without deleting its files, so OUT keeps the CSV
        /// and any exchange zip. The server state is then set to OK and a line with the invoice
        /// count is appended to ServerMessage.
        /// </summary>
        private void SendDataToERP()
        {
            SelectOperations();

            MakeArchive("OUT", false);
            ServerActiveState = ServerActiveState.OK;
            ServerMessage += String.Format("\r\nФактури {0}", invoicesCount, despatchCount);
        }

        /// <summary>
        /// Only invoices are exported; SelectDespatchAdvices has no body.
        /// </summary>
        private void SelectOperations()
        {
            SelectInvoices();
        }

        private void SelectDespatchAdvices()
        {

        }

        /// <summary>
        /// Selects distinct documents joined to operations of OperType 2 whose Note does not start
        /// with INVOICE. Because a successful export prefixes Note with "INVOICED &lt;ID&gt;;",
        /// those operations drop out of later selections. If the result is empty, the method
        /// returns before any file is created.
        /// </summary>
        private void SelectInvoices()
        {
            string baseName = "";
            DataSet OperationsSet = GlobalData.WHPro.dbApp.ExecuteDataset(
                                                        "SELECT DISTINCT documents.ID, documents.Acct, " +
                                                            "documents.OperType, documents.Description " +
                                                            "FROM documents, operations " +
                                                            "WHERE operations.Note NOT LIKE 'INVOICE%' " +
                                                            "AND operations.OperType = 2 " +
                                                            "AND operations.Acct = documents.Acct " +
                                                            "AND operations.OperType = documents.OperType",
                                                            "operations");
            if (OperationsSet.Tables[0].Rows.Count < 1) return;
            // Ticks serve as the exchange reference and the file-name suffix, giving
            // Invoice<ticks>.csv.
            string ID = DateTime.Now.Ticks.ToString();
            string filePath = Path.Combine(folderToWrite, "Invoice" + ID + ".csv");
            // Starting with "0" keeps the later IN list non-empty: accounts 12 and 15 build
            // "0,12,15", which becomes "(0,12,15)".
            baseName = "0";
            var writer = new StreamWriter(filePath);
            writer.WriteLine(string.Format("{0};{1};{2};{3};{4};{5};{6};",
                                           "CONTRL", // сервизен раздел служещ за контрол - идентификатор на взаимоотношение с изпратените фактури
                                           ID,       // референтен номера назначен на взаимоотношението от изпращача
                                           "SF",     // id на изпращача
                                           "PL",     // Id на приемащия
                                           "INVOIC", // Тип на изпратените документи
                                           DateTime.Now.ToString("yyyyMMdd"), // Дата на създаване
                                           DateTime.Now.ToString("HHmmss")    // тима на създаване
                                           ));
            // The header writer is closed before the loop, which passes the same path to each
            // EDIDocument, and the file is reopened in append mode for the trailer.
            writer.Flush();
            writer.Close();
            writer.Dispose();
            foreach (DataRow row in OperationsSet.Tables[0].Rows)
            {
                // Keeps the UI responsive while documents are written.
                Application.DoEvents();
                // invoicesCount is not reset between runs, only in StartWorking. The TRAILR count
                // uses the number of documents selected for this file instead.
                invoicesCount++;
                var ed = new EDIDocument("Invoice");
                ed.mainOperationNumber = Convert.ToInt32(row["Acct"]);
                ed.mainOperationType = MIOperation.Orders;
                ed.mainDocumentID = Convert.ToInt32(row["ID"]);
                ed.XmlDatabaseFolder = XmlDatabaseFolder;
                ed.FolderToWrite = folderToWrite;
                ed.FillOperation();
                ed.exchangeFile = filePath;
                ed.WriteDocument();
                baseName = baseName + ",";
                baseName = baseName + Convert.ToInt32(row["Acct"]);
            }
            writer = new StreamWriter(filePath, true);
            // The trailer count is the number of rows selected for this file, so three documents
            // give "TRAILR;<ID>;3;".
            writer.WriteLine(String.Format("{0};{1};{2};", "TRAILR", ID, OperationsSet.Tables[0].Rows.Count));
            writer.Flush();
            writer.Close();
            writer.Dispose();
            // Keeps a copy named INVOICE<ID>.csv in the XML database folder, overwriting any
            // existing file of that name.
            File.Copy(filePath, XmlDatabaseFolder + "\\INVOICE" + ID + ".csv", true);
            // Send mail
            if (Interface == Interfaces.MailExchange)
            {
                // The SMTP host and port come from the HTTPAddress and HTTPPort settings, with
                // UserLogin and UserPassword as credentials.
                var smtpNetworkClient = new SmtpClient(HTTPAddress, HTTPPort);
                smtpNetworkClient.Credentials = new NetworkCredential(UserLogin, UserPassword);
                var message = new MailMessage();
                message.From = new MailAddress(MailFrom);
                message.To.Add(new MailAddress(MailTo));
                message.Subject = "TO=ZALVIVIA DSN=INVOIC ID=" + ID;
                // Mono's SmtpClient fails on a message whose Body is null; an empty body sends the same file.
                message.Body = "";
                // The CSV is attached as text/plain, and its creation, write and access times are
                // copied into the content disposition.
                var attachment = new Attachment(filePath, "text/plain");
                ContentDisposition disposition = attachment.ContentDisposition;
                disposition.CreationDate = File.GetCreationTime(filePath);
                disposition.ModificationDate = File.GetLastWriteTime(filePath);
                disposition.ReadDate = File.GetLastAccessTime(filePath);
                message.Attachments.Add(attachment);
                smtpNetworkClient.DeliveryMethod = SmtpDeliveryMethod.Network;
                // A send failure is logged and not rethrown; sendError then blocks the marking
                // below.
                try
                {
                    smtpNetworkClient.Send(message);
                    sendError = false;
                }
                catch (Exception ex)
                {
                    sendError = true;
                    Logger.RegisterMessage(this, ex);
                }
            }
            baseName = "(" + baseName + ")";
            // Prefixes "INVOICED <ID>;" to the Note of each OperType 2 operation whose Acct is
            // listed. The list holds only integers because each Acct passed through
            // Convert.ToInt32.
            if (!sendError)
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations " +
                                                   "SET operations.Note = 'INVOICED " +ID+ ";' + operations.Note " +
                                                   "WHERE operations.OperType = 2 " +
                                                   "AND operations.Acct IN  " + baseName);
            // Runs even when marking was skipped; it zips and deletes the XML files in OUT.
            ArchiveForExchange(folderToWrite);
        }

        /// <summary>
        /// Has no body, so the get schedule only ticks and sets its Tag.
        /// </summary>
        private void GetDataFromERP()
        {

        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

    }
}
