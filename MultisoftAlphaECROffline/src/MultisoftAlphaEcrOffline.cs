/*
 * Runs as a DeviceServer that links each cash register it finds to a client record and, on Windows
 * Forms timers, does two jobs: it pushes goods from the WHPro nomenclature into each register's
 * PLU table, and it pulls receipts from the register's journal into sale or refund operations.
 * StartWorking must run first: it initializes WHPro, then starts a one-second watchdog timer plus
 * separate send and get timers whose schedules come from StartTypeSendData and StartTypeGetData.
 * SendItems and GetOperations each call ConfigServer first, which rebuilds _ecrDictionary and
 * Clients by serial number, so every run works from a fresh device scan. The shared deviceBusy
 * flag keeps a send and a get from running at once, and the watchdog stops the server once both
 * timers mark themselves finished through their Tag.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using JalreTia;
using Telbebex.Nomenclatures;
using JalreTia.Operations;
using JalreTia.Managers;
using Multisoft.alpha400Net;
using Multisoft.alpha400Net.Journal;

namespace MultisoftAlphaECROffline
{
    public class MultisoftAlphaECROffline : DeviceServer
    {
        private enum OperationCodes
        {
            Sale = 1,
            Refund = 2,
            PayIn = 3,
            PayOut = 4,
            Annulment = 5
        }
        public const string SERVER_TYPE_NAME = "Multisoft Alpha ECR Offline";
        /// <summary>
        /// Assigned to every device in ConfigServer before Open; SendItems and GetOperations reuse
        /// those same device objects, so they open with this value too.
        /// </summary>
        private const string defaultPassword = "000400";
        /// <summary>
        /// Collects, during ConfigServer, the clients that match a device found in this scan plus
        /// any created for new serial numbers; it then replaces Clients, so clients whose register
        /// was not found are dropped.
        /// </summary>
        private List<Client> actualClients;
        /// <summary>
        /// Holds the sale or refund document for the receipt currently being imported;
        /// GetOperations replaces it for each receipt.
        /// </summary>
        private WarehouseProOperation Operation;
        /// <summary>
        /// The Tag of this timer and of GetDataTimer holds a bool that becomes true once that
        /// schedule has nothing left to do; ThreadTimerTick reads both.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        private EcrExplorer _ecrManager;
        /// <summary>
        /// Maps a register's serial number to its device object; ConfigServer fills it and the send
        /// and get runs look up a client's ECRSerialNumber in it. A serial number seen twice in one
        /// scan makes Add throw, which the inner catch in ConfigServer turns into an Error state
        /// and a stop.
        /// </summary>
        private Dictionary<string, EcrDevice> _ecrDictionary;
        /// <summary>
        /// Set while a send or get tick runs; a tick that finds it true returns without doing any
        /// work. WaitForECR pumps messages, so the other timer can fire in the middle of a run, and
        /// this flag is what makes that tick skip.
        /// </summary>
        private bool deviceBusy;

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        /// <summary>
        /// Sets each base-class underscore flag to true or false, marks the server as multi-device
        /// and declares Interfaces.Other as the only supported interface.
        /// </summary>
        public MultisoftAlphaECROffline()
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
            _UseDriver = true;
            _ECRSerialNumber = true;
            _Partner = true;
            _Object = true;
            _RecordId = true;
            _StartTypeSendData = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GetDataInterval = true;
            _GoodsGroupList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;

            MultiDevice = true;

            SupportedInterfaces = new List<Interfaces>() { Interfaces.Other };
            // GetName().ToString() gives the full assembly display name, not only the version
            // number.
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Calls base first, then does its own setup only when not already started. If WHPro is
        /// still null after WHProInit, it returns without creating timers and Started stays false.
        /// Any exception is logged and StopWorking is called, which acts only if Started was
        /// already set.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();
            try
            {
                if (!Started)
                {
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) return;
                    // The watchdog is started before the schedule timers exist; its first tick
                    // comes a second later, after they have been created below.
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();
                    InitializeConnection();
                    // The get timer is created first and the send timer about 100 ms later, so
                    // with equal intervals the get tick comes slightly before the send tick.
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();
                    Started = true;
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
        /// Stops the three timers only when Started is true; Started becomes true only after all of
        /// them were created, so a failed start never reaches a null timer here.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    Started = false;
                    base.StopWorking();
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            GC.Collect();
        }

        /// <summary>
        /// Blocks until IsBusy turns false, calling Application.DoEvents so the UI and the timers
        /// keep being served in the meantime; ServerActiveState shows Working during the wait and
        /// Connected after it.
        /// </summary>
        private void WaitForECR(EcrDevice ecrDevice)
        {
            ServerActiveState = ServerActiveState.Working;
            while (ecrDevice.IsBusy) Application.DoEvents();
            ServerActiveState = ServerActiveState.Connected;
        }

        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer();
            // For IntervalFromPreviousEvent the interval is SendDataInterval minutes, e.g. 15
            // gives 900000 ms; every other start type polls once a minute, which lets the
            // time-based modes compare the clock to the minute.
            SendDataTimer.Interval = StartTypeSendData == StartTypes.IntervalFromPreviousEvent ? SendDataInterval * 60000 : 60000; //minutes to determine
            SendDataTimer.Tag = false;

            // OneTime fires a single time, one second after start.
            if (StartTypeSendData == StartTypes.OneTime) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;

            // Disabled never starts the timer and marks it finished at once, so the watchdog can
            // stop the server as soon as the get schedule is finished too.
            if (StartTypeSendData == StartTypes.Disabled) SendDataTimer.Tag = true;
            else SendDataTimer.Start();
        }

        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer();
            // Same scheme as the send timer, using GetDataInterval and StartTypeGetData.
            GetDataTimer.Interval = StartTypeGetData == StartTypes.IntervalFromPreviousEvent ? GetDataInterval * 60000 : 60000;
            GetDataTimer.Tag = false;

            if (StartTypeGetData == StartTypes.OneTime) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;

            // Disabled marks the get schedule finished without ever starting it.
            if (StartTypeGetData == StartTypes.Disabled) GetDataTimer.Tag = true;
            else GetDataTimer.Start();
        }

        /// <summary>
        /// Runs one scheduled send. deviceBusy is cleared after the catch, so it is reset even when
        /// SendItems throws; the early return when busy skips that reset, leaving the flag to the
        /// run that set it.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
                ServerActiveState = ServerActiveState.Ready;
                deviceBusy = true;
                // The timer is stopped during the work so the interval counts from the end of the
                // previous run; for OneTime and SpecifiedTime it is not restarted after the run.
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    case StartTypes.OneTime:
                        SendItems();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.IntervalFromPreviousEvent:
                        SendItems();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.DailySpecifiedTime:
                        // Compares hours and minutes only, so with the one-minute poll any tick
                        // falling in that minute sends, e.g. TimeToSendData 18:30 matches a tick
                        // at 18:30:40, once per day.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendItems();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.SpecifiedTime:
                        // Compares full date and minute; on a match the send runs once and the
                        // timer stays stopped with Tag true, otherwise polling continues. If
                        // SendItems throws, the Start or Tag line after it in that case is
                        // skipped, so the timer stays stopped with Tag false.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendItems();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            deviceBusy = false;
        }

        /// <summary>
        /// Mirrors SendDataTimerTick for GetOperations with StartTypeGetData and TimeToGetData; it
        /// shares deviceBusy with the send tick, so a get and a send never run over each other.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
                deviceBusy = true;
                ServerActiveState = ServerActiveState.Ready;
                GetDataTimer.Stop();
                switch (StartTypeGetData)
                {
                    case StartTypes.OneTime:
                        GetOperations();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.IntervalFromPreviousEvent:
                        GetOperations();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.DailySpecifiedTime:
                        // Daily mode: a tick in the matching hour and minute imports, then polling
                        // resumes.
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetOperations();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.SpecifiedTime:
                        // One-shot at a full date and minute; after it runs the get schedule is
                        // marked finished.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetOperations();
                            GetDataTimer.Tag = true;
                        }
                        else GetDataTimer.Start();
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            deviceBusy = false;
        }

        /// <summary>
        /// Checks once a second whether both schedules are finished, e.g. a OneTime send with a
        /// Disabled get, and then stops the whole server; otherwise it restarts itself for the next
        /// check.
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
        /// Reports success without showing any settings.
        /// </summary>
        public override bool OpenDriverSettings()
        {
            return true;
        }
        public override void Init()
        {
            base.Init();
        }
        /// <summary>
        /// Scans for registers, opens each one to read its serial number and matches that to
        /// existing clients by ECRSerialNumber; matched clients are kept, and each unmatched serial
        /// gets a new client and section. Each device is closed again and stored in _ecrDictionary
        /// for later runs. A device that fails to open or read aborts the whole scan, sets Error
        /// and stops the server, and Clients is not replaced.
        /// </summary>
        public override void ConfigServer()
        {
            try
            {
                bool clientExists = false;
                _ecrManager = new EcrExplorer();
                var ecrDevices = _ecrManager.GetDevices();
                _ecrDictionary = new Dictionary<string, EcrDevice>();
                actualClients = new List<Client>();
                // GlobalData points at the old Clients during the scan and at the rebuilt list
                // after it.
                GlobalData.CurrentClientCollection = Clients;
                foreach (DeviceInfo deviceInfo in ecrDevices)
                {
                    EcrDevice ecrDevice = _ecrManager.CreateInstance(deviceInfo);
                    ecrDevice.Password = defaultPassword;
                    try
                    {
                        ecrDevice.Open();

                        // With no configured clients, every device gets a new client, and continue
                        // skips the matching loop below.
                        if (Clients.Count == 0)
                        {
                            AddClient(ecrDevice.SerialNum);
                            ecrDevice.Close();

                            _ecrDictionary.Add(ecrDevice.SerialNum, ecrDevice);

                            continue;
                        }

                        // A serial number matching several clients adds each of them, so all of
                        // them are kept.
                        foreach (Client client in Clients)
                        {
                            if (client.ECRSerialNumber != ecrDevice.SerialNum) continue;

                            clientExists = true;
                            actualClients.Add(client);
                        }
                        if (clientExists == false)
                        {
                            AddClient(ecrDevice.SerialNum);
                        }
                        // Reset for each device because the flag is declared outside the loop.
                        clientExists = false;

                        ecrDevice.Close();

                        _ecrDictionary.Add(ecrDevice.SerialNum, ecrDevice);

                    }
                    catch (Exception ex)
                    {
                        ServerActiveState = ServerActiveState.Error;
                        Logger.RegisterMessage(this, ex);
                        StopWorking();
                        return;
                    }
                }
                // From here on Clients holds only the clients of devices found in this scan.
                Clients = actualClients;
                GlobalData.CurrentClientCollection = Clients;
                GlobalData.SectionManager.RefreshConfig();
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }
        /// <summary>
        /// Creates a client with only its serial number set and a section for it; its Object and
        /// Partner stay unset until configured, and the send and get runs skip any client whose
        /// Object or Partner lookup is not Found.
        /// </summary>
        private void AddClient(string clientName)
        {
            Client client = new Client();
            {
                client.ECRSerialNumber = clientName;
            };
            actualClients.Add(client);
            GlobalData.SectionManager.CreateSection(client);
        }

        /// <summary>
        /// Keeps only the ASCII digits 0 to 9 (codes 48 to 57), e.g. "4-006 381" gives "4006381"; a
        /// string with no digits gives "0".
        /// </summary>
        private string GetDigits(string argString)
        {
            string strRet = "";
            for (int i = 0; i < argString.Length; i++)
            {
                if ((argString[i] >= 48) && (argString[i] <= 57))
                {
                    strRet += argString[i];
                }
            }
            if (strRet == "")
                strRet = "0";
            return strRet;
        }

        /// <summary>
        /// Rescans devices, then for each client whose Object and Partner are found, reads the
        /// register's PLU table, adds or replaces a record for each good in the selected groups and
        /// writes the table back. Each device call is followed by WaitForECR, because the next step
        /// needs the previous call finished, as IsBusy reports.
        /// </summary>
        private void SendItems()
        {
            ConfigServer();
            // Groups are matched by substring with commas on both sides, e.g. group 7 passes when
            // the list contains ",7,", so 7 does not match inside 17.
            var goodGroupsIDList = GoodsGroupsIDList;
            // ConfigServer may have stopped the server on a device error; in that case the send
            // ends here.
            if (ServerActiveState == ServerActiveState.Stopped) return;
            ServerActiveState = ServerActiveState.Sending;
            if (GlobalData.WHPro == null) return;
            foreach (Client client in Clients)
            {
                if (GlobalData.WHPro.objects.Find(client.Object) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found) continue;
                if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found) continue;
                // Set when the normalized BarCode1 starts with 28 or 24; such goods get no records
                // for BarCode2 or BarCode3.
                bool isBarcode28Or24 = false;
                EcrDevice ecrDevice = null;
                try
                {
                    ecrDevice = _ecrDictionary[client.ECRSerialNumber];
                    ecrDevice.Open();
                    WaitForECR(ecrDevice);
                    ecrDevice.ReadPLU();
                    WaitForECR(ecrDevice);
                    // If ReadPLU left no table, nothing is written for this client and the device
                    // is just closed.
                    if (ecrDevice.EcrPLU != null)
                    {
                        foreach (DataRow dataRow in GlobalData.WHPro.goods.NomenclatureDataSet.Tables["goods"].Rows)
                        {
                            //protection from NULL values
                            long number = 0L;
                            if (!Int64.TryParse(dataRow["Code"].ToString(), out number)) continue;

                            // Find loads the good into goods.Good, which the following lines read;
                            // an empty Code afterwards means nothing was loaded and the row is
                            // skipped.
                            GlobalData.WHPro.goods.Find((string)dataRow["Code"]);
                            if (string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.Code)) continue;
                            if (!goodGroupsIDList.Contains("," + GlobalData.WHPro.goods.Good.GroupID + ",")) continue;
                            PluRecord pLURecord = ecrDevice.AllocatePLURecord();
                            WaitForECR(ecrDevice);
                            pLURecord.Name = GlobalData.WHPro.goods.Good.Name;
                            // The department is the good's group, with any group below 1 mapped to
                            // department 1.
                            pLURecord.Dept = (GlobalData.WHPro.goods.Good.GroupID < 1 ? 1 : GlobalData.WHPro.goods.Good.GroupID);
                            pLURecord.Type = DEPARTMENT_TYPE.DS_MONEY;
                            pLURecord.Price = (decimal)GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good);
                            // The VAT group number is cast straight to the device's tax enum, so
                            // the two numberings must line up.
                            pLURecord.Nalog = (DEPARTMENT_NALOG)GlobalData.WHPro.goods.Good.VATGroupID;

                            string strBarcode = GlobalData.WHPro.goods.Good.BarCode1;
                            if (!string.IsNullOrEmpty(strBarcode))
                            {
                                strBarcode = GetDigits(strBarcode);
                                // The digits are cut to the first 13 or left-padded with zeros to
                                // 13, e.g. "4006381" becomes "0000004006381", matching the EAN-13
                                // length.
                                strBarcode = strBarcode.Length >= 13 ? strBarcode.Substring(0, 13) : strBarcode.PadLeft(13, '0');

                                if (strBarcode.Substring(0, 2) == "28" || strBarcode.Substring(0, 2) == "24")
                                {
                                    isBarcode28Or24 = true;
                                }
                                else
                                {
                                    isBarcode28Or24 = false;
                                }

                                pLURecord.BarCode = strBarcode;

                            }
                            // An all-zero barcode, which a BarCode1 with no digits produces, is
                            // replaced by the good's Code padded to 13 digits: adding
                            // 10000000000000 and dropping the leading 1 turns Code 123 into
                            // "0000000000123".
                            if (pLURecord.BarCode == "0000000000000")
                            {
                                pLURecord.BarCode = Convert.ToString(10000000000000 + Convert.ToInt64(GlobalData.WHPro.goods.Good.Code)).Substring(1, 13);
                            }

                            // A record already holding this barcode is removed first, so each
                            // barcode appears once in the table and the new data replaces the old.
                            PluRecord anotherRecord = ecrDevice.EcrPLU[pLURecord.BarCode];
                            if (anotherRecord != null)
                            {
                                ecrDevice.EcrPLU.Remove(anotherRecord);
                                WaitForECR(ecrDevice);
                            }
                            ecrDevice.EcrPLU.Add(pLURecord);

                            WaitForECR(ecrDevice);
                            // BarCode2 and BarCode3 are used raw, without GetDigits or padding, by
                            // reusing the same record object with its BarCode changed before each
                            // Add.
                            if (!isBarcode28Or24)
                            {
                                if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode2))
                                {
                                    pLURecord.BarCode = GlobalData.WHPro.goods.Good.BarCode2;
                                    anotherRecord = ecrDevice.EcrPLU[pLURecord.BarCode];
                                    if (anotherRecord != null)
                                    {
                                        ecrDevice.EcrPLU.Remove(anotherRecord);
                                        WaitForECR(ecrDevice);
                                    }
                                    ecrDevice.EcrPLU.Add(pLURecord);
                                }

                                if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode3))
                                {
                                    pLURecord.BarCode = GlobalData.WHPro.goods.Good.BarCode3;
                                    anotherRecord = ecrDevice.EcrPLU[pLURecord.BarCode];
                                    if (anotherRecord != null)
                                    {
                                        ecrDevice.EcrPLU.Remove(anotherRecord);
                                        WaitForECR(ecrDevice);
                                    }
                                    ecrDevice.EcrPLU.Add(pLURecord);
                                }
                            }
                        }
                        // The whole edited table goes to the register in one write, after all
                        // goods are processed.
                        ecrDevice.WritePLU();
                        WaitForECR(ecrDevice);
                    }
                    ecrDevice.Close();
                }
                catch (Exception ex1)
                {
                    // A failure affects only this client; the device is closed and the loop goes
                    // on to the next client.
                    Logger.RegisterMessage(this, ex1);
                    if (ecrDevice != null)
                        ecrDevice.Close();
                }
            }

            ServerActiveState = ServerActiveState.Ready;
        }

        /// <summary>
        /// Rescans devices, then for each client with a found Object and Partner reads the
        /// register's PLU table and journal and turns each receipt not yet imported into a sale or
        /// refund operation. Receipts are deduplicated through the ecrreceipts table, keyed on
        /// receipt number, date and serial number. A row is inserted only after the operation
        /// saves, so a receipt whose save fails is tried again on the next run.
        /// </summary>
        private void GetOperations()
        {
            ConfigServer();
            EcrDevice ecrDevice = null;
            if (ServerActiveState == ServerActiveState.Stopped) return;
            ServerActiveState = ServerActiveState.GettingData;
            if (GlobalData.WHPro == null) return;
            foreach (Client client in Clients)
            {
                if (GlobalData.WHPro.objects.Find(client.Object) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found) continue;
                if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found) continue;
                try
                {
                    ecrDevice = _ecrDictionary[client.ECRSerialNumber];
                    if (ecrDevice != null)
                    {
                        ecrDevice.Open();
                        WaitForECR(ecrDevice);
                        ecrDevice.ReadPLU();
                        WaitForECR(ecrDevice);
                        ecrDevice.ReadJournal();
                        WaitForECR(ecrDevice);
                        // Without a PLU table or journal the client is skipped; the finally block
                        // still closes the device.
                        if (ecrDevice.EcrPLU == null || ecrDevice.EcrJournal == null) continue;
                        //loop of receipts
                        string strEcrJOURNALSR = ecrDevice.SerialNum;
                        foreach (Receipt receipt in ecrDevice.EcrJournal.Receipts)
                        {
                            int acct = 0;
                            int receiptID = receipt.Number;
                            DateTime receiptDate = receipt.Date;
                            string receiptDescription = "";
                            double receiptSumTotal = 0;
                            // The active user and the current time are recorded with the receipt
                            // row, apart from the receipt's own date.
                            int userId = GlobalData.WHPro.activeUser.ID;
                            DateTime userRealTime = DateTime.Now;
                            // A receipt already recorded for this register with the same number
                            // and date is skipped.
                            if (GlobalData.WHPro.dbApp.ExecuteScalar(
                                                     "SELECT ID FROM ecrreceipts WHERE ReceiptID = ? AND ReceiptDate = ? AND ECRID = ? ",
                                                     receiptID,
                                                     receiptDate,
                                                     strEcrJOURNALSR) != null) continue;

                            // Only receipts of type RECEIPT_14 are imported.
                            if (receipt.Type.Type != ReceiptTypeEnum.RECEIPT_14) continue;

                            int operationType;
                            int opType;

                            // The flags choose the document: FL_REFUND gives a refund and FL_NONE
                            // a sale, and any other flag skips the receipt. operationType and
                            // opType are stored in the OperType and ReceiptType columns; acct
                            // comes from GetSupposedNextAcct before the save.
                            switch (receipt.Type.Flags)
                            {
                                case ReceiptFlagsEnum.FL_REFUND:	/// рефундация
                                    Operation = new RefundOperation(GlobalData.WHPro);
                                    ((RefundOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                                    operationType = 34;
                                    opType = 3;
                                    acct = Operation.whPro.refund.GetSupposedNextAcct();
                                    break;
                                case ReceiptFlagsEnum.FL_NONE:
                                    Operation = new SaleOperation(GlobalData.WHPro);
                                    ((SaleOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                                    operationType = 2;
                                    opType = 1;
                                    acct = Operation.whPro.sale.GetSupposedNextAcct();
                                    break;
                                default:/// некоректна бележка, но има псевдоигнориране във външния цикъл
                                    continue;
                            }
                            // The document is dated with the receipt's date, not the import time.
                            Operation.DocDate = receiptDate;

                            foreach (ReceiptItem receiptItem in receipt.Items)
                            {
                                string barcode = "";
                                double qty = 0;
                                double price = 0;
                                double cost = 0;
                                double discount = 0;
                                bool goodsFindByBarcode = false;
                                bool isPLU = false;
                                // Only ITEM_1 and ITEM_2 produce document lines; every other item
                                // type falls through and adds nothing.
                                switch (receiptItem.Type.Type)
                                {
                                    // Items carrying either recalled flag are skipped. An
                                    // open-price PLU becomes one line of quantity 1 at the item's
                                    // absolute cost, and it is added by ID 1 further down rather
                                    // than by barcode.
                                    case ItemTypeEnum.ITEM_1:
                                        //check for void
                                        if (receiptItem.Type.Flags == ItemFlagsEnum.FL_RECALLED2 || receiptItem.Type.Flags == ItemFlagsEnum.FL_2RECALLED) break;

                                        //if item is of open price
                                        if (((ReceiptItemSellPlu)receiptItem).PluRec.Type.IsOpenPrice)
                                        {
                                            isPLU = true;
                                            cost = Math.Abs((double)((ReceiptItemSellPlu)receiptItem).Cost);
                                            discount = 0;
                                            qty = 1;
                                            receiptSumTotal += (double)((ReceiptItemSellPlu)receiptItem).Cost;
                                            break;
                                        }
                                        // Parsing the PLU barcode as a number drops leading zeros,
                                        // e.g. "0000000000123" becomes "123", undoing the padding
                                        // SendItems applied; the lookup tries the barcode first,
                                        // then the good code.
                                        barcode = Convert.ToInt64(((ReceiptItemSellPlu)receiptItem).PluRec.BarCode).ToString();
                                        goodsFindByBarcode = GlobalData.WHPro.goods.FindByBarcode(barcode);
                                        if (goodsFindByBarcode == false)
                                        {
                                            goodsFindByBarcode = GlobalData.WHPro.goods.Find(barcode) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found;
                                        }
                                        if (goodsFindByBarcode)//item found
                                        {
                                            // The unit price is Cost over Count, the line price is
                                            // the PLU list price, and the discount is the percent
                                            // below it, e.g. Cost 18 for Count 2 against Price 10
                                            // gives price 9 and discount 10.
                                            price = Math.Abs((double)((ReceiptItemSellPlu)receiptItem).Cost / (double)((ReceiptItemSellPluCount)receiptItem).Count);
                                            cost = (double)Math.Abs(((ReceiptItemSellPlu)receiptItem).PluRec.Price);
                                            if (cost != 0)
                                                discount = Math.Round((1 - price / cost) * 100, 2);
                                            qty = (double)((ReceiptItemSellPluCount)receiptItem).Count;
                                            receiptSumTotal += (double)((ReceiptItemSellPlu)receiptItem).Cost;
                                            Logger.RegisterMessage(this, string.Format("((Journal.ReceiptItemSellPlu)receiptItem).Cost:{0};((Journal.ReceiptItemSellPlu)receiptItem).PluRec.Price:{1};(double)((Journal.ReceiptItemSellPluCount) receiptItem).Count:{2};",
                                                ((ReceiptItemSellPlu)receiptItem).Cost, ((ReceiptItemSellPlu)receiptItem).PluRec.Price, (double)((ReceiptItemSellPluCount)receiptItem).Count));

                                        }
                                        break ; 
                                    case ItemTypeEnum.ITEM_2:
                                        if (receiptItem.Type.IsPLU)
                                        {
                                            //check for void
                                            if (receiptItem.Type.Flags == ItemFlagsEnum.FL_RECALLED2 || receiptItem.Type.Flags == ItemFlagsEnum.FL_2RECALLED)  break;

                                            // Same lookup as ITEM_1: the PLU barcode without
                                            // leading zeros, tried as a barcode and then as a good
                                            // code.
                                            barcode = Convert.ToInt64(((ReceiptItemSellPlu)receiptItem).PluRec.BarCode).ToString();
                                            goodsFindByBarcode = GlobalData.WHPro.goods.FindByBarcode(barcode);
                                            if (goodsFindByBarcode == false)
                                            {
                                                goodsFindByBarcode = GlobalData.WHPro.goods.Find(barcode) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found;
                                            }
                                            if (goodsFindByBarcode)//item found
                                            {
                                                // Here the item's Cost is taken as the unit price
                                                // against the PLU list price, e.g. Cost 8 against
                                                // Price 10 gives discount 20.
                                                price = Math.Abs((double)((ReceiptItemSellPlu)receiptItem).Cost);
                                                cost = (double)Math.Abs(((ReceiptItemSellPlu)receiptItem).PluRec.Price);
                                                if (cost != 0)
                                                    discount = Math.Round((1 - price / cost) * 100, 2);
                                                qty = cost != 0 ? Math.Abs((double)((ReceiptItemSellPlu)receiptItem).Cost / (double)((ReceiptItemSellPlu)receiptItem).Cost) : 1;
                                                receiptSumTotal += (double)((ReceiptItemSellPlu)receiptItem).Cost;
                                                Logger.RegisterMessage(this, string.Format("((Journal.ReceiptItemSellPlu)receiptItem).Cost:{0};((Journal.ReceiptItemSellPlu)receiptItem).PluRec.Price:{1};((double)((Journal.ReceiptItemSellPlu)receiptItem).Cost) / ((double)((Journal.ReceiptItemSellPlu)receiptItem).Cost):{2};",
                                                    ((ReceiptItemSellPlu)receiptItem).Cost, ((ReceiptItemSellPlu)receiptItem).PluRec.Price, cost != 0 ? Math.Abs((double)((ReceiptItemSellPlu)receiptItem).Cost / (double)((ReceiptItemSellPlu)receiptItem).Cost) : 1));
                                            }
                                        }
                                        break;
                                    case ItemTypeEnum.ITEM_3: // discount
                                        break;
                                    case ItemTypeEnum.ITEM_4:    // cancel and spec cancel
                                    case ItemTypeEnum.ITEM_6:    // void and spec void
                                        break;
                                    case ItemTypeEnum.ITEM_5:    // notify and spec notify
                                        break;
                                    case ItemTypeEnum.ITEM_7:    // additional text
                                    case ItemTypeEnum.ITEM_8:
                                        break;
                                    case ItemTypeEnum.ITEM_9:
                                        break;
                                    case ItemTypeEnum.ITEM_10:
                                        break;
                                    case ItemTypeEnum.ITEM_11:
                                    case ItemTypeEnum.ITEM_13:
                                    case ItemTypeEnum.ITEM_14:
                                    case ItemTypeEnum.ITEM_15:
                                        break;
                                    case ItemTypeEnum.ITEM_12:
                                        break;
                                    default: break;
                                }

                                // Open-price items with a positive quantity, and items that matched
                                // a good with a positive quantity and a barcode, are added; values
                                // are made positive because refund lines may carry negative amounts.
                                if ((isPLU && qty > 0) || (goodsFindByBarcode && qty > 0 && !string.IsNullOrEmpty(barcode)))
                                {
                                    if (isPLU)
                                    {
                                        qty = Math.Abs(qty);
                                        cost = Math.Abs(cost);
                                        discount = Math.Abs(discount);
                                        // Open-price items are added as good ID 1 with the item
                                        // cost as price; the result of adding is only logged, so a
                                        // line that fails to add does not stop the receipt.
                                        bool addedToDoc = Operation.AddByID(1, qty, cost, discount);
                                        Logger.RegisterMessage(this, string.Format("ID:{0};qtty:{1};price:{2};discount:{3};result:{4}", 1, qty, cost, discount, addedToDoc));
                                    }
                                    else
                                    {
                                        qty = Math.Abs(qty);
                                        cost = Math.Abs(cost);
                                        discount = Math.Abs(discount);
                                        // Matched goods are added by the digits-only barcode; as
                                        // with open-price items, a failed add is logged and the
                                        // receipt goes on.
                                        bool addedToDoc = Operation.AddByBarcode(barcode, qty, cost, discount);
                                        Logger.RegisterMessage(this, string.Format("code:{0};qtty:{1};price:{2};discount:{3};result:{4}", barcode, qty, cost, discount, addedToDoc));
                                    }
                                }
                            }
                            // A receipt that added no lines is neither saved nor recorded, so it
                            // is checked again on the next run.
                            if (Operation.RowCount > 0)
                            {
                                bool operationSaved = Operation.Save();
                                Logger.RegisterMessage(this, string.Format("SaveOperation:{0};", operationSaved));
                                if (operationSaved)
                                {
                                    // Total is the signed sum of Cost over the open-price and
                                    // matched lines only, so receipt items that were not found add
                                    // nothing to it.
                                    GlobalData.WHPro.dbApp.ExecuteScalar(   "INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) " +
                                                                            "VALUES(?,?,?,?,?,?,?,?,?,?)",
                                                                            operationType,
                                                                            acct, receiptID, receiptDate, opType, strEcrJOURNALSR, receiptDescription, receiptSumTotal, userId, userRealTime);
                                }
                            }
                            else
                            {
                                Logger.RegisterMessage(this, "No rows in Operation!");
                            }
                        }
                        ecrDevice.Close();
                    }
                }
                catch (Exception ex)
                {
                    // The device is closed here and again in finally; the error is logged and the
                    // loop goes on to the next client.
                    if (ecrDevice != null)
                        ecrDevice.Close();
                    Logger.RegisterMessage(this, ex);
                }
                finally
                {
                    // Runs after every client, whether it finished, was skipped by continue or
                    // failed, so the device is closed in each case.
                    if (ecrDevice != null)
                    {
                        ecrDevice.Close();
                    }
                }
            }
            // Reached after all clients; an early return before the loop leaves the state as it
            // was set there.
            ServerActiveState = ServerActiveState.Ready;
        }
    }
}
