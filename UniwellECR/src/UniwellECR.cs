/*
 * Runs a device server that keeps a stock database and a set of cash registers in step. Two
 * Windows Forms timers drive the work. The send timer pushes goods groups and then goods to each
 * configured client register. The get timer reads each register's sales journal and payment
 * report, saves them as JSON files in the exchange folder and posts them as sale and refund
 * operations. Drivers 1-9 use the serial port, opening it per session; driver 10 exchanges files
 * over FTP. The static driverID and groups fields, set per client, steer the nested record
 * classes.
 */
namespace UniwellECR
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Windows.Forms;
    using Telbebex.Common.CommonModule;
    using Telbebex.Nomenclatures;
    using JalreTia;
    using JalreTia.Json;
    using JalreTia.Managers;
    using JalreTia.Operations;

    public partial class UniwellECR : DeviceServer
    {
        /// <summary>
        /// Replaced by each group sender and read by Items.ReAssignGroups, which is why every
        /// client gets its groups before its goods.
        /// </summary>
        public static Groups groups;

        public const string SERVER_TYPE_NAME = "Uniwell ECR";

        private System.IO.Ports.SerialPort _port;

        private bool startCollect;
        private Timer _scanPacket;
        private bool dataCollected;
        private static Encoding defString;
        private static Arabic arabic;

        private System.Net.Sockets.Socket socket;

        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Set by a timer tick for the whole send or get run. A tick that finds it set does
        /// nothing, and that timer tries again on its next tick.
        /// </summary>
        private bool deviceBusy;
        private int ECRLogicNumber = 1;

        private WarehouseProOperation operation;
        private long CycleCounter;
        private Dictionary<int, int> journalDictionary;
        private int currentRecord;
        private static double ClientDiscount;
        /// <summary>
        /// Static copy of the current client's driver, read by Group, Item, JournalRecord and
        /// JournalPayments. SendData and GetData set it together with DriverID before any of these
        /// run.
        /// </summary>
        private static int driverID;
        /// <summary>
        /// The current client's register ID, taken from ECRSerialNumber. It goes into the serial
        /// greetings and serves as the FTP host for driver 10.
        /// </summary>
        private string ECRID;
        /// <summary>
        /// Copy of Clients taken at start; SendData and GetData walk this copy.
        /// </summary>
        private List<Client> clients;


        /// <summary>
        /// A relative name, so the upload file is written to and read from the process's current
        /// directory.
        /// </summary>
        private string FileForFTP = "updDXFtp.tmp";

        /// <summary>
        /// Collects one client's driver 10 records, group records first and then goods; it is
        /// cleared before each client.
        /// </summary>
        private string BytesForFTP = "";

        /// <summary>
        /// CheckFTP replaces this client for each register; the callers close it after use.
        /// </summary>
        private JalreTia.Managers.FtpClient ftp;

        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// Keeps only parts that parse as long integers, so only numbers reach the SQL IN lists.
        /// E.g. " 3, x,5 ,-2" gives "3,5,-2"; input with no numbers gives an empty string.
        /// </summary>
        private static string SanitizeIDList(string list)
        {
            var ids = new List<string>();
            foreach (string part in list.Split(','))
            {
                long id;
                if (long.TryParse(part.Trim(), out id))
                    ids.Add(id.ToString());
            }
            return String.Join(",", ids);
        }

        private void InitializeSendTimer()
        {
            // TimerInterval waits SendDataInterval minutes. The other modes poll once a minute, so
            // the HH:mm comparisons in the tick get a chance to match.
            SendDataTimer = new Timer
                                {
                                    Interval = (int)this.StartTypeSendData == (int)StartTypes.TimerInterval ? this.SendDataInterval * 60000 : 60000,
                                    Tag = false,
                                };

            // StartNow fires after one second.
            if ((int)this.StartTypeSendData == (int)StartTypes.StartNow)
                SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += this.SendDataTimerTick;
            // Tag true means finished. ThreadTimerTick stops the server once both timers are
            // finished, so DoNotStart counts as finished from the start.
            if ((int)this.StartTypeSendData != (int)StartTypes.DoNotStart)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer
            {
                Interval = (int)this.StartTypeGetData == (int)StartTypes.TimerInterval ? this.GetDataInterval * 60000 : 60000,
                Tag = false,
            };

            if ((int)this.StartTypeGetData == (int)StartTypes.StartNow)
                GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += this.GetDataTimerTick;
            if ((int)this.StartTypeGetData != (int)StartTypes.DoNotStart)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        /// <summary>
        /// Runs one send pass per tick. The timer is stopped during the pass so ticks do not pile
        /// up behind the long serial work, and each mode decides whether it restarts. StartNow and
        /// a matching OneTimeOnly run once and set Tag true; TimerInterval and OneTimeInDay always
        /// restart.
        /// </summary>
        private void SendDataTimerTick(object sender, System.EventArgs e)
        {
            try
            {
                if (this.deviceBusy) return;
                this.deviceBusy = true;

                SendDataTimer.Stop();
                switch (this.StartTypeSendData)
                {
                    case StartTypes.StartNow:
                        SendData();
                        SendDataTimer.Tag = true;
                        break;

                    case StartTypes.TimerInterval:
                        SendData();
                        SendDataTimer.Start();
                        break;

                    case StartTypes.OneTimeInDay:
                        // OneTimeInDay compares hour and minute on each one-minute poll; e.g. a
                        // time of 18:30 runs on the tick that falls within that minute.
                        if (DateTime.Now.ToString("HH:mm") == this.TimeToSendData.ToString("HH:mm"))
                            SendData();
                        SendDataTimer.Start();
                        break;

                    case StartTypes.OneTimeOnly:
                        // The date and time must both match to the minute; until then the timer
                        // is restarted.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == this.TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendData();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }

                // When SendData throws, this line is skipped, and StopWorking in the catch clears
                // deviceBusy instead.
                this.deviceBusy = false;

            }
            catch (System.Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                this.StopWorking();
            }
        }

        /// <summary>
        /// Mirrors SendDataTimerTick for the receive side, using StartTypeGetData and
        /// TimeToGetData.
        /// </summary>
        private void GetDataTimerTick(object sender, System.EventArgs e)
        {
            try
            {
                if (this.deviceBusy) return;

                this.deviceBusy = true;
                GetDataTimer.Stop();
                switch (this.StartTypeGetData)
                {
                    case StartTypes.StartNow:
                        GetData();
                        GetDataTimer.Tag = true;
                        break;

                    case StartTypes.TimerInterval:
                        GetData();
                        GetDataTimer.Start();
                        break;

                    case StartTypes.OneTimeInDay:
                        if (DateTime.Now.ToString("HH:mm") == this.TimeToGetData.ToString("HH:mm"))
                            GetData();
                        GetDataTimer.Start();
                        break;

                    case StartTypes.OneTimeOnly:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == this.TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetData();
                            GetDataTimer.Tag = true;
                        }
                        else GetDataTimer.Start();
                        break;
                }

                this.deviceBusy = false;

            }
            catch (System.Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                this.StopWorking();
            }
        }

        /// <summary>
        /// Checks once a second whether both timers are finished. If they are, it stops the server;
        /// otherwise it keeps polling.
        /// </summary>
        private void ThreadTimerTick(object sender, System.EventArgs e)
        {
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

        private static byte[] GetEncodedString(string text)
        {
            switch (defString.BodyName)
            {
                case "utf-8":
                case "windows-1256":
                    return arabic.GetBytes(text);
                default:
                    return defString.GetBytes(text);
            }
        }

        /// <summary>
        /// Turns on the settings this server exposes, declares RS232 as its only listed interface
        /// and creates the static arabic instance, which each new server replaces.
        /// </summary>
        public UniwellECR()
            : base()
        {
            this._AutoStart = true;
            this._BaudRate = true;
            this._Clients = true;
            this._DataBits = true;
            this._Enabled = true;
            this._Interface = true;
            this._Parity = true;
            this._PortNumber = true;
            this._ServerId = true;
            this._ServerName = true;
            this._ServerType = true;
            this._Started = true;
            this._StopBit = true;

            this._SupportedInterfaces = true;
            this._ECRSerialNumber = true;
            this._Partner = true;
            this._Object = true;
            this._RecordId = true;
            this._GoodsGroupList = true;
            this._StartTypeSendData = true;
            this._StartTypeGetData = true;
            this._TimeToGetData = true;
            this._TimeToSendData = true;
            this._SendDataInterval = true;
            this._GetDataInterval = true;
            this._OnlyTimeToGetData = true;
            this._OnlyTimeToSendData = true;
            this._Driver = true;

            this.MultiDevice = true;
            this.LicenseRequired = true;

            this.SupportedInterfaces = new List<Interfaces>() { Interfaces.RS232 };

            this.SetCulture();

            this.DefaultPort = "4999";

            this.AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();

            arabic = new Arabic();
        }

        /// <summary>
        /// The driver numbers defined here select the protocol in SendData and GetData: odd 1-7 use
        /// the RS senders and readers, even 2-8 the NA ones, 9 the serial DX path and 10 the FTP
        /// path.
        /// </summary>
        public override void Initialize()
        {
            DriversList = new Dictionary<int, string>();
            DriversList.Add(1, "NX-5400-01");
            DriversList.Add(2, "NX-5400-01 & NA-720");
            DriversList.Add(3, "NX-5400-02");
            DriversList.Add(4, "NX-5400-02 & NA-720");
            DriversList.Add(5, "LX-EX (02 & 03)");
            DriversList.Add(6, "LX-EX (02 & 03) & NA-720");
            DriversList.Add(7, "LX-EX (05)");
            DriversList.Add(8, "LX-EX (05) & NA-720");
            DriversList.Add(9, "DX Terminals");
            DriversList.Add(10, "DX Terminals Ethernet");
        }

        /// <summary>
        /// Does its work only when the server is not already started. It creates the exchange
        /// folder, initialises the database layer, copies the configured clients, starts the
        /// watchdog, get and send timers, and creates the serial port without opening it; every
        /// session opens and closes the port itself.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();

            try
            {
                if (!this.Started)
                {
                    this.GlobalExchangeFolder = GlobalData.AppWorkingFolder + @"Exchange\Uniwell";
                    if (!System.IO.Directory.Exists(this.GlobalExchangeFolder))
                        System.IO.Directory.CreateDirectory(this.GlobalExchangeFolder);

                    GlobalData.WHProInit(true);
                    // With no database layer it returns with Started still false and no timers
                    // created.
                    if (GlobalData.WHPro == null)
                        return;
                    this.Started = true;

                    // Later additions to or removals from Clients are not seen until the next
                    // start.
                    this.clients = new List<Client>();
                    foreach (var client in this.Clients)
                    {
                        this.clients.Add(client);
                    }

                    ThreadTimer = new Timer
                    {
                        Interval = 1000,
                    };
                    ThreadTimer.Tick += this.ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();
                    InitializeGetTimer();
                    // A 100 ms pause between creating the get timer and the send timer.
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");

                    // The port name is COM followed by the configured number, e.g. port 3 gives
                    // "COM3".
                    _port = new System.IO.Ports.SerialPort("COM" + this.PortNumber, this.BaudRate, this.Parity, this.DataBits, this.StopBit);
                }
            }
            catch (System.Exception ex)
            {
                // Any failure during start is logged and unwound through StopWorking.
                Logger.RegisterMessage(this, ex);
                this.StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Clears Started first, so SendData stops before its next client and a repeated call does
        /// nothing. It closes the port if a session left it open and drops the timers, which
        /// StartWorking creates again.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (this.Started)
                {
                    this.Started = false;
                    this.deviceBusy = false;

                    base.StopWorking();

                    if (_port != null && _port.IsOpen) _port.Close();

                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();

                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;

                    this.Started = false;
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                if (_port != null && _port.IsOpen) _port.Close();
            }

            GC.Collect();
        }

        private void ScanPacketTick(object sender, EventArgs e)
        {
            Application.DoEvents();
            CycleCounter++;
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        #region Send Commands

        /// <summary>
        /// Pushes data to each client in turn. For each client it sets the register ID, object,
        /// partner and both driver fields, and skips register IDs shorter than two characters. It
        /// then sends groups before goods, because goods take their group numbers from the groups
        /// just built.
        /// </summary>
        private void SendData()
        {
            GlobalData.WHPro.LoadGoods();
            for (int i = 0; i < clients.Count; i++)
            {
                // When StopWorking has run, e.g. after a greeting timeout, the loop ends here
                // before the next client.
                if (!this.Started) break;
                Client client = clients[i];
                ECRID = client.ECRSerialNumber;
                this.ServerObject = client.Object;
                this.ServerPartner = client.Partner;
                driverID = client.Driver;
                this.DriverID = client.Driver;

                if (ECRID.Length < 2)
                {
                    continue;
                }

                switch (this.DriverID)
                {
                    case 1:
                        SendGroupsRS();
                        SendGoodsRS();
                        break;
                    case 2:
                        SendGroupsNA();
                        SendGoodsNA();
                        break;
                    case 3:
                        SendGroupsRS();
                        SendGoodsRS();
                        break;
                    case 4:
                        SendGroupsNA();
                        SendGoodsNA();
                        break;
                    case 5:
                        SendGroupsRS();
                        SendGoodsRS();
                        break;
                    case 6:
                        SendGroupsNA();
                        SendGoodsNA();
                        break;
                    case 7:
                        SendGroupsRS();
                        SendGoodsRS();
                        break;
                    case 8:
                        SendGroupsNA();
                        SendGoodsNA();
                        break;
                    case 9:
                        SendGroupsRSDX();
                        SendGoodsRSDX();
                        break;
                    case 10:
                        // Driver 10 writes the groups and then the goods into one local file and
                        // uploads it.
                        BytesForFTP = "";
                        SendGroupsRSDXFTP();
                        SendGoodsRSDXFTP();
                        // Encoding.ASCII turns any non-ASCII character in names into '?'.
                        System.IO.File.WriteAllBytes(FileForFTP, System.Text.Encoding.ASCII.GetBytes(BytesForFTP));

                        // Uploads only when the FTP login succeeds; otherwise the file stays
                        // unsent until the next pass rewrites it. Each upload is followed by a 20
                        // s pause before the next client.
                        if (CheckFTP())
                        {
                            ftp.Upload(FileForFTP);
                            ftp.Close();
                            System.Threading.Thread.Sleep(20000);
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Sends goods to a legacy register without the NA step. It collects the goods of the
        /// configured groups that are found exactly once and have both Code and BarCode1, maps
        /// their group links and greets the register. It then sends one record per packet and waits
        /// for a reply before the next. A single EOT byte ends the session, and the port is closed.
        /// </summary>
        private void SendGoodsRS()
        {
            if (!this.Started) return;
            Items items = new Items();
            // GoodsGroupsIDList is expected to have one wrapping character at each end, e.g.
            // "(3,5,8)" gives "3,5,8". A value shorter than two characters throws.
            string groups = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + groups + ")", "goods");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                // Find positions GlobalData.WHPro.goods on the good, and the lines below read that
                // current Good.
                if (GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"])) != INomenclature.SearchResultsType.OneResult)
                    continue;
                if (GlobalData.WHPro.goods.Good.Code == "" || GlobalData.WHPro.goods.Good.BarCode1 == "")
                {
                    continue;
                }
                items.Add(new Item(GlobalData.WHPro.goods.Good));
            }
            items.ReAssignGroups();

            byte[] recieveBuffer = new byte[2];
            // EOT, register ID, ENQ: ID "01" gives 0x04, "01", 0x05.
            string hello = '\x4' + this.ECRID + '\x5';
            // A 2 s pause between the group session closing the port and this session opening it.
            System.Threading.Thread.Sleep(2000);
            // The greeting is written only when the port was closed; if the port is already open,
            // the loop below just waits for input.
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                // Drives RTS and DTR low and then high before the greeting.
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.RtsEnable = true;
                _port.DtrEnable = true;
                _port.Write(hello);
            }
            string incoming = "";
            int timeout = 0;
            // Stops waiting once two characters have arrived or the first one is EOT or NAK. The
            // reply is not checked further, so a NAK also lets sending go on. After 21 empty 50 ms
            // polls, about a second, the server is stopped with the message "ECR timeout".
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }

                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            for (int item = 0; item < items.Count; item++)
            {
                string packet;
                // A single item is sent as the header "M-M", STX and the record, closed with ETX.
                // The leading STX is swapped for SOH; the checksum still holds because it never
                // covered that first byte.
                if (items.Count == 1)
                {
                    packet = "";
                    packet = new Packet("M-M" + '\x2' + items[item].ToString(), 0x03)
                                        .packetString;
                    packet = '\x1' + packet.Substring(1);
                    if (_port != null && _port.IsOpen) _port.Write(packet);
                }
                else
                {
                    // The first of several packets carries the header and ends with ETB, from the
                    // one-argument constructor.
                    if (item == 0)
                    {
                        packet = "";
                        packet = new Packet("M-M" + '\x2' + items[item].ToString())
                                            .packetString;
                        packet = '\x1' + packet.Substring(1);
                        if (_port != null && _port.IsOpen) _port.Write(packet);
                    }
                    else if (item == items.Count - 1)
                    {
                        // The last packet ends with ETX. An empty record (all-zero PLU) is not
                        // written, but the reply wait below still runs.
                        packet = items[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null && _port.IsOpen) _port.Write(new Packet(packet, 0x03).packetString);
                    }
                    else
                    {
                        packet = items[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            _port.Write(new Packet(packet).packetString);
                    }
                }

                // Unlike the greeting, this wait has no timeout: it loops until two characters
                // arrive or the first one is EOT or NAK.
                incoming = "";
                while (incoming.Length < 2)
                {
                    Application.DoEvents();
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                }
            }

            if (_port != null && _port.IsOpen)
            {
                // A lone EOT ends the session before the port is closed.
                _port.Write(new byte[1] { (byte)'\x4' }, 0, 1);
                _port.Close();
            }
        }
        /// <summary>
        /// Serial DX version of SendGoodsRS. Group links come from group names through
        /// ReAssignGroupsDX. The greeting is ENQ, the ID, EOT and a checksum. Each record is
        /// prefixed with a two-digit hex sequence number starting at 01. Packets use the DX
        /// framing: the first has lead byte SOH and the "P-L" header, later ones lead with STX, and
        /// all end with ETX. A count packet closes the run.
        /// </summary>
        private void SendGoodsRSDX()
        {
            Items items = new Items();
            string groups = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + groups + ")", "goods");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                if (GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"])) != INomenclature.SearchResultsType.OneResult)
                    continue;
                if (GlobalData.WHPro.goods.Good.Code == "" || GlobalData.WHPro.goods.Good.BarCode1 == "")
                {
                    continue;
                }
                items.Add(new Item(GlobalData.WHPro.goods.Good));
            }
            items.ReAssignGroupsDX();

            var pinMessage = '\x5' + this.ECRID + '\x4';
            // Checksum over the greeting itself; e.g. ID "AB" gives 0x05^0x41^0x42^0x04 = 0x02.
            pinMessage += (char)Packet.CRC(pinMessage);

            System.Threading.Thread.Sleep(2000);
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.RtsEnable = true;
                _port.DtrEnable = true;
                _port.Write(pinMessage);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 4)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                // The marker is the second character here, and ACK also counts; four characters
                // end the wait too. The same 21-poll timeout applies.
                if (incoming.Length > 1 && (incoming[1] == '\x4' || incoming[1] == '\x15' || incoming[1] == '\x6'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            for (int item = 0; item < items.Count; item++)
            {
                string packet;
                if (items.Count == 1)
                {
                    packet = "";
                    // Numbers are hex: item index 9 gives "0A", and the 256th record gets three
                    // digits, "100".
                    packet = new Packet(
                        "P-L" + '\x2' + String.Format("{0:X2}", item + 1) + items[item].ToString(), 0x03, 0x01)
                                    .packetStringDX;
                    if (_port != null && _port.IsOpen) _port.Write(packet);
                }
                else
                {
                    if (item == 0)
                    {
                        packet = "";
                        packet = new Packet(
                            "P-L" + '\x2' + String.Format("{0:X2}", item + 1) + items[item].ToString(), 0x03, 0x01)
                                        .packetStringDX;
                        if (_port != null && _port.IsOpen) _port.Write(packet);
                    }
                    else if (item == items.Count - 1)
                    {
                        packet = String.Format("{0:X2}", item + 1) + items[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null && _port.IsOpen) _port.Write(new Packet(packet, 0x03, 0x02).packetStringDX);
                    }
                    else
                    {
                        packet = String.Format("{0:X2}", item + 1) + items[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null) _port.Write(new Packet(packet, 0x03, 0x02).packetStringDX);
                    }
                }

                incoming = "";
                // Waits for six characters, or for EOT, NAK or ACK in the fourth position, with no
                // timeout.
                while (incoming.Length < 6)
                {
                    Application.DoEvents();
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    if (incoming.Length > 3 && (incoming[3] == '\x4' || incoming[3] == '\x15' || incoming[3] == '\x6'))
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                }
            }
            if (_port != null && _port.IsOpen)
            {
                // The sequence number after the last record: three records numbered 01-03 give
                // "04", sent as STX, "04", EOT, ETX and a checksum.
                var count = String.Format("{0:X2}", items.Count + 1);
                count = '\x2' + count + '\x4' + '\x3';
                count += (char)Packet.CRC(count);
                _port.Write(count);
                _port.Close();
            }
        }
        /// <summary>
        /// Builds the DX records for driver 10 the same way as SendGoodsRSDX, but appends them to
        /// BytesForFTP instead of sending them. Each record ends in CRLF, and all-zero PLUs add
        /// nothing.
        /// </summary>
        private void SendGoodsRSDXFTP()
        {
            Items items = new Items();
            string groups = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + groups + ")", "goods");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                if (GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"])) != INomenclature.SearchResultsType.OneResult)
                    continue;
                if (GlobalData.WHPro.goods.Good.Code == "" || GlobalData.WHPro.goods.Good.BarCode1 == "")
                {
                    continue;
                }
                items.Add(new Item(GlobalData.WHPro.goods.Good));
            }
            items.ReAssignGroupsDX();
            for (int item = 0; item < items.Count; item++)
            {
                string packet = "";

                packet = items[item].ToString();
                BytesForFTP += packet;
            }
        }

        /// <summary>
        /// Closes any earlier client, then connects with the register ID as host and logs in. Any
        /// exception returns false and leaves ftp holding the client that failed.
        /// </summary>
        private bool CheckFTP()
        {
            try
            {
                if (ftp != null)
                {
                    ftp.Close();
                    ftp = null;
                }
                ftp = new FtpClient(ECRID, "A0001001", " ", 30, 21);
                ftp.Login();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// NA version of SendGoodsRS. After the same greeting it sends one "R-N"/"S90" packet led
        /// by SOH and waits for its reply. It then sends the bare records, with no header and no
        /// SOH swap.
        /// </summary>
        private void SendGoodsNA()
        {
            if (!this.Started) return;
            Items items = new Items();
            string groups = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + groups + ")", "goods");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                if (GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"])) != INomenclature.SearchResultsType.OneResult)
                    continue;
                if (GlobalData.WHPro.goods.Good.Code == "" || GlobalData.WHPro.goods.Good.BarCode1 == "")
                {
                    continue;
                }
                items.Add(new Item(GlobalData.WHPro.goods.Good));
            }
            items.ReAssignGroups();

            byte[] recieveBuffer = new byte[2];
            string hello = '\x4' + this.ECRID + '\x5';
            System.Threading.Thread.Sleep(2000);
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.RtsEnable = true;
                _port.DtrEnable = true;
                _port.Write(hello);
            }
            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }

                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            var clearPacket = new Packet("R-N" + '\x2' + "S90", 0x03)
                              .packetString;
            clearPacket = '\x1' + clearPacket.Substring(1);
            if (_port != null && _port.IsOpen) _port.Write(clearPacket);
            incoming = "";
            // This reply wait has no timeout.
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();
            }

            for (int item = 0; item < items.Count; item++)
            {
                string packet;
                if (items.Count == 1)
                {
                    packet = items[item].ToString();
                    packet = new Packet(packet, 0x03)
                                        .packetString;

                    if (_port != null && _port.IsOpen) _port.Write(packet);
                }
                else
                {
                    if (item == 0)
                    {
                        packet = items[item].ToString();
                        packet = new Packet(packet)
                                            .packetString;
                        if (_port != null && _port.IsOpen) _port.Write(packet);
                    }
                    else if (item == items.Count - 1)
                    {
                        packet = items[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null && _port.IsOpen) _port.Write(new Packet(packet, 0x03).packetString);
                    }
                    else
                    {
                        packet = items[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null && _port.IsOpen) _port.Write(new Packet(packet).packetString);
                    }
                }

                incoming = "";
                while (incoming.Length < 2)
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                    Application.DoEvents();
                }
            }

            if (_port != null && _port.IsOpen)
            {
                _port.Write(new byte[1] { (byte)'\x4' }, 0, 1);
                _port.Close();
            }
        }

        /// <summary>
        /// Sends groups to a legacy register. Rows come back ordered by code length and are then
        /// sorted so sub-groups (isMain 0) come before main groups; ReAssignID numbers them in that
        /// order. List.Sort is not stable, so the length order is not guaranteed within each half.
        /// E.g. codes 001 and 001002 make the sub-group 1 and the main group 2, sent as
        /// "8101L02N..." and then "8302N...".
        /// </summary>
        private void SendGroupsRS()
        {
            groups = new Groups();
            string groupIDs = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            // Reads only the configured groups, shortest codes first; the ID list is sanitised the
            // same way as in the goods query.
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Name,Code FROM goodsgroups WHERE ID IN (" + groupIDs + ") ORDER BY LEN(Code) Asc", "groups");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                groups.Add(new Group(row));
            }
            groups.Sort((item0, item1) => item0.isMain.CompareTo(item1.isMain));
            groups.ReAssignID();

            byte[] recieveBuffer = new byte[2];
            string hello = '\x4' + this.ECRID + '\x5';
            // Unlike the goods senders, this has no 2 s pause before the handshake.
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.RtsEnable = true;
                _port.DtrEnable = true;
                _port.Write(hello);
            }
            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            for (int item = 0; item < groups.Count; item++)
            {
                string packet;
                if (groups.Count == 1)
                {
                    // With one group, the whole session is a single ETX packet carrying the
                    // header.
                    packet = new Packet("M-M" + '\x2' + groups[item].ToString(), 0x03)
                                        .packetString;
                    packet = '\x1' + packet.Substring(1);
                    if (_port != null && _port.IsOpen) _port.Write(packet);
                }
                else
                {
                    if (item == 0)
                    {
                        packet = new Packet("M-M" + '\x2' + groups[item].ToString())
                                            .packetString;
                        packet = '\x1' + packet.Substring(1);
                        if (_port != null && _port.IsOpen) _port.Write(packet);
                    }
                    else if (item == groups.Count - 1)
                    {
                        packet = groups[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null && _port.IsOpen) _port.Write(new Packet(packet, 0x03).packetString);
                    }
                    else
                    {
                        if (_port != null && _port.IsOpen) _port.Write(new Packet(groups[item].ToString()).packetString);
                    }

                }
                incoming = "";
                while (incoming.Length < 2)
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                    Application.DoEvents();
                }
            }

            if (_port != null && _port.IsOpen)
            {
                _port.Write(new byte[1] { (byte)'\x4' }, 0, 1);
                _port.Close();
            }
        }

        /// <summary>
        /// DX group sender. The descending sort puts main groups first, and ReAssignIDDX keeps the
        /// numbers parsed from the names. Framing, sequence numbers, reply checks and the closing
        /// count packet match SendGoodsRSDX.
        /// </summary>
        private void SendGroupsRSDX()
        {
            groups = new Groups();
            string groupIDs = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Name,Code FROM goodsgroups WHERE ID IN (" + groupIDs + ") ORDER BY LEN(Code) Asc", "groups");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                groups.Add(new Group(row));
            }
            groups.Sort((item0, item1) => item1.isMain.CompareTo(item0.isMain));
            groups.ReAssignIDDX();

            var pinMessage = '\x5' + this.ECRID + '\x4';
            pinMessage += (char)Packet.CRC(pinMessage);

            System.Threading.Thread.Sleep(2000);
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.RtsEnable = true;
                _port.DtrEnable = true;
                _port.Write(pinMessage);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 4)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 1 && (incoming[1] == '\x4' || incoming[1] == '\x15' || incoming[1] == '\x6'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }
            for (int item = 0; item < groups.Count; item++)
            {
                string packet;
                if (groups.Count == 1)
                {
                    packet = "";
                    packet = new Packet(
                        "P-L" + '\x2' + String.Format("{0:X2}", item + 1) + groups[item].ToString(), 0x03, 0x01
                        ).packetStringDX;
                    if (_port != null && _port.IsOpen) _port.Write(packet);
                }
                else
                {
                    if (item == 0)
                    {
                        packet = "";
                        packet = new Packet(
                            "P-L" + '\x2' + String.Format("{0:X2}", item + 1) + groups[item].ToString(), 0x03, 0x01
                            ).packetStringDX;
                        if (_port != null && _port.IsOpen) _port.Write(packet);
                    }
                    else if (item == groups.Count - 1)
                    {
                        packet = String.Format("{0:X2}", item + 1) + groups[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null && _port.IsOpen) _port.Write(new Packet(packet, 0x03, 0x02).packetStringDX);
                    }
                    else
                    {
                        packet = String.Format("{0:X2}", item + 1) + groups[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null) _port.Write(new Packet(packet, 0x03, 0x02).packetStringDX);
                    }

                }
                incoming = "";
                while (incoming.Length < 6)
                {
                    Application.DoEvents();
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    if (incoming.Length > 3 && (incoming[3] == '\x4' || incoming[3] == '\x15' || incoming[3] == '\x6'))
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                }
            }
            if (_port != null && _port.IsOpen)
            {
                // Same closing count as SendGoodsRSDX; e.g. five groups give "06".
                var count = String.Format("{0:X2}", groups.Count + 1);
                count = '\x2' + count + '\x4' + '\x3';
                count += (char)Packet.CRC(count);
                _port.Write(count);
                _port.Close();
            }
        }

        /// <summary>
        /// Appends the DX group records, main groups first, to BytesForFTP for driver 10; SendData
        /// adds the goods after them.
        /// </summary>
        private void SendGroupsRSDXFTP()
        {
            groups = new Groups();
            string groupIDs = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Name,Code FROM goodsgroups WHERE ID IN (" + groupIDs + ") ORDER BY LEN(Code) Asc", "groups");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                groups.Add(new Group(row));
            }
            groups.Sort((item0, item1) => item1.isMain.CompareTo(item0.isMain));
            groups.ReAssignIDDX();

            for (int item = 0; item < groups.Count; item++)
            {
                string packet = "";
                packet = groups[item].ToString();
                BytesForFTP += packet;
            }
        }

        /// <summary>
        /// NA version of SendGroupsRS, with the same ordering and numbering. After the greeting it
        /// sends the "R-N"/"S90" packet and then the group records, without the "M-M" header or the
        /// SOH lead.
        /// </summary>
        private void SendGroupsNA()
        {
            groups = new Groups();
            string groupIDs = SanitizeIDList(this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2));
            DataSet dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Name,Code FROM goodsgroups WHERE ID IN (" + groupIDs + ") ORDER BY LEN(Code) Asc", "groups");
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                groups.Add(new Group(row));
            }
            groups.Sort((item0, item1) => item0.isMain.CompareTo(item1.isMain));
            groups.ReAssignID();

            byte[] recieveBuffer = new byte[2];
            string hello = '\x4' + this.ECRID + '\x5';
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.RtsEnable = true;
                _port.DtrEnable = true;
                _port.Write(hello);
            }
            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            // The same preparatory packet as in SendGoodsNA. Its reply is awaited before any group
            // record is sent, and that wait has no timeout.
            var clearPacket = new Packet("R-N" + '\x2' + "S90", 0x03)
                              .packetString;
            clearPacket = '\x1' + clearPacket.Substring(1);
            if (_port != null && _port.IsOpen) _port.Write(clearPacket);
            incoming = "";
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();
            }

            for (int item = 0; item < groups.Count; item++)
            {
                string packet;
                if (groups.Count == 1)
                {
                    // NA packets carry the bare record: a single group ends with ETX; with several
                    // groups, all but the last end with ETB.
                    packet = new Packet(groups[item].ToString(), 0x03)
                                        .packetString;

                    if (_port != null && _port.IsOpen) _port.Write(packet);
                }
                else
                {
                    if (item == 0)
                    {
                        packet = new Packet(groups[item].ToString())
                                            .packetString;
                        if (_port != null && _port.IsOpen) _port.Write(packet);
                    }
                    else if (item == groups.Count - 1)
                    {
                        packet = groups[item].ToString();
                        if (!String.IsNullOrEmpty(packet))
                            if (_port != null && _port.IsOpen) _port.Write(new Packet(packet, 0x03).packetString);
                    }
                    else
                    {
                        if (_port != null && _port.IsOpen) _port.Write(new Packet(groups[item].ToString()).packetString);
                    }

                }
                incoming = "";
                while (incoming.Length < 2)
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                    Application.DoEvents();
                }
            }

            if (_port != null && _port.IsOpen)
            {
                _port.Write(new byte[1] { (byte)'\x4' }, 0, 1);
                _port.Close();
            }
        }
        #endregion

        #region Get Commands

        /// <summary>
        /// Reads every client's journal in turn. For each client it sets the same fields as
        /// SendData and skips register IDs shorter than two characters. Unlike SendData, it does
        /// not check Started between clients.
        /// </summary>
        private void GetData()
        {
            GlobalData.WHPro.LoadGoods();
            for (int i = 0; i < clients.Count; i++)
            {
                Client client = clients[i];
                ECRID = client.ECRSerialNumber;
                this.ServerObject = client.Object;
                this.ServerPartner = client.Partner;
                driverID = client.Driver;
                this.DriverID = client.Driver;

                if (ECRID.Length < 2)
                {
                    continue;
                }

                switch (this.DriverID)
                {
                    case 1:
                        GetDataRS();
                        break;
                    case 2:
                        GetDataNA();
                        break;
                    case 3:
                        GetDataRS();
                        break;
                    case 4:
                        GetDataNA();
                        break;
                    case 5:
                        GetDataRS();
                        break;
                    case 6:
                        GetDataNA();
                        break;
                    case 7:
                        GetDataRS();
                        break;
                    case 8:
                        GetDataNA();
                        break;
                    case 9:
                        GetDataRSDX();
                        break;
                    case 10:
                        string FilenameSALES = "";
                        string FilenamePAYMENTS = "";
                        // Driver 10 lists the register's FTP files and downloads those whose names
                        // start with "Z02" (payments) or "Z42" (sales) into the current directory,
                        // deleting any local copy first. When several names match, the last one
                        // listed of each kind is used.
                        if (CheckFTP())
                        {
                            string[] filenameList = ftp.GetFileList();
                            for (int f = 0; f < filenameList.Length; f++)
                            {
                                if (filenameList[f].Length < 3)
                                {
                                }
                                else
                                {
                                    if (filenameList[f].Substring(0, 3) == "Z02")
                                    {
                                        if (System.IO.File.Exists(filenameList[f]))
                                            System.IO.File.Delete(filenameList[f]);
                                        ftp.Download(filenameList[f]);
                                        FilenamePAYMENTS = filenameList[f];
                                    }
                                    if (filenameList[f].Substring(0, 3) == "Z42")
                                    {
                                        if (System.IO.File.Exists(filenameList[f]))
                                            System.IO.File.Delete(filenameList[f]);
                                        ftp.Download(filenameList[f]);
                                        FilenameSALES = filenameList[f];
                                    }
                                }
                            }
                            ftp.Close();
                        }
                        // Runs even when the login fails; GetDataRSDXFTP returns at once if either
                        // file name is still empty.
                        GetDataRSDXFTP(FilenameSALES, FilenamePAYMENTS);
                        break;
                }
            }
        }

        /// <summary>
        /// Reads the sales journal from a serial DX register. After the greeting it sends the
        /// "01Z41" request. For driver 9 it then waits for the reply, sends a second packet, pauses
        /// 1 s and greets again with the ID in upper case. It reads blocks until one contains EOT,
        /// keeping every other block and sending a fixed reply after each, then sends fixed closing
        /// bytes. The text is split into records and saved as JSON, followed by the payment report
        /// and MakeSale.
        /// </summary>
        private void GetDataRSDX()
        {
            Journal j = new Journal();
            List<byte> responceBytes = new List<byte>();

            byte[] recieveBuffer = new byte[2];
            var pinMessage = '\x5' + this.ECRID + '\x4';
            pinMessage += (char)Packet.CRC(pinMessage);
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.DtrEnable = true;
                _port.RtsEnable = true;
                _port.Write(pinMessage);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 4)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 1 && (incoming[1] == '\x4' || incoming[1] == '\x15' || incoming[1] == '\x6'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            var clearPacket = new Packet("L-R" + '\x2' + "Z41\r", 0x03)
                              .packetString;
            // Replaces the value built just above; only this DX form is written.
            clearPacket = new Packet("L-R" + '\x2' + "01Z41\r", 0x03, 0x01)
                              .packetStringDX;


            if (_port != null && _port.IsOpen)
            {
                _port.Write(clearPacket);
                // GetData routes only driver 9 here, so this branch always runs while the port is
                // open.
                if (this.DriverID == 9)
                {
                    incoming = "";
                    while (incoming.Length < 6)
                    {
                        Application.DoEvents();
                        if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                        if (incoming.Length > 3 && (incoming[3] == '\x4' || incoming[3] == '\x15' || incoming[3] == '\x6'))
                        {
                            break;
                        }
                        System.Threading.Thread.Sleep(50);
                    }

                    // Written in its DX form from the one-argument constructor, which frames it
                    // with STX, ETX and a checksum.
                    var askCountPacket = new Packet((char)16 + "1" + '\x2' + "02" + '\x4' + '\x3' + '\x7').packetStringDX;
                    _port.Write(askCountPacket);

                    System.Threading.Thread.Sleep(1000);

                    // The second greeting uses the ID in upper case; the first used it as
                    // configured.
                    pinMessage = '\x5'.ToString() + this.ECRID.ToUpper() + '\x4';
                    pinMessage += (char)Packet.CRC(pinMessage);
                    _port.Write(pinMessage);
                }
            }
            incoming = "";
            // No timeout: the loops wait until EOT appears. Each block ends at the first ETB, ETX
            // or EOT, and one more read collects any bytes that arrived with the terminator.
            while (!incoming.Contains('\x4'.ToString()))
            {
                incoming = "";
                while (!incoming.Contains('\x17'.ToString()) && !incoming.Contains('\x3'.ToString()) && !incoming.Contains('\x4'.ToString()))
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(50);
                }

                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Contains('\x4'.ToString()))
                {
                    // The block holding EOT is not stored.
                    break;
                }
                responceBytes.AddRange(System.Text.Encoding.ASCII.GetBytes(incoming));
                if (_port != null && _port.IsOpen)
                {
                    // A fixed reply after each stored block, followed by a 50 ms pause before the
                    // next block is awaited.
                    _port.Write(new byte[] { 0x02, 0x30, 0x31, 0x06, 0x03, 0x06 }, 0, 6);
                }
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }
            if (_port != null && _port.IsOpen)
            {
                incoming = _port.ReadExisting();
                // Whatever is still buffered is read and discarded, then the fixed closing bytes
                // are sent and the port is closed.
                _port.Write(new byte[] { 0x02, 0x30, 0x32, 0x06, 0x03, 0x05, 0x02, 0x30, 0x31, 0x04, 0x03, 0x04 }, 0, 12);
                _port.Close();
            }

            // The bytes went in as ASCII-encoded text, so decoding them gives back the received
            // characters.
            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());
            // STX is turned into CR so that both separate records; everything from the first ETB
            // in a piece is cut off.
            var responceString = response.Replace('\x2', '\r');
            string[] rawrecords = responceString.Split('\r');


            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            foreach (string record in records)
            {
                // Record kinds by tag: E1 gives the number, E31 the register ID and E51 the time;
                // anything else is tried as a sale line. E31 keeps the 4 characters and E51 the 16
                // characters that start one past the tag, with '/' and ':' in the time turned into
                // '_'.
                if (record.Contains("E1"))
                {
                    // Get number
                    string sNum = record.Substring(record.IndexOf("E1") + 3);
                    // Skips the tag and one more character, e.g. "E1,42,x" gives "42,x" and number
                    // 42.
                    string[] sNumid = sNum.Split(',');
                    // A non-numeric first field throws; the get timer's tick logs it and stops the
                    // server. The ID is then padded to four characters ("7" becomes "7###") and
                    // the time is set to a local 19-character stamp with a 12-hour hour. A later
                    // E31 or E51 record overwrites these.
                    j.number = Convert.ToInt32(sNumid[0]);

                    // Get ECR ID
                    j.ECRID = this.ECRID.PadRight(4, '#');

                    // Get datetime
                    j.datetime = DateTime.Now.ToString("yyyy_MM_dd_hh_mm_ss");
                }
                else if (record.Contains("E31"))
                {
                    // Get ECR ID
                    j.ECRID = record.Substring(record.IndexOf("E31") + 4, 4);
                }
                else if (record.Contains("E51"))
                {
                    // Get datetime
                    j.datetime = (record.Substring(record.IndexOf("E51") + 4, 16)).Replace("/", "_").Replace(":", "_");
                }
                else
                {
                    // Records whose plu is still "0", including blank pieces, are skipped.
                    JournalRecord jr = new JournalRecord(record);
                    // Get SaleOperation Data
                    if (jr.plu != "0")
                    {
                        j.Add(jr);
                        // This total is written to the file, but MakeSale computes its own.
                        j.totalSum += jr.amount21;
                    }
                }
            }

            // MakeSale reads this file back as a plain list of JournalRecord.
            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            // Name layout: the 4-character ID, '_', the 5-digit number, '_' and the time, e.g.
            // "7###_00042_...". MakeSale depends on these positions, so a number above 99999 or a
            // longer ID shifts them.
            string FilenameSALES = System.IO.Path.Combine(this.GlobalExchangeFolder, (j.ECRID + "_" + j.number.ToString("00000") + "_" + j.datetime + ".txt"));
            System.IO.File.WriteAllText(FilenameSALES, serJ);
            // The payment file is written first because MakeSale reads it together with the sales
            // file.
            GetPaymentDataRSDX(System.IO.Path.GetFileNameWithoutExtension(FilenameSALES));
            MakeSale(FilenameSALES);
        }

        /// <summary>
        /// Reads the payment report from a DX register with the same session as GetDataRSDX, but
        /// with the "01Z02" request. It starts after a 1 s pause, since the previous session has
        /// closed the port.
        /// </summary>
        private void GetPaymentDataRSDX(string fileName)
        {
            System.Threading.Thread.Sleep(1000);
            JournalPayments j = new JournalPayments();
            List<byte> responceBytes = new List<byte>();

            byte[] recieveBuffer = new byte[2];
            var pinMessage = '\x5' + this.ECRID + '\x4';
            pinMessage += (char)Packet.CRC(pinMessage);
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.DtrEnable = true;
                _port.RtsEnable = true;
                _port.Write(pinMessage);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 4)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 1 && (incoming[1] == '\x4' || incoming[1] == '\x15' || incoming[1] == '\x6'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            var clearPacket = new Packet("L-R" + '\x2' + "Z02\r", 0x03)
                              .packetString;
            clearPacket = new Packet("L-R" + '\x2' + "01Z02\r", 0x03, 0x01)
                              .packetStringDX;


            if (_port != null && _port.IsOpen)
            {
                _port.Write(clearPacket);
                if (this.DriverID == 9)
                {
                    incoming = "";
                    while (incoming.Length < 6)
                    {
                        Application.DoEvents();
                        if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                        if (incoming.Length > 3 && (incoming[3] == '\x4' || incoming[3] == '\x15' || incoming[3] == '\x6'))
                        {
                            break;
                        }
                        System.Threading.Thread.Sleep(50);
                    }

                    var askCountPacket = new Packet((char)16 + "1" + '\x2' + "02" + '\x4' + '\x3' + '\x7').packetStringDX;
                    _port.Write(askCountPacket);

                    System.Threading.Thread.Sleep(1000);

                    pinMessage = '\x5'.ToString() + this.ECRID.ToUpper() + '\x4';
                    pinMessage += (char)Packet.CRC(pinMessage);
                    _port.Write(pinMessage);
                }
            }
            incoming = "";
            while (!incoming.Contains('\x4'.ToString()))
            {
                incoming = "";
                while (!incoming.Contains('\x17'.ToString()) && !incoming.Contains('\x3'.ToString()) && !incoming.Contains('\x4'.ToString()))
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(50);
                }

                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Contains('\x4'.ToString()))
                {
                    break;
                }
                responceBytes.AddRange(System.Text.Encoding.ASCII.GetBytes(incoming));
                if (_port != null && _port.IsOpen)
                {
                    _port.Write(new byte[] { 0x02, 0x30, 0x31, 0x06, 0x03, 0x06 }, 0, 6);
                }
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }
            if (_port != null && _port.IsOpen)
            {
                incoming = _port.ReadExisting();
                _port.Write(new byte[] { 0x02, 0x30, 0x32, 0x06, 0x03, 0x05, 0x02, 0x30, 0x31, 0x04, 0x03, 0x04 }, 0, 12);
                _port.Close();
            }

            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());

            var responceString = response.Replace('\x2', '\r');
            string[] rawrecords = responceString.Split('\r');

            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            foreach (string record in records)
            {
                // Records containing "4B" are payments: field 1 is the type and field 3 the
                // amount, read only when the record is longer than six characters. E.g.
                // "4B,8,x,12.5" gives type 8, cash for DX, and 12.5. A record with fewer than two
                // fields, or fewer than four when the amount is read, throws; nothing here catches
                // it, so it reaches the timer tick.
                if (record.Contains("4B"))
                {
                    JournalPayment jp = new JournalPayment();
                    jp.paymentType = Convert.ToInt32(record.Split(',')[1]);
                    if (record.Length > 6) jp.paymentSum = Convert.ToDouble(record.Split(',')[3]);
                    j.Add(jp);
                }
            }

            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            // Saved as the sales file's name plus "_p.txt" in the exchange folder, the name
            // MakeSale looks for.
            fileName = System.IO.Path.Combine(this.GlobalExchangeFolder, (fileName + "_p.txt"));
            System.IO.File.WriteAllText(fileName, serJ);
        }

        /// <summary>
        /// Driver 10 version of GetDataRSDX that parses the downloaded sales file instead of
        /// running a serial session.
        /// </summary>
        private void GetDataRSDXFTP(string sales, string payments)
        {
            Journal j = new Journal();
            List<byte> responceBytes = new List<byte>();

            // Produces no output unless both a sales file and a payment file were found.
            if (sales == "" || payments == "") return;

            // Read from the current directory, where GetData downloaded it.
            responceBytes.AddRange(System.IO.File.ReadAllBytes(sales));

            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());
            var responceString = response.Replace('\x2', '\r');
            string[] rawrecords = responceString.Split('\r');


            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            foreach (string record in records)
            {
                if (record.Contains("E1"))
                {
                    // Get number
                    string sNum = record.Substring(record.IndexOf("E1") + 3);
                    string[] sNumid = sNum.Split(',');
                    // The number comes from a stored application property, raised by one and saved
                    // back on each E1 record. The ID is the fourth dot-separated part of the
                    // register ID, e.g. "w.x.y.17" gives "17##"; fewer than four parts throws.
                    j.number = Convert.ToInt32(GlobalData.GetApplicationProperty("UniwellJournalNumber", "0")) + 1;
                    GlobalData.UpdateProperty("UniwellJournalNumber", j.number.ToString("0"));

                    // Get ECR ID
                    j.ECRID = this.ECRID.Split('.')[3].PadRight(4, '#');

                    // Get datetime
                    j.datetime = DateTime.Now.ToString("yyyy_MM_dd_hh_mm_ss");
                }
                else if (record.Contains("E31"))
                {
                    // Get ECR ID
                    j.ECRID = record.Substring(record.IndexOf("E31") + 4, 4);
                }
                else if (record.Contains("E51"))
                {
                    // Get datetime
                    j.datetime = (record.Substring(record.IndexOf("E51") + 4, 16)).Replace("/", "_").Replace(":", "_");
                }
                else
                {
                    JournalRecord jr = new JournalRecord(record);
                    // Get SaleOperation Data
                    if (jr.plu != "0")
                    {
                        j.Add(jr);
                        j.totalSum += jr.amount21;
                    }
                }
            }

            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            string FilenameSALES = System.IO.Path.Combine(this.GlobalExchangeFolder, (j.ECRID + "_" + j.number.ToString("00000") + "_" + j.datetime + ".txt"));
            System.IO.File.WriteAllText(FilenameSALES, serJ);
            // Payments go to the matching _p file before MakeSale reads both files.
            GetPaymentDataRSDXFTP(System.IO.Path.GetFileNameWithoutExtension(FilenameSALES), payments);
            MakeSale(FilenameSALES);
        }

        /// <summary>
        /// Parses the downloaded payment file with the same "4B" rules as GetPaymentDataRSDX and
        /// writes the _p file.
        /// </summary>
        private void GetPaymentDataRSDXFTP(string fileName, string payments)
        {
            System.Threading.Thread.Sleep(1000);
            JournalPayments j = new JournalPayments();
            List<byte> responceBytes = new List<byte>();
            responceBytes.AddRange(System.IO.File.ReadAllBytes(payments));

            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());

            var responceString = response.Replace('\x2', '\r');
            string[] rawrecords = responceString.Split('\r');

            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            foreach (string record in records)
            {
                if (record.Contains("4B"))
                {
                    JournalPayment jp = new JournalPayment();
                    jp.paymentType = Convert.ToInt32(record.Split(',')[1]);
                    if (record.Length > 6) jp.paymentSum = Convert.ToDouble(record.Split(',')[3]);
                    j.Add(jp);
                }
            }

            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            fileName = System.IO.Path.Combine(this.GlobalExchangeFolder, (fileName + "_p.txt"));
            System.IO.File.WriteAllText(fileName, serJ);
        }

        /// <summary>
        /// Reads the sales journal from a legacy register (drivers 1, 3, 5, 7). The greeting is
        /// EOT, the ID and ENQ; the request is "R-N"/"Z41", led by SOH. The code waits for the
        /// register's reply, sends EOT, discards the buffers and after 1 s greets again with the ID
        /// in upper case. Blocks are then read until EOT, each acknowledged with 0x10 0x31, and
        /// parsed into the JSON journal.
        /// </summary>
        private void GetDataRS()
        {
            Journal j = new Journal();
            List<byte> responceBytes = new List<byte>();

            byte[] recieveBuffer = new byte[2];
            string hello = '\x4' + this.ECRID + '\x5';
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.DtrEnable = true;
                _port.RtsEnable = true;
                _port.Write(hello);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            var clearPacket = new Packet("R-N" + '\x2' + "Z41\r", 0x03)
                              .packetString;
            clearPacket = '\x1' + clearPacket.Substring(1);


            if (_port != null && _port.IsOpen)
            {
                _port.Write(clearPacket);
                // Only drivers 1, 3, 5 and 7 are routed to this method, so this branch always
                // runs.
                if (this.DriverID == 1 || this.DriverID == 3 || this.DriverID == 5 || this.DriverID == 7 || this.DriverID == 9)
                {
                    incoming = "";
                    while (incoming.Length < 2)
                    {
                        // This wait has no IsOpen check and no timeout.
                        incoming += _port.ReadExisting();
                        if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                        {
                            break;
                        }
                        System.Threading.Thread.Sleep(50);
                        Application.DoEvents();
                    }

                    hello = '\x4'.ToString();
                    _port.Write(hello);

                    // Drops anything buffered in either direction before the second greeting.
                    _port.DiscardInBuffer();
                    _port.DiscardOutBuffer();

                    System.Threading.Thread.Sleep(1000);

                    hello = '\x4'.ToString() + this.ECRID.ToUpper() + '\x5';
                    _port.Write(hello);
                }

            }
            incoming = "";
            while (!incoming.Contains('\x4'.ToString()))
            {
                incoming = "";
                while (!incoming.Contains('\x17'.ToString()) && !incoming.Contains('\x3'.ToString()) && !incoming.Contains('\x04'.ToString()))
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(50);
                }

                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Contains('\x4'.ToString()))
                {
                    break;
                }

                responceBytes.AddRange(System.Text.Encoding.ASCII.GetBytes(incoming));
                // A two-byte reply after each stored block.
                if (_port != null && _port.IsOpen) _port.Write(new byte[] { (byte)'\x10', (byte)'\x31' }, 0, 2);
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }
            // The port is closed without a closing byte, unlike in the DX readers.
            if (_port != null && _port.IsOpen) _port.Close();

            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());
            string[] rawrecords = response.Replace('\x2', '\r').Split('\r');

            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            foreach (string record in records)
            {
                // E12 gives the four characters that start one past the tag, e.g. "E12 0042" gives
                // 42; non-digits throw. The journal ID and time come only from the E31 and E51
                // records.
                if (record.Contains("E12"))
                {
                    // Get number
                    j.number = Convert.ToInt32(record.Substring(record.IndexOf("E12") + 4, 4));
                }
                else if (record.Contains("E31"))
                {
                    // Get ECR ID
                    j.ECRID = record.Substring(record.IndexOf("E31") + 4, 4);
                }
                else if (record.Contains("E51"))
                {
                    // Get datetime
                    j.datetime = (record.Substring(record.IndexOf("E51") + 4, 16)).Replace("/", "_").Replace(":", "_");
                }
                else
                {
                    JournalRecord jr = new JournalRecord(record);
                    // Get SaleOperation Data
                    if (jr.plu != "0")
                    {
                        j.Add(jr);
                        j.totalSum += jr.amount21;
                    }
                }
            }

            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            // Same name layout as in GetDataRSDX.
            string FilenameSALES = System.IO.Path.Combine(this.GlobalExchangeFolder, (j.ECRID + "_" + j.number.ToString("00000") + "_" + j.datetime + ".txt"));
            System.IO.File.WriteAllText(FilenameSALES, serJ);
            GetPaymentDataRS(System.IO.Path.GetFileNameWithoutExtension(FilenameSALES));
            MakeSale(FilenameSALES);
        }

        /// <summary>
        /// Reads a legacy register's payment report with the same session as GetDataRS, but with
        /// the "Z02" request, after a 1 s pause.
        /// </summary>
        private void GetPaymentDataRS(string fileName)
        {
            System.Threading.Thread.Sleep(1000);
            JournalPayments j = new JournalPayments();
            List<byte> responceBytes = new List<byte>();

            byte[] recieveBuffer = new byte[2];
            string hello = '\x4' + this.ECRID + '\x5';
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.DtrEnable = true;
                _port.RtsEnable = true;
                _port.Write(hello);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 2)
            {
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            var clearPacket = new Packet("R-N" + '\x2' + "Z02\r", 0x03)
                              .packetString;
            clearPacket = '\x1' + clearPacket.Substring(1);


            if (_port != null && _port.IsOpen)
            {
                _port.Write(clearPacket);
                // The same re-greeting as in GetDataRS.
                if (this.DriverID == 1 || this.DriverID == 3 || this.DriverID == 5 || this.DriverID == 7 || this.DriverID == 9)
                {
                    incoming = "";
                    while (incoming.Length < 2)
                    {
                        incoming += _port.ReadExisting();
                        if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                        {
                            break;
                        }
                        System.Threading.Thread.Sleep(50);
                        Application.DoEvents();
                    }

                    hello = '\x4'.ToString();
                    _port.Write(hello);

                    _port.DiscardInBuffer();
                    _port.DiscardOutBuffer();

                    System.Threading.Thread.Sleep(1000);

                    hello = '\x4'.ToString() + this.ECRID.ToUpper() + '\x5';
                    _port.Write(hello);
                }
            }

            incoming = "";
            while (!incoming.Contains('\x4'.ToString()))
            {
                incoming = "";
                while (!incoming.Contains('\x17'.ToString()) && !incoming.Contains('\x3'.ToString()) && !incoming.Contains('\x04'.ToString()))
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(50);
                }

                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Contains('\x4'.ToString()))
                {
                    break;
                }
                responceBytes.AddRange(System.Text.Encoding.ASCII.GetBytes(incoming));
                if (_port != null && _port.IsOpen) _port.Write(new byte[] { (byte)'\x10', (byte)'\x31' }, 0, 2);
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }
            if (_port != null && _port.IsOpen) _port.Close();

            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());
            string[] rawrecords = response.Replace('\x2', '\r').Split('\r');

            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            int maxCount;
            int k;
            foreach (string record in records)
            {
                switch (this.DriverID)
                {
                    case 1:
                    case 2:
                    case 3:
                    case 4:
                        // Drivers 1-4 have payment slots 1-5; the others have slots 1-25.
                        maxCount = 5;
                        break;
                    default:
                        maxCount = 25;
                        break;
                }
                // A record matches when its text up to and including the first '/' is "11" plus
                // the slot number and '/'. E.g. "113/a/b/1250" gives type 113 and amount 12.5. A
                // record without '/' compares an empty string and matches nothing.
                for (k = 1; k <= maxCount; k++)
                    if (record.Substring(0, record.IndexOf('/') + 1) == "11" + k.ToString("0") + "/")
                    {
                        JournalPayment jp = new JournalPayment();
                        jp.paymentType = Convert.ToInt32("11" + k.ToString("0"));
                        string[] allrecord = record.Split('/');
                        // Field 3 is in hundredths.
                        if (allrecord.Length > 3) jp.paymentSum = Convert.ToDouble(allrecord[3]) / 100;
                        j.Add(jp);
                    }
            }

            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            fileName = System.IO.Path.Combine(this.GlobalExchangeFolder, (fileName + "_p.txt"));
            System.IO.File.WriteAllText(fileName, serJ);
        }

        /// <summary>
        /// NA version of GetDataRS: the same greeting and "Z41" request, but without the wait, EOT
        /// and second greeting afterwards; blocks are read right away.
        /// </summary>
        private void GetDataNA()
        {
            Journal j = new Journal();
            List<byte> responceBytes = new List<byte>();

            byte[] recieveBuffer = new byte[2];
            string hello = '\x4' + this.ECRID + '\x5';
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.DtrEnable = true;
                _port.RtsEnable = true;
                _port.Write(hello);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 2)
            {
                Application.DoEvents();
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            var clearPacket = new Packet("R-N" + '\x2' + "Z41\r", 0x03)
                              .packetString;
            clearPacket = '\x1' + clearPacket.Substring(1);


            if (_port != null && _port.IsOpen)
            {
                _port.Write(clearPacket);
            }

            incoming = "";
            while (!incoming.Contains('\x4'.ToString()))
            {
                incoming = "";
                while (!incoming.Contains('\x17'.ToString()) && !incoming.Contains('\x3'.ToString()) && !incoming.Contains('\x04'.ToString()))
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(50);
                }

                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Contains('\x4'.ToString()))
                {
                    break;
                }

                responceBytes.AddRange(System.Text.Encoding.ASCII.GetBytes(incoming));
                if (_port != null && _port.IsOpen) _port.Write(new byte[] { (byte)'\x10', (byte)'\x31' }, 0, 2);
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }
            if (_port != null && _port.IsOpen) _port.Close();

            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());
            string[] rawrecords = response.Replace('\x2', '\r').Split('\r');


            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            foreach (string record in records)
            {
                if (record.Contains("E12"))
                {
                    // Get number
                    j.number = Convert.ToInt32(record.Substring(record.IndexOf("E12") + 4, 4));
                }
                else if (record.Contains("E31"))
                {
                    // Get ECR ID
                    j.ECRID = record.Substring(record.IndexOf("E31") + 4, 4);
                }
                else if (record.Contains("E51"))
                {
                    // Get datetime
                    j.datetime = (record.Substring(record.IndexOf("E51") + 4, 16)).Replace("/", "_").Replace(":", "_");
                }
                else
                {
                    JournalRecord jr = new JournalRecord(record);
                    // Get SaleOperation Data
                    if (jr.plu != "0")
                    {
                        j.Add(jr);
                        j.totalSum += jr.amount21;
                    }
                }
            }

            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            string FilenameSALES = System.IO.Path.Combine(this.GlobalExchangeFolder, (j.ECRID + "_" + j.number.ToString("00000") + "_" + j.datetime + ".txt"));
            System.IO.File.WriteAllText(FilenameSALES, serJ);
            GetPaymentDataNA(System.IO.Path.GetFileNameWithoutExtension(FilenameSALES));
            MakeSale(FilenameSALES);
        }

        private void GetPaymentDataNA(string fileName)
        {
            // Waits 10 s before reopening the port for the payment session, which otherwise
            // follows GetDataNA's steps with the "Z02" request.
            System.Threading.Thread.Sleep(10000);

            JournalPayments j = new JournalPayments();
            List<byte> responceBytes = new List<byte>();

            byte[] recieveBuffer = new byte[2];
            string hello = '\x4' + this.ECRID + '\x5';
            if (_port != null && !_port.IsOpen)
            {
                _port.Open();
                _port.RtsEnable = false;
                _port.DtrEnable = false;
                _port.DtrEnable = true;
                _port.RtsEnable = true;
                _port.Write(hello);
            }

            string incoming = "";
            int timeout = 0;
            while (incoming.Length < 2)
            {
                Application.DoEvents();
                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Length > 0 && (incoming[0] == '\x4' || incoming[0] == '\x15'))
                {
                    break;
                }
                System.Threading.Thread.Sleep(50);

                if (++timeout > 20)
                {
                    StopWorking();
                    this.ServerMessage = "ECR timeout";
                    return;
                }
            }

            var clearPacket = new Packet("R-N" + '\x2' + "Z02\r", 0x03)
                              .packetString;
            clearPacket = '\x1' + clearPacket.Substring(1);


            if (_port != null && _port.IsOpen)
            {
                _port.Write(clearPacket);
            }

            incoming = "";
            while (!incoming.Contains('\x4'.ToString()))
            {
                incoming = "";
                while (!incoming.Contains('\x17'.ToString()) && !incoming.Contains('\x3'.ToString()) && !incoming.Contains('\x04'.ToString()))
                {
                    if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(50);
                }

                if (_port != null && _port.IsOpen) incoming += _port.ReadExisting();
                if (incoming.Contains('\x4'.ToString()))
                {
                    break;
                }

                responceBytes.AddRange(System.Text.Encoding.ASCII.GetBytes(incoming));
                if (_port != null && _port.IsOpen)
                {
                    _port.Write(new byte[] { (byte)'\x10', (byte)'\x31' }, 0, 2);
                }
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }
            if (_port != null && _port.IsOpen) _port.Close();

            string response = System.Text.Encoding.ASCII.GetString(responceBytes.ToArray());
            string[] rawrecords = response.Replace('\x2', '\r').Split('\r');

            List<string> records = new List<string>();
            for (int i = 0; i < rawrecords.Length; i++)
            {
                if (rawrecords[i].Contains('\x17'.ToString()))
                {
                    rawrecords[i] = rawrecords[i].Remove(rawrecords[i].IndexOf('\x17'));
                }
                records.Add(rawrecords[i]);
            }

            int maxCount;
            int k;
            foreach (string record in records)
            {
                switch (this.DriverID)
                {
                    case 1:
                    case 2:
                    case 3:
                    case 4:
                        maxCount = 5;
                        break;
                    default:
                        maxCount = 25;
                        break;
                }
                for (k = 1; k <= maxCount; k++)
                    if (record.Substring(0, record.IndexOf('/') + 1) == "11" + k.ToString("0") + "/")
                    {
                        JournalPayment jp = new JournalPayment();
                        jp.paymentType = Convert.ToInt32("11" + k.ToString("0"));
                        string[] allrecord = record.Split('/');
                        // NA payment records carry the amount in field 1, in hundredths; e.g.
                        // "112/4500" gives type 112 and 45.
                        if (allrecord.Length > 1) jp.paymentSum = Convert.ToDouble(allrecord[1]) / 100;
                        j.Add(jp);
                    }
            }

            string serJ = JsonConvert.SerializeObject(j, Formatting.Indented);
            fileName = System.IO.Path.Combine(this.GlobalExchangeFolder, (fileName + "_p.txt"));
            System.IO.File.WriteAllText(fileName, serJ);

            System.IO.File.WriteAllText(fileName, serJ);
        }

        /// <summary>
        /// Posts one saved journal as a sale and a refund. It reads the records from the JSON file,
        /// takes the ID, number and time back from the file name and totals the amounts. It selects
        /// the client's object and partner, puts each record with a non-negative quantity into a
        /// sale and each negative one into a refund, and finds goods by PLU. Payments from the _p
        /// file go on the sale. Each saved operation gets a receipt row; a failed save is logged.
        /// </summary>
        private void MakeSale(string fileName)
        {
            if (!System.IO.File.Exists(fileName)) return;
            string serJ = System.IO.File.ReadAllText(fileName);
            List<JournalRecord> records = JsonConvert.DeserializeObject<List<JournalRecord>>(serJ);

            Journal j = new Journal();
            j.AddRange(records);
            string name = System.IO.Path.GetFileName(fileName);
            // Positions match the name built by the readers: characters 0-3 are the ID, 5-9 the
            // number, and 16 characters from position 11 the time.
            j.ECRID = name.Substring(0, 4);
            j.number = Convert.ToInt32(name.Substring(5, 5));
            j.datetime = name.Substring(11, 16);

            for (int item = 0; item < j.Count; item++)
            {
                // DX amounts are already in currency; other drivers give hundredths, so 1250 adds
                // 12.5. The same total goes into both receipt rows.
                if (this.DriverID == 9 | this.DriverID == 10)
                    j.totalSum += j[item].amount21;
                else
                {
                    j.totalSum += j[item].amount21 / 100;
                }

            }

            // If the configured object is not found exactly once, object 1 is selected instead;
            // the partner is handled the same way.
            if (((Nomenclature)GlobalData.WHPro.objects).Find(this.ServerObject) != INomenclature.SearchResultsType.OneResult)
                ((Nomenclature)GlobalData.WHPro.objects).Find(1);

            if (((Nomenclature)GlobalData.WHPro.partners).Find(this.ServerPartner) != INomenclature.SearchResultsType.OneResult)
                ((Nomenclature)GlobalData.WHPro.partners).Find(1);

            var sale = new SaleOperation(GlobalData.WHPro);
            sale.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
            // The document is dated at posting time, and DocNote links it to the journal as
            // ID_number, e.g. "7###_00042".
            sale.baseOperation.DocDate = System.DateTime.Now;
            sale.baseOperation.DocNote = j.ECRID + "_" + j.number.ToString("00000");
            GlobalData.WHPro.LoadGoods();
            foreach (var jr in j)
            {
                JournalRecord jRecord = jr;
                TGood good = new TGood();
                try
                {
                    // The PLU goes through Int64 to drop leading zeros, e.g. "00000000004006"
                    // searches Code '4006', so only a number reaches the SQL. A good that is
                    // missing or not found exactly once, or a non-numeric PLU, books the line on
                    // good ID 1.
                    DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE Code = '" + Convert.ToInt64(jRecord.plu).ToString("0") + "'");
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        if (GlobalData.WHPro.goods.Find(Convert.ToInt32(ds.Tables[0].Rows[0][0])) != INomenclature.SearchResultsType.OneResult)
                            good.ID = 1;
                        else
                            good = GlobalData.WHPro.goods.Good;
                    }
                    else
                        good.ID = 1;
                }
                catch (Exception ex)
                {
                    good.ID = 1;
                    Logger.RegisterMessage(this, ex.Message);
                }
                // Quantity and unit price depend on the driver. Only records with a non-negative
                // quantity are sold here; negative ones are refunded below.
                switch (this.DriverID)
                {
                    case 1:
                        // Drivers 1, 3 and 5 use the 21 pair with amounts in hundredths: amount21
                        // 1250 and qtty21 2 give 2 at 6.25. A zero quantity passes the check, and
                        // the double division then gives Infinity or NaN.
                        if (jRecord.qtty21 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty21, 3),
                                      Math.Round((jRecord.amount21 / 100) / jRecord.qtty21, 6));
                        break;

                    case 2:
                        // NA drivers give quantities in thousandths: qtty11 1500 and amount11 300
                        // give 1.5 at 2.
                        if (jRecord.qtty11 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;

                    case 3:
                        if (jRecord.qtty21 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty21, 3),
                                      Math.Round((jRecord.amount21 / 100) / jRecord.qtty21, 6));
                        break;

                    case 4:
                        if (jRecord.qtty11 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;

                    case 5:
                        if (jRecord.qtty21 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty21, 3),
                                      Math.Round((jRecord.amount21 / 100) / jRecord.qtty21, 6));
                        break;

                    case 6:
                        if (jRecord.qtty11 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;

                    case 7:
                        // Driver 7 uses the 12 pair but otherwise works like driver 1.
                        if (jRecord.qtty12 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty12, 3),
                                      Math.Round((jRecord.amount12 / 100) / jRecord.qtty12, 6));
                        break;

                    case 8:
                        if (jRecord.qtty11 >= 0)
                            sale.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;

                    case 9:
                        // DX values are already in units: amount11 9.5 and qtty11 2 give 2 at
                        // 4.75.
                        if (jRecord.qtty11 >= 0)
                            sale.AddByID(good.ID,
                                        Math.Round(jRecord.qtty11, 3),
                                        Math.Round(jRecord.amount11 / jRecord.qtty11, 6));
                        break;

                    case 10:
                        if (jRecord.qtty11 >= 0)
                            sale.AddByID(good.ID,
                                        Math.Round(jRecord.qtty11, 3),
                                        Math.Round(jRecord.amount11 / jRecord.qtty11, 6));
                        break;
                }
            }


            // The payment file written next to the sales file; without it the sale has no
            // payments.
            fileName = fileName.Replace(".txt", "_p.txt");
            if (System.IO.File.Exists(fileName))
            {
                serJ = System.IO.File.ReadAllText(fileName);
                List<JournalPayment> records1 = JsonConvert.DeserializeObject<List<JournalPayment>>(serJ);
                JournalPayments j1 = new JournalPayments();
                j1.AddRange(records1);
                // Each category is booked only when its total is positive.
                if (j1.Cash() > 0)
                {
                    sale.Payment(TPaymentType.Cash, j1.Cash());
                }

                if (j1.Card() > 0)
                {
                    sale.Payment(TPaymentType.Card, j1.Card());
                }

                if (j1.Check() > 0)
                {
                    sale.Payment(TPaymentType.Check, j1.Check());
                }

                if (j1.Other() > 0)
                {
                    sale.Payment(TPaymentType.Others, j1.Other());
                }
            }
            // On success a receipt row links the sale to the journal; on failure the invalid
            // column and message are logged and no row is inserted.
            if (sale.Save())
            {
                InsertReceiptData(j, sale);
            }
            else
            {
                Logger.RegisterMessage(this, "Sale saving error:" + sale.InvalidData.Value.ColumnName + " " + sale.InvalidData.Value.Message);
            }


            // The refund pass runs over the same records and is saved whether or not it has lines.
            var refund = new RefundOperation(GlobalData.WHPro);
            refund.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
            refund.baseOperation.DocDate = System.DateTime.Now;
            refund.baseOperation.DocNote = j.ECRID + "_" + j.number.ToString("00000");
            GlobalData.WHPro.LoadGoods();
            foreach (JournalRecord jr in j)
            {
                JournalRecord jRecord = jr;
                TGood good = new TGood();
                // Here the good is found by Find on the PLU string rather than by SQL, and with no
                // try/catch, so a non-numeric PLU throws out of MakeSale.
                if (GlobalData.WHPro.goods.Find(Convert.ToInt64(jRecord.plu).ToString("0")) != INomenclature.SearchResultsType.OneResult)
                    good.ID = 1;
                else
                    good = GlobalData.WHPro.goods.Good;

                switch (this.DriverID)
                {
                    case 1:
                        // The quantity is negated to make it positive; the price divides two
                        // amounts of the same sign, e.g. amount21 -1250 and qtty21 -2 give 2 at
                        // 6.25.
                        if (jRecord.qtty21 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty21 * -1, 3),
                                      Math.Round((jRecord.amount21 / 100) / jRecord.qtty21, 6));
                        break;

                    case 2:
                        // E.g. qtty11 -1500 gives 1.5.
                        if (jRecord.qtty11 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 * -1 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;

                    case 3:
                        if (jRecord.qtty21 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty21 * -1, 3),
                                      Math.Round((jRecord.amount21 / 100) / jRecord.qtty21, 6));
                        break;

                    case 4:
                        if (jRecord.qtty11 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 * -1 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;

                    case 5:
                        if (jRecord.qtty21 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty21 * -1, 3),
                                      Math.Round((jRecord.amount21 / 100) / jRecord.qtty21, 6));
                        break;

                    case 6:
                        if (jRecord.qtty11 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 * -1 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;

                    case 7:
                        if (jRecord.qtty12 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty12 * -1, 3),
                                      Math.Round((jRecord.amount12 / 100) / jRecord.qtty12, 6));
                        break;

                    case 8:
                        if (jRecord.qtty11 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 * -1 / 1000, 3),
                                      Math.Round((jRecord.amount11 / 100) / (jRecord.qtty11 / 1000), 6));
                        break;
                    case 9:
                        if (jRecord.qtty11 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 * -1, 3),
                                      Math.Round(jRecord.amount11 / jRecord.qtty11, 6));
                        break;
                    case 10:
                        if (jRecord.qtty11 < 0)
                            refund.AddByID(good.ID,
                                      Math.Round(jRecord.qtty11 * -1, 3),
                                      Math.Round(jRecord.amount11 / jRecord.qtty11, 6));
                        break;
                }
            }


            if (refund.Save())
            {
                InsertReceiptData(j, refund);
            }
            else
            {
                Logger.RegisterMessage(this, "Refund saving error:" + refund.InvalidData.Value.ColumnName + " " + refund.InvalidData.Value.Message);
            }
        }

        /// <summary>
        /// Adds one ecrreceipts row per saved operation, holding the operation's document number
        /// and date, the journal's number, ID and total, the time text in Description, and the
        /// active user. Values bind in order to the ? placeholders.
        /// </summary>
        private void InsertReceiptData(Journal j, WarehouseProOperation sale)
        {
            GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)", 0, sale.DocNumber, j.number, sale.DocDate, 6, j.ECRID, j.datetime, j.totalSum, GlobalData.WHPro.activeUser.ID, DateTime.Now);
        }

        #endregion Get Commands


    }
}
