/*
 * Runs a polling server on one serial port for several configured clients. Each client is
 * addressed by a byte derived from its serial number. ScanPacketTick picks the next client and
 * sends it a Scan frame, then GetECRRequest reads and frames the reply, and DecodeRequest acts on
 * it by command code: item lookups are answered from the goods catalogue (PopulateItem,
 * PackItemData), while registrations and receipt closes build a per-client OperationProperties
 * that is saved as a sale or refund document. The framing state (originalPacket, bufferDataByte,
 * startCollect, dataCollected, _canSend) is shared by these methods and cleared by ResetParms
 * after each exchange. Item names can be encoded through the nested Arabic shaper.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO.Ports;
using JalreTia;
using JalreTia.Managers;
using System.Reflection;
using JalreTia.Operations;
using System.Windows.Forms;

namespace Kasbi_02MF_Online
{
    /// <summary>
    /// Overrides StartWorking, StopWorking, Init and ToString of the base server. All protocol
    /// handling lives in the private methods below and is driven by this class's own timers.
    /// </summary>
    public class Kasbi_02MF_Online : DeviceServer
    {
        /// <summary>
        /// Returned by ToString.
        /// </summary>
        public const string SERVER_TYPE_NAME = "Касби-02MФ Online";
        private const byte STX = 0x00;
        private const long ms = 10000L;
        /// <summary>
        /// One port is shared by all clients. The first byte of every outgoing frame tells them
        /// apart.
        /// </summary>
        SerialPort _port;
        /// <summary>
        /// The framed packet with one char per received byte. It is used only for the log and for
        /// receivedData; the decoding reads bufferDataByte.
        /// </summary>
        string bufferData = "";
        /// <summary>
        /// Set while a frame is being assembled. ScanPacketTick does not poll while it is set, and
        /// SendMessage spins until it clears.
        /// </summary>
        private bool startCollect;
        /// <summary>
        /// Expected length of the incoming frame: the length byte at index 1 plus 4, for the
        /// address, length, command and checksum bytes.
        /// </summary>
        private int packetSize;
        /// <summary>
        /// Command byte at index 2 of the received frame. It selects the branch in DecodeRequest
        /// and marks CloseReceipt handling in OperationRegistration.
        /// </summary>
        private int commandCode;
        private int packetStartIndex;
        private int packetFinishIndex;
        /// <summary>
        /// Each Tick polls one client through ScanPacketTick.
        /// </summary>
        private Timer _scanPacket;
        /// <summary>
        /// Watchdog used by _checkScan_Tick to rebuild _scanPacket when polling stalls.
        /// </summary>
        private Timer _checkScan;
        /// <summary>
        /// Time of the last poll. Every timeout below is counted from it in 100 ns ticks, so
        /// 20,000,000 ticks is 2 s.
        /// </summary>
        private DateTime _lastScan;
        /// <summary>
        /// Set once a complete frame has been copied into bufferDataByte. ResetParms clears it,
        /// which lets polling resume.
        /// </summary>
        private bool dataCollected;
        /// <summary>
        /// The outgoing frame built by CreatePacket and written by SendMessage.
        /// </summary>
        List<byte> dataPacket;
        /// <summary>
        /// Filled from Clients in the same order at start. ECRCurrentIndex indexes both this list
        /// and _op.
        /// </summary>
        List<Client> ECR;
        int ECREnumCount;
        int ECRCurrentIndex;
        byte factorySign = 0x0A;
        /// <summary>
        /// Serial of the client being polled. CreatePacket turns it into the address byte, so the
        /// initial "000012" gives 0x12.
        /// </summary>
        string ECRSerial = "000012";
        /// <summary>
        /// Encoding chosen through ServerEncoding. FromBCD decodes item codes with it and
        /// PackItemData encodes item names with it.
        /// </summary>
        System.Text.Encoding defString;
        string _logFileName = "log.txt";
        WarehouseProOperation Operation;
        OperationProperties Operation0;
        Dictionary<Client, WarehouseProOperation> ECRLastOperation;
        /// <summary>
        /// Holds the receipt still open for each client. A client without an entry has no receipt
        /// in progress.
        /// </summary>
        Dictionary<Client, OperationProperties> ECRLastOperation0;
        bool _annulment = false;
        /// <summary>
        /// Header values for the ecrreceipts row, one entry per client at the same index as ECR.
        /// </summary>
        OperationProperties[] _op;
        /// <summary>
        /// Raw bytes read from the port. It can hold a Scan frame followed by a request frame.
        /// </summary>
        List<byte> originalPacket;
        byte matchByte;
        char[] receivedData;
        /// <summary>
        /// Bytes of one framed packet. DecodeRequest reads its fields at fixed offsets.
        /// </summary>
        List<byte> bufferDataByte;
        /// <summary>
        /// Cleared right after each write and set again by ResetParms. While it is false,
        /// ScanPacketTick sends no new poll.
        /// </summary>
        bool _canSend = true;
        RequestStruct _decodedRequest;
        AnswerStruct _decodedAnswer;
        /// <summary>
        /// Item from the last lookup. RegisterEvent overwrites its quantity and price fields but
        /// not ID, so a registration is booked against the good found by the preceding lookup.
        /// </summary>
        ItemStruct _item;



        /// <summary>
        /// Declares which base-server settings apply and sets defaults: several clients per server,
        /// RS232 only, 9600 baud and a request interval of 30.
        /// </summary>
        public Kasbi_02MF_Online()
        {
            _AutoStart = true;
            _BaudRate = true;
            _Clients = true;
            _DatabasePath = false;
            _DataBits = true;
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
            _Parity = true;
            _Permission = false;
            _PortNumber = true;
            _Prefix = false;
            _RequestInterval = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTime = false;
            _StopBit = true;
            _Suffix = false;
            _SupportedInterfaces = true;
            _TerminatorKey = false;
            _UseEnter = false;
            _UseExtraSymbols = false;
            _UsePrefixes = false;
            _UseSuffixes = false;
            _UseTerminatorKey = false;
            _ECRSerialNumber = true;
            _Partner = true;
            _Object = true;
            _RecordId = true;
            _DecimalPlaces = true;
            _ServerEncoding = true;

            MultiDevice = true;
            DefaultBaudRate = BaudRates._9600;
            DefaultRequestInterval = 30;
            SupportedInterfaces = new List<Interfaces> {
            Interfaces.RS232,
            };

            SetCulture();
            // Stores the full assembly name, including its version, for the base server.
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
            // Created here so GetEncodedString can use it before any encoding-specific work.
            arabic = new Arabic();
            // Must exist before StartWorking, because ResetParms clears it and runs before the
            // port opens.
            bufferDataByte = new List<byte>();
        }

        /// <summary>
        /// A receipt being built for one client. The header fields mirror the ecrreceipts columns,
        /// and items collects the rows until Save turns them into a warehouse sale or refund
        /// document.
        /// </summary>
        public class OperationProperties
        {
            public int operType;
            public int receiptType;
            public int acct;
            public int receiptID;
            public DateTime receiptDate;
            public string description;
            public double total;
            public int userID;
            public DateTime userRealTime;
            public List<Item> items;

            private WarehouseProOperation Operation;

            /// <summary>
            /// Receipt-wide discount. Save applies it to any row whose own Discount is zero.
            /// </summary>
            public double Discount = 0;
            public OperationProperties()
            {
                items = new List<Item>();
            }

            public int RowCount
            {
                get { return items.Count; }
            }

            /// <summary>
            /// Appends a row with zero discount and always returns true. It is used for refund and
            /// tare registrations.
            /// </summary>
            public bool AddByID(int id, double qtty, double price)
            {
                Item item = new Item();
                item.ID = id;
                item.Price = price;
                item.Qtty = qtty;
                item.Discount = 0;
                items.Add(item);
                return true;
            }

            /// <summary>
            /// Appends a row, or changes the last row when the id is 0, the discount is non-zero
            /// and rows exist. For example, a registration with id 0 and discount 5 sets Discount 5
            /// on the last item.
            /// </summary>
            internal bool AddByID(int id, double qtty, double price, double discount)
            {
                Item t;
                if (id == 0 && discount != 0 && items.Count > 0)
                {
                    t = items[items.Count - 1];
                    // Item is a struct, so t is a copy. Removing the last row and adding the
                    // edited copy back stores the change in the same last position.
                    items.Remove(t);
                    t.Discount = discount;
                }
                else
                {
                    t = new Item();
                    t.ID = id;
                    t.Price = price;
                    t.Qtty = qtty;
                    t.Discount = discount;
                }
                items.Add(t);
                return true;
            }

            /// <summary>
            /// Row numbers at or beyond the count are ignored.
            /// </summary>
            public void DeleteRow(int rowNumber)
            {
                if (items.Count > rowNumber)
                    items.RemoveAt(rowNumber);
            }

            /// <summary>
            /// Returns the header to defaults with fresh timestamps and starts a new empty row
            /// list.
            /// </summary>
            public void Clear()
            {
                operType = 0;
                receiptType = 0;
                acct = 0;
                receiptID = 0;
                receiptDate = DateTime.Now;
                description = "";
                total = 0;
                userID = 0;
                userRealTime = DateTime.Now;
                items = new List<Item>();
            }

            /// <summary>
            /// Creates a refund document when operType is 34 and a sale otherwise. It initialises
            /// the document with whatever partner and object the catalogues currently have
            /// selected, adds every row and saves it.
            /// </summary>
            public bool Save()
            {
                bool result;
                if (operType == 34)
                {
                    Operation = new RefundOperation(GlobalData.WHPro);
                    ((RefundOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                }
                else
                {
                    Operation = new SaleOperation(GlobalData.WHPro);
                    ((SaleOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                }

                result = false;
                foreach (Item item in items)
                {

                    // The row's own discount wins. Only when it is zero does the receipt-wide
                    // Discount apply.
                    result = Operation.AddByID(item.ID, item.Qtty, item.Price, item.Discount != 0 ? item.Discount : Discount);
                }

                // Only the outcome of Operation.Save decides the return value; the AddByID results
                // above are overwritten.
                result = Operation.Save();

                acct = 0;
                if (result)
                {
                    // On success the new document number from the matching register (refund or
                    // sale) becomes acct. It stays 0 on failure.
                    acct = operType == 34 ? Operation.whPro.refund.DocNumber : Operation.whPro.sale.DocNumber;
                }
                else if (Operation.InvalidData.HasValue)
                {
                    Logger.RegisterMessage(this, "OperationRegistration Failed:" + Operation.InvalidData.Value.Message);

                }
                else
                {
                    Logger.RegisterMessage(this, Operation.RowCount + " " + Operation.DocDate + " " + Operation.DocNumber);
                }

                return result;
            }
        }

        /// <summary>
        /// Initialises the warehouse data and loads goods, then creates the port, timers and
        /// per-client state, and opens the port through the overload. It stops early, with nothing
        /// created, when the warehouse data is unavailable.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();
            JalreTia.GlobalData.WHProInit(true);

            if (GlobalData.WHPro == null)
                return;
            GlobalData.WHPro.LoadGoods(false);

            _port = new SerialPort();
            _scanPacket = new Timer();
            _checkScan = new Timer();
            ECR = new List<Client>();
            // Maps the configured ServerEncoding to an encoding name or code page through the
            // global dictionary.
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary[ServerEncoding]);

            ECRLastOperation = new Dictionary<Client, WarehouseProOperation>();
            ECRLastOperation0 = new Dictionary<Client, OperationProperties>();

            // One receipt header per configured client, matching the ECR order filled in the
            // overload.
            _op = new OperationProperties[(Clients.Count)];
            for (int i = 0; i != _op.Length; i++)
            {
                _op[i] = new OperationProperties();
            }

            originalPacket = new List<byte>();
            // originalPacket must exist before this call, since ResetParms clears it.
            ResetParms();

            StartWorking("COM" + PortNumber, BaudRate, Parity, DataBits, StopBit, RequestInterval);

        }

        /// <summary>
        /// Configures and opens the port and starts polling. Nothing happens if the server is
        /// already Started.
        /// </summary>
        public void StartWorking(string portName, int baudRate,
            Parity parity, int dataBits, StopBits stopBits,
            int requestInterval)
        {
            GC.Collect();
            try
            {
                if (!Started)
                {
                    dataPacket = new List<byte>();
                    emptyStruct = new RequestStruct();
                    _port.PortName = portName;
                    _port.BaudRate = baudRate;
                    _port.Parity = parity;
                    _port.DataBits = dataBits;
                    _port.StopBits = stopBits;
                    // Affects only the port's string API. Frames are written and read as raw
                    // bytes.
                    _port.Encoding = Encoding.GetEncoding(866);
                    _port.ReadTimeout = 10000;
                    _port.WriteTimeout = 10000;
                    // Timer intervals are in milliseconds, so the request interval sets the
                    // polling period.
                    _scanPacket.Interval = requestInterval;
                    _scanPacket.Tick += ScanPacketTick;
                    // Only the interval is set here; this method does not start this timer.
                    _checkScan.Interval = requestInterval;
                    foreach (var ecr in Clients)
                        ECR.Add(ecr);
                    // Kept separately so ScanPacketTick can wrap ECRCurrentIndex without touching
                    // the list.
                    ECREnumCount = ECR.Count;
                    _port.Open();
                    _scanPacket.Start();
                    Started = true;
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
                // Marks the server Started even on failure so that StopWorking, which cleans up
                // only when Started, tears everything down below.
                Started = true;
            }
            // A port that failed to open is reported to the user and the server is stopped.
            if (!_port.IsOpen)
            {
                MessageBox.Show(
                    string.Format(GlobalData.TranslateManager.Localize("Port {0} is busy or not exists!"),
                                  _port.PortName));
                StopWorking();
            }
        }


        RequestStruct emptyStruct;
        /// <summary>
        /// If more than 5,000,000 ticks (0.5 s) have passed since the last poll, it discards
        /// _scanPacket, clears framing state and starts a fresh timer with the same handler. The
        /// catch branch builds the new timer without touching the old one.
        /// </summary>
        private void _checkScan_Tick(object sender, EventArgs e)
        {

            var elapsedTicks = DateTime.Now.Ticks - _lastScan.Ticks;
            if (elapsedTicks > 5000000)
            {
                try
                {
                    _scanPacket.Stop();
                    _scanPacket.Tick -= ScanPacketTick;
                    _scanPacket.Dispose();
                    _scanPacket = null;
                    GC.Collect();
                    ResetParms();
                    _scanPacket = new Timer();
                    _scanPacket.Interval = RequestInterval;
                    _scanPacket.Tick += ScanPacketTick;
                    _scanPacket.Start();
                }
                catch (Exception)
                {
                    Logger.RegisterMessage(this, "Restarted scanPacket", true);
                    ResetParms();
                    _scanPacket = new Timer();
                    _scanPacket.Interval = RequestInterval;
                    _scanPacket.Tick += ScanPacketTick;
                    _scanPacket.Start();
                }
            }
        }

        /// <summary>
        /// Logs the port error type only; framing state is left as is.
        /// </summary>
        private void PortErrorReceived(object sender, SerialErrorReceivedEventArgs e)
        {
            Logger.RegisterMessage(this, "PortErrorReceived:" + e.EventType.ToString());
        }




        /// <summary>
        /// Stops both timers, flushes and closes the port, drops per-run state and marks the server
        /// Stopped. Any exception is logged and the remaining steps are skipped.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    _scanPacket.Stop();
                    _checkScan.Stop();
                    if (_port.IsOpen)
                    {
                        // Pending input and output are discarded before Close so no half-read
                        // frame survives into a later start.
                        _port.DiscardInBuffer();
                        _port.DiscardOutBuffer();
                        _port.DiscardInBuffer();
                        _port.Close();
                    }
                    _port = null;
                    _scanPacket.Dispose();
                    _checkScan.Dispose();
                    ECR.Clear();
                    Started = false;
                    _port = null;
                    _scanPacket = null;
                    _checkScan = null;
                    ECR = null;
                    ECRLastOperation = null;
                    ECRLastOperation0 = null;
                    dataPacket = null;
                    GC.Collect();
                    base.StopWorking();
                    Logger.RegisterMessage(this, "Stopped");
                    ServerActiveState = ServerActiveState.Stopped;
                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
            }
            GC.Collect();
        }

        /// <summary>
        /// Only the base initialisation runs here; port setup happens in StartWorking.
        /// </summary>
        public override void Init()
        {
            base.Init();

        }

        #region p(Period)2p port
        /// <summary>
        /// Polls one client per tick in round robin, then waits for and handles its reply
        /// synchronously through GetECRRequest. Exceptions are logged and the framing state is
        /// reset so the next tick can poll again.
        /// </summary>
        private void ScanPacketTick(object sender, EventArgs e)
        {
            var elapsedTicks = DateTime.Now.Ticks - _lastScan.Ticks;
            // If more than 2 s have passed since the last poll, any collection still in progress
            // is abandoned.
            if (elapsedTicks > 20000000)
                ResetParms();

            // No poll is sent while a frame is being assembled or decoded, or while an answer has
            // been written and not yet reset.
            if (startCollect || dataCollected || !_canSend)
            {
                return;
            }
            try
            {
                if (ECREnumCount == 0)
                    return;
                // The index is advanced before use. With 3 clients, starting from index 0, the
                // ticks poll indexes 1, 2, 0, 1 and so on.
                ECRCurrentIndex++;
                if (ECRCurrentIndex >= ECREnumCount)
                    ECRCurrentIndex = 0;
                ECRSerial = ECR[ECRCurrentIndex].ECRSerialNumber;
                // A Scan frame has no data. For serial 12 it is 12 00 18 D5.
                CreatePacket((byte)OperationCode.Scan);

                SendMessage();
                // Stamped after the write, so the 2 s read window in GetECRRequest starts here.
                _lastScan = DateTime.Now;

                GetECRRequest();
            }
            catch (Exception exception)
            {

                Logger.RegisterMessage(this, "ScanPacketTick" + exception.Message);
                ResetParms();
            }
            try
            {
                // Lets queued UI messages run between polls.
                Application.DoEvents();
            }
            catch (Exception exception)
            {
                Logger.RegisterMessage(this, exception);
            }
        }
        #endregion

        /// <summary>
        /// Waits for the polled client's reply and frames it using the length byte, dropping a
        /// leading Scan frame first. It passes one complete packet to DecodeRequest, then calls
        /// ResetParms.
        /// </summary>
        private void GetECRRequest()
        {
            try
            {
                // Waits until at least 5 bytes are available or 2 s have passed since the poll,
                // pumping UI messages every 10 ms.
                while (_port != null && _port.BytesToRead < 5 && DateTime.Now.Ticks - _lastScan.Ticks < 20000000)
                {
                    System.Threading.Thread.Sleep(10);
                    Application.DoEvents();

                }
                if (_port != null)
                {
                    var rbytesCount = _port.BytesToRead;
                    // If no reply arrived and nothing is buffered, the exchange ends and polling
                    // resumes.
                    if (rbytesCount == 0 && originalPacket.Count == 0)
                    {
                        ResetParms();
                        return;
                    }
                    byte[] rbuffer = new byte[rbytesCount];
                    int rbytes = _port.Read(rbuffer, 0, rbuffer.Length);

                    // Logs the bytes both as hex and as ASCII text.
                    Logger.RegisterMessage(this, "Read A: Bytes[" + BitConverter.ToString(rbuffer).Replace('-', ' ') + "] String[" + Encoding.ASCII.GetString(rbuffer) + "]", true);
                    string data1 = "";
                    originalPacket.AddRange(rbuffer);
                    if (!startCollect)
                    {
                        startCollect = true;
                        packetStartIndex = 0;
                    }
                    if (startCollect)
                    {
                        // Size and command are read only once enough bytes exist. With one data
                        // byte, a length byte of 1 gives packetSize 5.
                        if (originalPacket.Count > 2)
                            packetSize = originalPacket[1] + 4;
                        if (originalPacket.Count > 3)
                            commandCode = originalPacket[2];

                        // A complete Scan frame at the front carries no request. Five bytes are
                        // dropped, size and command are read from what follows, and the method
                        // calls itself to handle the rest.
                        if (originalPacket.Count >= packetSize && commandCode == (byte)OperationCode.Scan)
                        {
                            originalPacket.RemoveRange(0, 5);
                            if (originalPacket.Count > 2)
                                packetSize = originalPacket[1] + 4;
                            if (originalPacket.Count > 3)
                                commandCode = originalPacket[2];
                            if (originalPacket.Count == 0)
                            {
                                ResetParms();
                                return;
                            }
                            // The recursive call first waits again for 5 bytes, then appends them
                            // to what remains in originalPacket.
                            GetECRRequest();
                        }
                        else
                        {
                            // Keeps reading until the whole frame is buffered or 2 s have passed
                            // since the poll.
                            while (_port != null && originalPacket.Count < packetSize && DateTime.Now.Ticks - _lastScan.Ticks < 20000000)
                            {

                                rbytesCount = _port.BytesToRead;
                                rbuffer = new byte[rbytesCount];
                                rbytes = _port.Read(rbuffer, 0, rbuffer.Length);
                                Logger.RegisterMessage(this, "Read B: Bytes[" + BitConverter.ToString(rbuffer).Replace('-', ' ') + "] String[" + Encoding.ASCII.GetString(rbuffer) + "]", true);
                                originalPacket.AddRange(rbuffer);
                                System.Threading.Thread.Sleep(10);
                                Application.DoEvents();
                            }
                            Logger.RegisterMessage(this, "OriginalPacket: Bytes[" + BitConverter.ToString(originalPacket.ToArray()).Replace('-', ' ') + "] String[" + Encoding.ASCII.GetString(originalPacket.ToArray()) + "]", true);

                            // Decoding happens only when the full frame arrived and a size was
                            // read. A short frame is left in place for the 2 s reset in
                            // ScanPacketTick.
                            if (originalPacket.Count >= packetSize && packetSize > 0)
                            {
                                // Only the first packetSize bytes are copied; any bytes after them
                                // are discarded by ResetParms.
                                for (int i = packetStartIndex; i < packetSize; i++)
                                {
                                    bufferData += (char)originalPacket[i];
                                    bufferDataByte.Add(originalPacket[i]);
                                }
                                dataCollected = true;
                                // Cleared before decoding so the SendMessage call inside
                                // DecodeRequest does not spin.
                                startCollect = false;
                                if (bufferDataByte.Count == 0)
                                {
                                    ResetParms();
                                }
                                else
                                {


                                    DecodeRequest(bufferData);
                                }
                            }
                        }
                    }
                }
                if (!dataCollected) return;
                receivedData = new char[bufferData.Length];
                receivedData = bufferData.ToCharArray();

                // DecodeRequest has already answered. ResetParms clears the buffers and sets
                // _canSend so the next tick can poll.
                ResetParms();
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
            }
        }






        private Arabic arabic;
        /// <summary>
        /// Parses bufferDataByte at fixed offsets for the command held in commandCode and writes
        /// the reply frame. Scan and NoOperation frames get no reply; any other unknown command is
        /// echoed back with one zero data byte.
        /// </summary>
        private void DecodeRequest(string encodedstring)
        {
            _decodedRequest = new RequestStruct();
            _decodedRequest.CommandCode = (byte)commandCode;
            OperationCode answerCode = (OperationCode)(byte)commandCode;
            _decodedRequest.CommandCode = (byte)commandCode;
            Logger.RegisterMessage(this, answerCode.ToString(), true);
            byte[] sendData;
            switch (answerCode)
            {
                case OperationCode.GetItemByCodeRequest:

                    // Bytes 3 to 15 hold the item code as text in defString; FromBCD keeps only
                    // its digits.
                    _decodedRequest.ItemCode = this.FromBCD(bufferDataByte.GetRange(3, 13)).ToString();
                    
                    // Bytes 16 to 19 are big-endian. 00 00 03 E8 is 1000, which becomes a
                    // multiplier of 1.0 after the division below.
                    _decodedRequest.Multiplier = this.FromBinary(bufferDataByte.GetRange(16, 4));
                    
                    _decodedRequest.Multiplier /= 1000;
                    PopulateItem(_decodedRequest.ItemCode);
                    // The answer reuses the request command byte, and its data is either the item
                    // record or a single error code byte.
                    CreatePacket((byte)OperationCode.GetItemByCodeRequest, PackItemData().ToArray());
                    SendMessage();
                    break;
                case OperationCode.GetItemByBarcodeRequest:
                    _decodedRequest.ItemCode = this.FromBCD(bufferDataByte.GetRange(3, 13)).ToString();
                    
                    _decodedRequest.Multiplier = this.FromBinary(bufferDataByte.GetRange(16, 4));
                    _decodedRequest.Multiplier /= 1000;
                    PopulateItem(_decodedRequest.ItemCode);
                    CreatePacket((byte)OperationCode.GetItemByBarcodeRequest, PackItemData().ToArray());
                    SendMessage();
                    break;                            
                // Layout of the registration: byte 3 is the operation type, byte 4 the section,
                // bytes 5 to 8 the quantity in thousandths, bytes 9 to 12 the price, bytes 13 and
                // 14 the discount in hundredths, byte 15 the discount flag and bytes 16 to 19 the
                // sum.
                case OperationCode.RegisterEvent:
                    _decodedRequest.CommandCode = bufferDataByte[3];

                    _item.Section = bufferDataByte[4];
                    // For example, bytes 00 00 05 DC are 1500, which gives a quantity of 1.5.
                    _item.Qtty = (this.FromBinary(bufferDataByte.GetRange(5, 4)) / 1000.0);
                    // Price and sum are scaled by DecimalPlaces, so 1250 with 2 places is 12.50.
                    _item.Price = (this.FromBinary(bufferDataByte.GetRange(9, 4)) / Math.Pow(10, DecimalPlaces));
                    _item.Discount = (this.FromBinary(bufferDataByte.GetRange(13, 2)) / Math.Pow(10, 2));
                    _item.DiscountFlag = bufferDataByte[15];
                    _item.Sum = (this.FromBinary(bufferDataByte.GetRange(16, 4)) / Math.Pow(10, DecimalPlaces));
                    _item.Number = bufferDataByte[15];
                    OperationRegistration();

                    // Acknowledged with one zero data byte.
                    CreatePacket((byte)OperationCode.RegisterEvent, new byte[1]);
                    SendMessage();
                    break;
                // Byte 14 holds the receipt kind, bytes 4 and 5 the receipt number and bytes 16 to
                // 19 the paid sum.
                case OperationCode.CloseReceipt:
                    _decodedRequest.CommandCode = bufferDataByte[14];
                    _decodedRequest.PaymentSum = (this.FromBinary(bufferDataByte.GetRange(16, 4)) / Math.Pow(10, DecimalPlaces));
                    _decodedRequest.ReceiptNumber = this.FromBinary(bufferDataByte.GetRange(4, 2));

                    OperationRegistration();
                    // OperationRegistration sets SaleRestricted when no receipt was open for the
                    // client. The reply then carries 17 data bytes, the first one set to 1.
                    if (_item.ErrorCode == ErrorCodes.SaleRestricted)
                    {
                        sendData = new byte[17];
                        sendData[0] = 0x01;
                        CreatePacket((byte)OperationCode.CloseReceipt, sendData);
                    }
                    else
                    {
                        CreatePacket((byte)OperationCode.CloseReceipt, new byte[1]);
                    }
                    SendMessage();
                    break;
                case OperationCode.Scan:
                    break;
                case OperationCode.NoOperation:
                    break;

                default:
                    CreatePacket((byte)answerCode, new byte[1]);
                    SendMessage();
                    break;
            }
        }
        /// <summary>
        /// Logs a frame by turning each byte into a char and handing it to the char overload.
        /// </summary>
        private void RegisterEvent(IEnumerable<byte> dataBytes, PacketType packetType)
        {

            string ecrreceiptsString = "";
            foreach (var b in dataBytes)
            {
                ecrreceiptsString += (char)b;
            }
            RegisterEvent(ecrreceiptsString, packetType);
            GC.Collect();
        }

        /// <summary>
        /// Builds one log entry for a frame: a timestamp, a lowercase hex dump and the fields of
        /// either _decodedAnswer or _decodedRequest, depending on packetType.
        /// </summary>
        private void RegisterEvent(IEnumerable<char> dataString, PacketType packetType)
        {

            string _dataString = "";
            foreach (var b in dataString)
                _dataString += string.Format("{0:x2} ", FromBCDFormatA(new byte[] { (byte)b }));
            string answerString = "";
            answerString += string.Format("\r\n{0} {1} \r\n{2}: {3}\r\n", DateTime.Now.ToShortDateString(), DateTime.Now.ToString("HH:mm:ss.ffffff"), packetType, _decodedRequest.OperationName);
            answerString += string.Format("{0}\r\n", _dataString);
            if (packetType == PacketType.Answer)
            {
                answerString += string.Format("PacketStart: 0x{0:X}\r\n", _decodedAnswer.PacketStart);
                answerString += string.Format("CommandCode: {0}\r\n", (char)_decodedAnswer.CommandCode);
                answerString += string.Format("ErrorCode: {0}\r\n", _decodedAnswer.ErrorCode);
                answerString += string.Format("ItemName: {0}\r\n", _decodedAnswer.ItemName);
                answerString += string.Format("ItemPrice: {0}\r\n", _decodedAnswer.ItemPrice);
                answerString += string.Format("ItemSection: {0}\r\n", _decodedAnswer.ItemSection);
                answerString += string.Format("ItemVAT: {0}\r\n", _decodedAnswer.ItemVAT);
                answerString += string.Format("ItemMeasure: {0}\r\n", _decodedAnswer.ItemMeasure);
                answerString += string.Format("ItemStock: {0}\r\n", _decodedAnswer.ItemStock);
                answerString += string.Format("CardDiscountValue: {0}\r\n", _decodedAnswer.CardDiscountValue);
                answerString += string.Format("ServerDate: {0}\r\n", _decodedAnswer.ServerDate);
                answerString += string.Format("ServerTime: {0}\r\n", _decodedAnswer.ServerTime);
                answerString += string.Format("PacketFinish: 0x{0:X}\r\n", _decodedAnswer.PacketFinish);
                answerString += string.Format("CRC: {0}\r\n", _decodedAnswer.CRC);
            }
            else
            {
                answerString += string.Format("PacketStart: 0x{0:X}\r\n", _decodedRequest.PacketStart);
                answerString += string.Format("CommandCode: {0}\r\n", (char)_decodedRequest.CommandCode);
                answerString += string.Format("RequestId: {0}\r\n", _decodedRequest.RequestId);
                answerString += string.Format("RertriesCount: {0}\r\n", _decodedRequest.RertriesCount);
                answerString += string.Format("FirstPosition: {0}\r\n", _decodedRequest.FirstPosition);
                answerString += string.Format("ItemCode: {0}\r\n", _decodedRequest.ItemCode);
                answerString += string.Format("Multiplier: {0}\r\n", _decodedRequest.Multiplier);
                answerString += string.Format("FreeSum: {0}\r\n", _decodedRequest.FreeSum);
                answerString += string.Format("Section: {0}\r\n", _decodedRequest.Section);
                answerString += string.Format("BySum: {0}\r\n", _decodedRequest.BySum);
                answerString += string.Format("CardType: {0}\r\n", _decodedRequest.CardType);
                answerString += string.Format("CardId: {0}\r\n", _decodedRequest.CardId);
                answerString += string.Format("PaymentType: {0}\r\n", _decodedRequest.PaymentType);
                answerString += string.Format("PaymentSum: {0}\r\n", _decodedRequest.PaymentSum);
                answerString += string.Format("ReceiptNumber: {0}\r\n", _decodedRequest.ReceiptNumber);
                answerString += string.Format("PacketFinish: 0x{0:X}\r\n", _decodedRequest.PacketFinish);
                answerString += string.Format("CRC: {0:}\r\n", _decodedRequest.CRC);
            }
            Logger.RegisterMessage(this, "RegisterEvent" + answerString, true);
        }

        /// <summary>
        /// Applies the current registration to the client's open receipt, or closes the receipt. It
        /// does nothing when the client's object or partner is not found in the catalogues. Those
        /// lookups also select the partner and object that Save uses.
        /// </summary>
        private void OperationRegistration()
        {
            try
            {
                if (((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.objects).Find(ECR[ECRCurrentIndex].Object) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
                    return;
                if (((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.partners).Find(ECR[ECRCurrentIndex].Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
                    return;

                // TryGetValue always runs first, so Operation0 is either the stored receipt or
                // null. A new one is created only for a registration, never for CloseReceipt.
                if (!(ECRLastOperation0.TryGetValue(ECR[ECRCurrentIndex], out Operation0) || commandCode == (byte)OperationCode.CloseReceipt))

                {
                    Logger.RegisterMessage(this, "OpenReceipt", true);
                    // A first registration of type Refund (2) opens a refund receipt with operType
                    // 34 and receiptType 3; any other type opens a sale with operType 2 and
                    // receiptType 1.
                    if (_decodedRequest.CommandCode == 0x02)
                    {
                        Operation0 = new OperationProperties();
                        Operation0.operType = 34;
                        Operation0.receiptType = 3;
                        _op[ECRCurrentIndex].operType = 34;
                        _op[ECRCurrentIndex].receiptType = 3;
                    }
                    else
                    {
                        Operation0 = new OperationProperties();
                        Operation0.operType = 2;
                        Operation0.receiptType = 1;
                        _op[ECRCurrentIndex].operType = 2;
                        _op[ECRCurrentIndex].receiptType = 1;

                    }
                }
                // CloseReceipt is switched on value 0, which matches no case, so only the closing
                // block below runs for it.
                switch (commandCode == (byte)OperationCode.CloseReceipt ? (ECROperType)0 : (ECROperType)_decodedRequest.CommandCode)
                {
                    case ECROperType.ReceiptDiscount:
                        //SaleDiscount
                        if (Operation0 != null)
                        {
                            // A discount flag of 2 keeps the discount positive; any other flag
                            // negates it.
                            Operation0.Discount = _item.DiscountFlag == 2 ? _item.Discount : _item.Discount * -1;
                            // Remove and Add store the receipt under the client without the
                            // duplicate-key error that Add alone would raise. A receipt created
                            // above is kept only by cases that reach this step.
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 0", true);
                        }
                        break;
                    case ECROperType.Sale:
                        // Sale rows carry their own signed discount. An id of 0 with a discount
                        // changes the last row instead, as AddByID explains.
                        if (Operation0 != null && Operation0.AddByID(_item.ID, _item.Qtty, _item.Price, _item.DiscountFlag == 2 ? _item.Discount : _item.Discount * -1))
                        {
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 1", true);
                        }
                        break;
                    case ECROperType.Refund:
                        // Refund rows are added without a discount.
                        if (Operation0 != null && Operation0.AddByID(_item.ID, _item.Qtty, _item.Price))
                        {
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 2", true);
                        }
                        break;
                    case ECROperType.Tare:
                        if (Operation0 != null && Operation0.AddByID(_item.ID, _item.Qtty, _item.Price))
                        {
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 3", true);
                        }
                        break;
                    case ECROperType.StornSale:
                        // Removes the last row. The three storno cases behave the same.
                        if (Operation0 != null && Operation0.RowCount > 0)
                        {
                            Operation0.DeleteRow(Operation0.RowCount - 1);
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 4", true);
                        }
                        break;
                    case ECROperType.StornRefund:
                        //RefundStorno
                        if (Operation0 != null && Operation0.RowCount > 0)
                        {
                            Operation0.DeleteRow(Operation0.RowCount - 1);
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 5", true);
                        }
                        break;
                    case ECROperType.StornTare:
                        //TareStorno
                        if (Operation0 != null && Operation0.RowCount > 0)
                        {
                            Operation0.DeleteRow(Operation0.RowCount - 1);
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 6", true);
                        }
                        break;
                    case ECROperType.SaleWithDiscount:
                        if (Operation0 != null && Operation0.AddByID(_item.ID, _item.Qtty, _item.Price, _item.DiscountFlag == 2 ? _item.Discount : _item.Discount * -1))
                        {
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 7", true);
                        }
                        break;
                    case ECROperType.TareWithDiscount:
                        // Here a flag of 1 keeps the discount positive, unlike the flag-2 rule
                        // used for sales.
                        if (Operation0 != null && Operation0.AddByID(_item.ID, _item.Qtty, _item.Price, _item.DiscountFlag == 1 ? _item.Discount : _item.Discount * -1))
                        {
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation0.Add(ECR[ECRCurrentIndex], Operation0);
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "Unsucsess 8", true);
                        }
                        break;

                    // Empties the receipt and resets the framing. The receipt remains registered
                    // for the client and is not saved.
                    case ECROperType.VoidAll:

                        if (Operation0 != null)
                        {
                            Operation0.Clear();
                            Logger.RegisterMessage(this, "ECROperType.VoidAll", true);
                        }
                        ResetParms();

                        break;
                    case ECROperType.SaleRepeat:
                        break;
                    case ECROperType.TareRepeat:
                        break;
                }

                Logger.RegisterMessage(this, ((ECROperType)_decodedRequest.CommandCode).ToString(), true);
                // The registration has been consumed. The next one needs a fresh lookup to fill
                // ID.
                _item = new ItemStruct();

                if (commandCode == (byte)OperationCode.CloseReceipt)
                {
                    Logger.RegisterMessage(this, OperationCode.CloseReceipt.ToString());
                    // The paid sum and receipt number from the device go into the ecrreceipts row.
                    _op[ECRCurrentIndex].total = _decodedRequest.PaymentSum;
                    _op[ECRCurrentIndex].receiptID = (int)_decodedRequest.ReceiptNumber;

                    // Kinds 4 and 5 record only a void or refund row through InsertReceiptData and
                    // leave any open receipt untouched.
                    if (_decodedRequest.CommandCode == 0x04 || _decodedRequest.CommandCode == 0x05)
                    {
                        InsertReceiptData(_decodedRequest.CommandCode == 0x04 ? MIReceiptType.VoidFiscal : MIReceiptType.RefundFiscal, _decodedRequest.PaymentSum, (int)_decodedRequest.ReceiptNumber);
                        _decodedRequest = new RequestStruct();
                        _item = new ItemStruct();
                        ResetParms();
                        return;
                    }

                    if (ECRLastOperation0.TryGetValue(ECR[ECRCurrentIndex], out Operation0))
                    {
                        // Closing a receipt with no rows discards it without saving or writing a
                        // row.
                        if (Operation0.RowCount == 0)
                        {
                            Operation0.Clear();
                            ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                            Logger.RegisterMessage(this, "Operation Cleared", true);
                            ResetParms();
                            return;
                        }
                        else
                        {
                            try
                            {
                                // On success the document number is copied into the header and one
                                // ecrreceipts row is inserted. The ten placeholders match the ten
                                // columns in order.
                                if (Operation0.Save())
                                {
                                    _op[ECRCurrentIndex].acct = Operation0.acct;

                                    _op[ECRCurrentIndex].receiptDate = DateTime.Now;
                                    _op[ECRCurrentIndex].userRealTime = DateTime.Now;
                                    _op[ECRCurrentIndex].userID = GlobalData.WHPro.activeUser.ID;
                                    _op[ECRCurrentIndex].description = "";
                                    GlobalData.WHPro.dbApp.ExecuteScalar(@"INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)", _op[ECRCurrentIndex].operType, _op[ECRCurrentIndex].acct, _op[ECRCurrentIndex].receiptID, _op[ECRCurrentIndex].receiptDate, _op[ECRCurrentIndex].receiptType, ECR[ECRCurrentIndex].ECRSerialNumber, _op[ECRCurrentIndex].description, _op[ECRCurrentIndex].total, _op[ECRCurrentIndex].userID, _op[ECRCurrentIndex].userRealTime);
                                    Operation0.Clear();
                                    ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                                    _decodedRequest = new RequestStruct();
                                    _item = new ItemStruct();

                                }
                                else
                                {
                                    Logger.RegisterMessage(this, "Operation Not Saved", true);
                                    // A receipt that fails to save is dropped for this client as
                                    // well, so the device's next registration starts a new one.
                                    PopulateItem(null);
                                    _decodedRequest = new RequestStruct();
                                    _item = new ItemStruct();
                                    ResetParms();
                                    Operation0.Clear();
                                    ECRLastOperation0.Remove(ECR[ECRCurrentIndex]);
                                }
                            }
                            catch (Exception e)
                            {
                                Logger.RegisterMessage(this, e);
                            }
                        }
                    }
                    else
                    {
                        // Closing when no receipt is open sets SaleRestricted, which DecodeRequest
                        // turns into the 17-byte reply.
                        _item.ErrorCode = ErrorCodes.SaleRestricted;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
            }
        }

        /// <summary>
        /// Writes an ecrreceipts row with OperType and Acct 0 for a receipt that has no warehouse
        /// document. A database error is logged and not rethrown.
        /// </summary>
        private void InsertReceiptData(MIReceiptType miReceiptType, double paymentSum, int receiptNumber)
        {
            try
            {
                GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)", 0, 0, receiptNumber, DateTime.Now, (int)miReceiptType, ECR[ECRCurrentIndex].ECRSerialNumber, "", paymentSum, GlobalData.WHPro.activeUser.ID, DateTime.Now);
            }
            catch (Exception e)
            {

                Logger.RegisterMessage(this, e);
            }
        }

        private void GetErrorCode()
        {
            _decodedAnswer.ErrorCode = 0;
            OperationRegistration();
        }


        /// <summary>
        /// Looks the item up and copies it into _decodedAnswer. The name is padded to 40
        /// characters, cut to exactly 40 and then encoded.
        /// </summary>
        private void GetItemInfo()
        {
            PopulateItem(_decodedRequest.ItemCode);
            OperationRegistration();
            if (_decodedRequest.ItemCode == null)
                return;
            _decodedAnswer.ItemName = GetEncodedString(_item.Name.PadRight(40, ' ').Substring(0, 40));
            _decodedAnswer.ItemPrice = _item.Price;
            _decodedAnswer.ItemSection = _item.Section;
            _decodedAnswer.ItemVAT = _item.VAT;
            _decodedAnswer.ItemMeasure = _item.Measure;
            _decodedAnswer.ItemStock = _item.Stock;
            _decodedAnswer.ErrorCode = (byte)_item.ErrorCode;
        }

        private void GetCardInfo()
        {
            // The discount is a fixed value, not read from any data.
            _decodedAnswer.CardDiscountValue = 10;
        }

        private void GetDateTime()
        {
            // Date and time are each written as text ending in a NUL char.
            _decodedAnswer.ServerDate = string.Format("{0:MM/dd/yy}\0", DateTime.Today);
            _decodedAnswer.ServerTime = string.Format("{0:hh:mm:ss}\0", DateTime.Now);
        }

        /// <summary>
        /// Fills the answer header. The client number is appended as 4 little-endian bytes, so
        /// serial 12 gives 0C 00 00 00.
        /// </summary>
        private void GetPacketHeader()
        {
            _decodedAnswer.PacketStart = 0x00;
            _decodedAnswer.ECRLogicNumber.AddRange(ToBCDFormatA(Convert.ToInt32(ECRSerial), 4));
            // Answer commands are the request command plus 0x20, so 0x08 would answer as 0x28.
            _decodedAnswer.CommandCode = (byte)(_decodedRequest.CommandCode + 0x20);
        }

        private void GetPacketFooter()
        {

        }

        /// <summary>
        /// Handles incoming bytes as they arrive, using the same framing as GetECRRequest but
        /// without waiting.
        /// </summary>
        private void PortDataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            try
            {
                var rbytesCount = _port.BytesToRead;
                if (rbytesCount == 0)
                    return;
                var rbuffer = new byte[rbytesCount];
                int rbytes = _port.Read(rbuffer, 0, rbuffer.Length);
                string data1 = "";
                originalPacket.AddRange(rbuffer);
                if (!startCollect)
                {
                    startCollect = true;
                    packetStartIndex = 0;
                }
                if (startCollect)
                {
                    if (originalPacket.Count > 2)
                        packetSize = originalPacket[1] + 4;
                    if (originalPacket.Count > 3)
                        commandCode = originalPacket[2];

                    // A Scan frame is dropped here only when more bytes than its size are already
                    // buffered; otherwise the method waits for more input.
                    if (originalPacket.Count > packetSize && commandCode == (byte)OperationCode.Scan)
                    {
                        originalPacket.RemoveRange(0, 5);
                        if (originalPacket.Count > 2)
                            packetSize = originalPacket[1] + 4;
                        if (originalPacket.Count > 3)
                            commandCode = originalPacket[2];
                        if (originalPacket.Count == 0)
                        {
                            ResetParms();
                            return;
                        }
                        // Fewer than 3 remaining bytes cannot contain a length byte yet, so it
                        // waits for the next event.
                        if (originalPacket.Count < 3)
                            return;
                    }
                    if (originalPacket.Count >= packetSize && packetSize > 0)
                    {
                        for (int i = packetStartIndex; i < packetSize; i++)
                        {
                            bufferData += (char)originalPacket[i];
                            bufferDataByte.Add(originalPacket[i]);
                        }

                        dataCollected = true;
                        startCollect = false;
                        if (bufferDataByte.Count == 0)
                        {
                            ResetParms();
                        }
                        else
                        {


                            DecodeRequest(bufferData);
                        }
                    }
                }

                if (!dataCollected) return;
                receivedData = new char[bufferData.Length];
                receivedData = bufferData.ToCharArray();

                ResetParms();
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }

        /// <summary>
        /// Clears every piece of framing state and re-enables sending. It must run after each
        /// exchange or polling stays blocked by _canSend, startCollect or dataCollected.
        /// </summary>
        public void ResetParms()
        {
            originalPacket.Clear();
            bufferDataByte.Clear();
            bufferData = "";
            packetSize = 0;
            commandCode = 0;
            packetStartIndex = 0;
            packetFinishIndex = 0;
            startCollect = false;
            dataCollected = false;
            _canSend = true;
        }
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        #region Methods
        /// <summary>
        /// Keeps only the ASCII digits. An input without digits gives "0", so the number
        /// conversions that follow never see an empty string.
        /// </summary>
        private string GetDigits(string argString)
        {
            string retstring = "";
            for (int i = 0; i < argString.Length; i++)
            {
                if (argString[i] >= '0' && argString[i] <= '9')
                {
                    retstring += argString[i];
                }
            }
            if (retstring == "")
                retstring = "0";
            return retstring;
        }

        /// <summary>
        /// Fixes the digit string to exactly length characters. With fromRightSide, "ABC-12345678"
        /// at 7 keeps the rightmost digits "2345678" and "42" becomes "0000042"; without it, the
        /// leftmost digits are kept and zeros are added on the right.
        /// </summary>
        private string GetDigits(string argString, int length, bool fromRightSide)
        {
            argString = GetDigits(argString);
            if (argString.Length > length)
            {
                int deleteLength = (argString.Length - length);
                argString = argString.Remove((fromRightSide ? 0 : length), deleteLength);

            }
            else if (argString.Length < length)
            {
                argString = fromRightSide ? argString.PadLeft(length, '0') : argString.PadRight(length, '0');
            }
            return argString;
        }

        /// <summary>
        /// Same fitting as GetDigits, without digit filtering and with space padding. "Milk" at 16
        /// without fromRightSide becomes "Milk" followed by 12 spaces.
        /// </summary>
        private string GetString(string argString, int length, bool fromRightSide)
        {

            if (argString.Length > length)
            {
                int deleteLength = (argString.Length - length);
                argString = argString.Remove((fromRightSide ? 0 : length), deleteLength);

            }
            else if (argString.Length < length)
            {
                argString = fromRightSide ? argString.PadLeft(length, ' ') : argString.PadRight(length, ' ');
            }
            return argString;
        }



        /// <summary>
        /// Reads bytes as a little-endian number by prepending each byte's hex pair, so {0x34,
        /// 0x12} gives 0x1234, which is 4660.
        /// </summary>
        private static long FromBCDFormatA(IEnumerable<byte> data)
        {
            IEnumerator<byte> enumerator = data.GetEnumerator();


            string value = "";
            while (enumerator.MoveNext())
            {

                value = string.Format("{0:X2}", enumerator.Current) + value;
            }
            return Convert.ToInt64(value.Trim(), 16);

        }
        /// <summary>
        /// Reads bytes as a big-endian number. 00 00 04 E2 gives 1250.
        /// </summary>
        private long FromBinary(IEnumerable<byte> data)
        {
            // The leading "0" makes an empty input parse as 0. Input that cannot be parsed is
            // logged and also yields 0.
            string value = "0";
            try
            {
                IEnumerator<byte> enumerator = data.GetEnumerator();

                while (enumerator.MoveNext())
                {
                    value += string.Format("{0:X2}", enumerator.Current);
                }
                return Convert.ToInt64(value.Trim(), 16);
            }
            catch (Exception)
            {
                Logger.RegisterMessage(this, "FromBinary:" + value + " data:" + Encoding.ASCII.GetString(data.ToArray()));
            }
            return 0;
        }

        /// <summary>
        /// Decodes the bytes as text in defString and parses the digits in base 10. The text
        /// "0004600123456" gives 4600123456, losing its leading zeros; failures are logged and
        /// return 0.
        /// </summary>
        private long FromBCD(IEnumerable<byte> data)
        {
            string value = "";
            try
            {
                IEnumerator<byte> enumerator = data.GetEnumerator();

                List<byte> bytes = new List<byte>();

                while (enumerator.MoveNext())
                {

                    bytes.Add((byte)enumerator.Current);
                }
                value = defString.GetString(bytes.ToArray());
                return Convert.ToInt64(GetDigits(value.Trim()), 10);
            }
            catch (Exception)
            {
                Logger.RegisterMessage(this, "FromBCD" + value + " data:" + Encoding.ASCII.GetString(data.ToArray()));
            }
            return 0;
        }



        /// <summary>
        /// The checksum is (0xFF − byte sum) mod 256, so all frame bytes plus the checksum add up
        /// to 0xFF mod 256. For 12 00 18 the sum is 0x2A and the checksum is 0xD5.
        /// </summary>
        private byte CRC(byte[] sequence)
        {
            long val = 0;
            for (int i = 0; i < sequence.Length; i++)
            {
                val += sequence[i];
            }
            val = 0xFF - val;
            // GetBytes of a long gives 8 bytes, and on a little-endian host bytes[0] is the low
            // byte, which keeps the result correct when the difference is negative.
            byte[] bytes = BitConverter.GetBytes(val);
            if (bytes.Length > 2)
            {
                bytes = new byte[2] { bytes[0], bytes[1] };
            }
            else if (bytes.Length < 2)
            {
                bytes = new byte[2] { bytes[0], 0 };
            }
            return bytes[0];
        }

        /// <summary>
        /// Builds a frame without data, like a Scan poll.
        /// </summary>
        private void CreatePacket(byte cmd)
        {
            CreatePacket(cmd, new byte[0]);
        }

        /// <summary>
        /// Frame layout: address byte, data length, command, data, checksum. The length byte
        /// excludes the three header bytes and the checksum, matching the +4 used when reading.
        /// </summary>
        private void CreatePacket(byte cmd, byte[] data)
        {
            dataPacket = new List<byte>();
            // The serial number is printed as decimal digits and its first two digits are read as
            // hex. Serial 12 becomes 0x12, and 123 also gives 0x12.
            dataPacket.Add(ToBCDX(Convert.ToInt32(ECRSerial), 0, 1)[0]);
            dataPacket.Add(0x00);
            dataPacket.Add(cmd);

            if (data.Length > 0)
                dataPacket.AddRange(data);
            dataPacket[1] = (byte)(dataPacket.Count - 3);
            dataPacket.Add(CRC(dataPacket.ToArray()));
        }

        /// <summary>
        /// Fills _item from the goods catalogue. A null code gives a ReceiptInvalid placeholder and
        /// an unknown code gives an ItemInfoAbsent placeholder.
        /// </summary>
        private void PopulateItem(string code)
        {
            bool found = false;
            Logger.RegisterMessage(this, "PopulateItem:" + code, true);
            if (code == null)
            {
                _item = new ItemStruct { ErrorCode = ErrorCodes.ReceiptInvalid, Name = "".PadLeft(15, ' '), Code = "0", Barcode = "".PadLeft(13, ' '), PLU = 0, Price = 0, VAT = 0 };
                return;
            }

            Telbebex.Nomenclatures.Nomenclature goods = (Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.goods;
            // The round trip through decimal drops leading zeros, so "000123" becomes "123".
            code = Convert.ToDecimal(code).ToString();
            // Code -1 selects the good named by the request Section. If none is found, good 1 is
            // used, and its VAT group is aligned with the group found under Section, or with group
            // 1, before the goods are reloaded.
            if (code == "-1")
            {
                if (goods.Find(_decodedRequest.Section.ToString()) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
                {
                    goods.Find(1L);
                    if (((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.vatgroups).Find(_decodedRequest.Section) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
                    {
                        if (GlobalData.WHPro.vatgroups.VATGroup.ID != GlobalData.WHPro.goods.Good.VATGroupID)
                        {
                            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET TaxGroup = ? WHERE ID = ?", GlobalData.WHPro.vatgroups.VATGroup.ID, GlobalData.WHPro.goods.Good.ID);
                            GlobalData.WHPro.LoadGoods(false);
                            ((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.goods).Find(1L);
                        }
                    }
                    else if (GlobalData.WHPro.goods.Good.VATGroupID != 1)
                    {
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET TaxGroup = 1 WHERE ID = ?", GlobalData.WHPro.goods.Good.ID);
                        GlobalData.WHPro.LoadGoods(false);
                        ((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.goods).Find(1L);
                    }
                }
            }
            else
            {
                code = GetDigits(code);
                // Codes 0 and 1 are not searched and end as not found. Others are tried first as a
                // barcode, then as a code.
                if (Convert.ToInt64(code) > 1)
                {
                    if (GlobalData.WHPro.goods.FindByBarcode(code))
                        found = true;
                    else if (goods.Find(code) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
                        found = true;
                    else
                    {
                        // A miss reloads the goods once and retries both searches, so items added
                        // since the last load can be found.
                        GlobalData.WHPro.LoadGoods(false);
                        if (GlobalData.WHPro.goods.FindByBarcode(code))
                            found = true;
                        else if (((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.goods).Find(code) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
                            found = true;
                    }
                }
                if (!found)
                {
                    _item = new ItemStruct { ErrorCode = ErrorCodes.ItemInfoAbsent, Name = "".PadLeft(15, ' '), Code = "0", Barcode = "".PadLeft(13, ' '), PLU = 0, Price = 0, VAT = 0 };
                    Logger.RegisterMessage(this, "PopulateItem: Not Found " + code + "/" + _item.ErrorCode, true);
                    return;
                }
            }

            ((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.objects).Find(ECR[ECRCurrentIndex].Object);
            ((Telbebex.Nomenclatures.Nomenclature)GlobalData.WHPro.partners).Find(ECR[ECRCurrentIndex].Partner);
            // The good selected by the last successful Find is read from the catalogue.
            var good = GlobalData.WHPro.goods.Good;
            _item = new ItemStruct
            {
                PLU = Convert.ToInt32(GetDigits(good.Code, 7, true)),
                Barcode = GetDigits(good.BarCode1, 13, true),
                Name = GetString(good.Name, 16, false),
                Price = good.PriceOut,
                Stock = 1,
                Section = (byte)Math.Abs(good.VATGroupID),
                Group = (byte)Math.Abs(good.GroupID),
                Measure = good.BarCode1.ToLower().Contains("w") ? (byte)1 : (byte)0,
                VAT = (byte)good.VATGroupID,
                Discount = 0,
                Code = GetDigits(good.Code, 7, true),
                ErrorCode = ErrorCodes.NoError,
                ID = good.ID
            };
            Logger.RegisterMessage(this, "PopulateItem: Found " + code + "/" + _item.ID + "/" + _item.Price.ToString("0.00"), true);
        }

        /// <summary>
        /// Builds the lookup answer data. A found item gives its price, name, VAT byte, multiplier
        /// and PLU; otherwise the data is the single error code byte.
        /// </summary>
        private List<byte> PackItemData()
        {
            List<byte> data = new List<byte>();
            if (_item.ErrorCode == ErrorCodes.NoError)
            {
                // The price is big-endian and scaled by DecimalPlaces, so 12.5 with 2 places is 00
                // 00 04 E2.
                data.AddRange(ToBinary(_item.Price, (short)DecimalPlaces, 4));
                data.AddRange(defString.GetBytes(_item.Name));
                data.Add(_item.VAT);
                // The multiplier goes back scaled by 10^4, so 1.0 is 10000, which is 00 00 27 10.
                data.AddRange(ToBinary(_decodedRequest.Multiplier, 4, 4));
                // The PLU is written as 8 BCD digits, so 1234 becomes 00 00 12 34.
                data.AddRange(ToBCDX(_item.PLU, 0, 4));
            }
            else
            {
                data.Add((byte)_item.ErrorCode);
            }
            return data;
        }
        #endregion Methods



        /// <summary>
        /// Writes dataPacket after flushing the port. It first pumps UI messages until no frame is
        /// being collected.
        /// </summary>
        private void SendMessage()
        {
            while (startCollect)
            {
                Application.DoEvents();
            }
            bufferDataByte.Clear();
            _canSend = true;
            // Stale input is discarded, so any bytes from an earlier frame cannot mix into the
            // reply.
            _port.DiscardInBuffer();
            _port.DiscardOutBuffer();
            _port.Write(dataPacket.ToArray(), 0, dataPacket.Count);
            // Blocks further polls until ResetParms runs after the reply.
            _canSend = false;
            Logger.RegisterMessage(this, "Written: Bytes[" + BitConverter.ToString(dataPacket.ToArray()).Replace('-', ' ') + "] String[" + Encoding.ASCII.GetString(dataPacket.ToArray()) + "]", true);

        }
        /// <summary>
        /// Pumps UI messages until receivedData is set or 100000 passes have run, then resets the
        /// framing state.
        /// </summary>
        private void WaitForECR()
        {
            int i = 0;
            long start = DateTime.Now.Ticks;
            while (receivedData == null)
            {
                Application.DoEvents();

                if (++i >= 100000)
                    {
                          break;
                    }

            }
            ResetParms();
        }


        #region Converts

        /// <summary>
        /// The Arabic shaper handles the windows-1256 and utf-8 encodings; every other encoding
        /// converts text with defString directly.
        /// </summary>
        private byte[] GetEncodedString(string text)
        {
            switch (defString.BodyName)
            {
                case "windows-1256":
                case "utf-8":
                    return arabic.GetBytes(text);

            }
            return defString.GetBytes(text);
        }

        /// <summary>
        /// Despite its name, it writes value × 10^power as little-endian binary. 4660 in 2 bytes
        /// gives 34 12.
        /// </summary>
        private byte[] ToBCDFormatA(double value, short power, short qbytes)
        {

            byte[] data = new byte[qbytes];
            string format = "{0:X" + (qbytes * 2) + "}";
            string bcd = string.Format(format, (long)(value * Math.Pow(10, power)));
            for (int i = 0; i < qbytes; i++)
            {
                data[i] = Convert.ToByte(bcd.Substring((qbytes - i - 1) * 2, 2), 16);
            }
            return data;
        }

        private byte[] ToBCDFormatA(double value, short qbytes)
        {
            return this.ToBCDFormatA(value, 0, qbytes);
        }

        private byte[] ToBCD(double value, short qbytes)
        {
            return this.ToBCD(value, 0, qbytes);
        }


        /// <summary>
        /// Writes value × 10^power as big-endian binary, truncating the fraction. 4660 in 2 bytes
        /// gives 12 34.
        /// </summary>
        private byte[] ToBCD(double value, short power, short qbytes)
        {

            byte[] data = new byte[qbytes];
            string format = "{0:X" + (qbytes * 2) + "}";
            string bcd = string.Format(format, (long)(value * Math.Pow(10, power)));
            for (int i = 0; i < qbytes; i++)
            {
                data[i] = Convert.ToByte(bcd.Substring(i * 2, 2), 16);
            }
            return data;
        }

        /// <summary>
        /// Big-endian binary of value * 10^power, rounded to a whole number. 12.5 at power 2 in 4
        /// bytes gives 1250, which is 00 00 04 E2. Only the first 2 * qbytes hex digits are taken,
        /// so the value must fit.
        /// </summary>
        private byte[] ToBinary(double value, short power, short qbytes)
        {

            byte[] data = new byte[qbytes];
            string format = "{0:X" + (qbytes * 2) + "}";
            string binary = string.Format(format, (long)Math.Round(value * Math.Pow(10, power)));
            for (int i = 0; i < qbytes; i++)
            {
                data[i] = Convert.ToByte(binary.Substring(i * 2, 2), 16);
            }
            return data;
        }

        /// <summary>
        /// Writes value × 10^power as packed BCD, two decimal digits per byte. 1234 in 4 bytes
        /// gives 00 00 12 34; with more digits than fit, only the leading pairs are used.
        /// </summary>
        private byte[] ToBCDX(double value, short power, short qbytes)
        {

            byte[] data = new byte[qbytes];
            string format = "";
            format = format.PadLeft(qbytes * 2, '0');
            string bcd = ((long)(value * Math.Pow(10, power))).ToString(format);
            for (int i = 0; i < qbytes; i++)
            {
                data[i] = Convert.ToByte(bcd.Substring(i * 2, 2), 16);
            }
            return data;
        }

        /// <summary>
        /// Writes one decimal digit per byte and keeps the last qbytes digits. 1234 in 2 bytes
        /// gives 03 04.
        /// </summary>
        private byte[] ToBCDXDoubles(double value, short power, short qbytes)
        {

            byte[] data = new byte[qbytes];
            string format = "";
            format = format.PadLeft(qbytes * 2, '0');
            string bcd = ((long)(value * Math.Pow(10, power))).ToString(format);
            string _bcd = "";
            for (int i = 0; i < bcd.Length; i++)
            {
                _bcd += "0" + bcd.Substring(i, 1);
            }
            _bcd = _bcd.Substring(_bcd.Length - (qbytes * 2));
            for (int i = 0; i < qbytes; i++)
            {
                data[i] = Convert.ToByte(_bcd.Substring(i * 2, 2), 16);
            }
            return data;
        }

        #endregion Converts

        #region Arabic
        /// <summary>
        /// Converts text into single-byte codes chosen by each letter's position in its word, and
        /// orders words right to left once any word has been mapped.
        /// </summary>
        internal class Arabic
        {
            /// <summary>
            /// Four tables hold the same keys with the codes for each position. The two-letter
            /// pairs and "|" share one code per table, because GetWordBytes replaces those pairs
            /// with "|".
            /// </summary>
            private Dictionary<string, byte> last;
            private Dictionary<string, byte> middle;
            private Dictionary<string, byte> first;
            private Dictionary<string, byte> indep;
            private enum Position { Last, Middle, First, Indep };
            /// <summary>
            /// Set by GetWordBytes for each character and read by GetSymbol.
            /// </summary>
            private Position position;
            /// <summary>
            /// Set by GetSymbol when any character of the current word was mapped; it makes that
            /// word's bytes come out reversed.
            /// </summary>
            private bool needReverse = false;
            private bool needGlobalReverse = false;
            public Arabic()
            {
                last = new Dictionary<string, byte>();
                middle = new Dictionary<string, byte>();
                first = new Dictionary<string, byte>();
                indep = new Dictionary<string, byte>();


                last.Add("آ", 202);
                last.Add("أ", 194);
                last.Add("ؤ", 220);
                last.Add("إ", 201);
                last.Add("ئ", 253);
                last.Add("ا", 222);
                last.Add("ب", 223);
                last.Add("ة", 203);
                last.Add("ت", 224);
                last.Add("ث", 225);
                last.Add("ج", 226);
                last.Add("ح", 227);
                last.Add("خ", 228);
                last.Add("د", 229);
                last.Add("ذ", 230);
                last.Add("ر", 231);
                last.Add("ز", 232);
                last.Add("س", 233);
                last.Add("ش", 234);
                last.Add("ص", 235);
                last.Add("ض", 236);
                last.Add("ط", 237);
                last.Add("ظ", 238);
                last.Add("ع", 239);
                last.Add("غ", 240);
                last.Add("ف", 241);
                last.Add("ق", 242);
                last.Add("ك", 243);
                last.Add("ل", 244);
                last.Add("م", 245);
                last.Add("ن", 246);
                last.Add("ه", 247);
                last.Add("و", 248);
                last.Add("ى", 204);
                last.Add("ي", 249);
                last.Add("٠", 128);
                last.Add("١", 129);
                last.Add("٢", 130);
                last.Add("٣", 131);
                last.Add("٤", 132);
                last.Add("٥", 133);
                last.Add("٦", 134);
                last.Add("٧", 135);
                last.Add("٨", 136);
                last.Add("٩", 137);
                last.Add("،", 255);
                last.Add("ء", 254);
                last.Add("لا", 126);
                last.Add("لإ", 126);
                last.Add("لأ", 126);
                last.Add("لآ", 126);
                last.Add("|", 126);


                middle.Add("آ", 202);
                middle.Add("أ", 194);
                middle.Add("ؤ", 220);
                middle.Add("إ", 201);
                middle.Add("ئ", 252);
                middle.Add("ا", 222);
                middle.Add("ب", 195);
                middle.Add("ة", 203);
                middle.Add("ت", 196);
                middle.Add("ث", 197);
                middle.Add("ج", 198);
                middle.Add("ح", 199);
                middle.Add("خ", 200);
                middle.Add("د", 229);
                middle.Add("ذ", 230);
                middle.Add("ر", 231);
                middle.Add("ز", 232);
                middle.Add("س", 205);
                middle.Add("ش", 206);
                middle.Add("ص", 207);
                middle.Add("ض", 208);
                middle.Add("ط", 209);
                middle.Add("ظ", 210);
                middle.Add("ع", 211);
                middle.Add("غ", 212);
                middle.Add("ف", 213);
                middle.Add("ق", 214);
                middle.Add("ك", 215);
                middle.Add("ل", 216);
                middle.Add("م", 217);
                middle.Add("ن", 218);
                middle.Add("ه", 219);
                middle.Add("و", 248);
                middle.Add("ى", 204);
                middle.Add("ي", 221);
                middle.Add("٠", 128);
                middle.Add("١", 129);
                middle.Add("٢", 130);
                middle.Add("٣", 131);
                middle.Add("٤", 132);
                middle.Add("٥", 133);
                middle.Add("٦", 134);
                middle.Add("٧", 135);
                middle.Add("٨", 136);
                middle.Add("٩", 137);
                middle.Add("،", 255);
                middle.Add("ء", 254);
                middle.Add("لا", 126);
                middle.Add("لإ", 126);
                middle.Add("لأ", 126);
                middle.Add("لآ", 126);
                middle.Add("|", 126);


                first.Add("آ", 174);
                first.Add("أ", 166);
                first.Add("ؤ", 192);
                first.Add("إ", 173);
                first.Add("ئ", 251);
                first.Add("ا", 138);
                first.Add("ب", 167);
                first.Add("ة", 175);
                first.Add("ت", 168);
                first.Add("ث", 169);
                first.Add("ج", 170);
                first.Add("ح", 171);
                first.Add("خ", 172);
                first.Add("د", 145);
                first.Add("ذ", 146);
                first.Add("ر", 147);
                first.Add("ز", 148);
                first.Add("س", 177);
                first.Add("ش", 178);
                first.Add("ص", 179);
                first.Add("ض", 180);
                first.Add("ط", 181);
                first.Add("ظ", 182);
                first.Add("ع", 183);
                first.Add("غ", 184);
                first.Add("ف", 185);
                first.Add("ق", 186);
                first.Add("ك", 187);
                first.Add("ل", 188);
                first.Add("م", 189);
                first.Add("ن", 190);
                first.Add("ه", 191);
                first.Add("و", 164);
                first.Add("ى", 176);
                first.Add("ي", 193);
                first.Add("٠", 128);
                first.Add("١", 129);
                first.Add("٢", 130);
                first.Add("٣", 131);
                first.Add("٤", 132);
                first.Add("٥", 133);
                first.Add("٦", 134);
                first.Add("٧", 135);
                first.Add("٨", 136);
                first.Add("٩", 137);
                first.Add("،", 255);
                first.Add("ء", 254);
                first.Add("لا", 127);
                first.Add("لإ", 127);
                first.Add("لأ", 127);
                first.Add("لآ", 127);
                first.Add("|", 127);


                indep.Add("آ", 174);
                indep.Add("أ", 166);
                indep.Add("ؤ", 192);
                indep.Add("إ", 173);
                indep.Add("ئ", 250);
                indep.Add("ا", 138);
                indep.Add("ب", 139);
                indep.Add("ة", 175);
                indep.Add("ت", 140);
                indep.Add("ث", 141);
                indep.Add("ج", 142);
                indep.Add("ح", 143);
                indep.Add("خ", 144);
                indep.Add("د", 145);
                indep.Add("ذ", 146);
                indep.Add("ر", 147);
                indep.Add("ز", 148);
                indep.Add("س", 149);
                indep.Add("ش", 150);
                indep.Add("ص", 151);
                indep.Add("ض", 152);
                indep.Add("ط", 153);
                indep.Add("ظ", 154);
                indep.Add("ع", 155);
                indep.Add("غ", 156);
                indep.Add("ف", 157);
                indep.Add("ق", 158);
                indep.Add("ك", 159);
                indep.Add("ل", 160);
                indep.Add("م", 161);
                indep.Add("ن", 162);
                indep.Add("ه", 163);
                indep.Add("و", 164);
                indep.Add("ى", 176);
                indep.Add("ي", 165);
                indep.Add("٠", 128);
                indep.Add("١", 129);
                indep.Add("٢", 130);
                indep.Add("٣", 131);
                indep.Add("٤", 132);
                indep.Add("٥", 133);
                indep.Add("٦", 134);
                indep.Add("٧", 135);
                indep.Add("٨", 136);
                indep.Add("٩", 137);
                indep.Add("،", 255);
                indep.Add("ء", 254);
                indep.Add("لا", 127);
                indep.Add("لإ", 127);
                indep.Add("لأ", 127);
                indep.Add("لآ", 127);
                indep.Add("|", 127);
            }

            /// <summary>
            /// Shapes each space-separated word. Once a word had a mapped character, it and every
            /// later word are put in front, so "w1 w2" becomes w2, space, w1, space. The output
            /// always has the untrimmed input length.
            /// </summary>
            public byte[] GetBytes(string text)
            {
                int oldlength = text.Length;
                text = text.Trim();
                string[] words = text.Split(' ');
                List<byte> list = new List<byte>();
                needGlobalReverse = false;
                foreach (string word in words)
                {
                    needReverse = false;
                    byte[] arr = GetWordBytes(word);
                    if (needReverse) needGlobalReverse = true;
                    if (needGlobalReverse)
                    {
                        list.Insert(0, 32);
                        // GetWordBytes runs a second time here, which gives the same bytes as arr.
                        list.InsertRange(0, GetWordBytes(word));
                    }
                    else
                    {
                        list.AddRange(GetWordBytes(word));
                        list.Add(32);
                    }
                }

                // Trailing bytes beyond the trimmed text length are cut, which removes the extra
                // space added after the last word.
                if (list.Count > text.Length)
                    list.RemoveRange(text.Length, list.Count - text.Length);
                
                // When letter pairs made the output shorter, zero bytes pad it back to the
                // original length.
                list.AddRange(new byte[oldlength - list.Count]);
                return list.ToArray();
            }
            /// <summary>
            /// Maps each character to its positional code. Characters without a code are written as
            /// their low byte, and the result is reversed when anything was mapped.
            /// </summary>
            public byte[] GetWordBytes(string text)
            {
                string symbol = "";
                // Each of these letter pairs becomes a single "|", so it uses one output byte.
                text = text.Replace("لا", "|");
                text = text.Replace("لإ", "|");
                text = text.Replace("لأ", "|");
                text = text.Replace("لآ", "|");
                byte[] bytes = new byte[text.Length];
                List<byte> list = new List<byte>();

                int last = text.Length - 1;
                int first = 0;

                for (int i = first; i <= last; i++)
                {
                    if (i == first)
                    {
                        // A single-character word is independent; otherwise the first character
                        // takes the first form.
                        position = (i == last || text[i + 1] == ' ') ? Position.Indep : Position.First;
                    }
                    else if (i == last)
                    {
                        // The last character is independent after a space or after a letter listed
                        // in IsGhost; otherwise it takes the last form.
                        position = (text[i - 1] == ' ' || IsGhost(text[i - 1])) ? Position.Indep : Position.Last;
                    }
                    else
                    {

                        // Words from GetBytes contain no spaces, so for them only the last test
                        // applies: after a letter listed in IsGhost the first form is used,
                        // otherwise the middle form.
                        if (text[i + 1] == ' ' && text[i - 1] == ' ')
                        {
                            position = Position.Indep;
                        }
                        if (text[i - 1] != ' ' && text[i + 1] == ' ')
                        {
                            if (IsGhost(text[i - 1]))
                                position = Position.First;
                            else position = Position.Last;
                        }
                        if (text[i - 1] == ' ' && text[i + 1] != ' ')
                        {
                            position = Position.First;
                        }
                        if (text[i - 1] != ' ' && text[i + 1] != ' ')
                        {
                            if (IsGhost(text[i - 1]))
                                position = Position.First;
                            else position = Position.Middle;
                        }


                    }
                
                // GetSymbol returns 0 for a miss, and no table holds 0, so zero means the
                // character is not mapped.
                byte s = GetSymbol(text[i] + "");
                if (s != 0)
                {
                    list.Add(s);
                }
                else
                {
                    list.Add((byte)text[i]);
                }
            }
                if (needReverse)
                    list.Reverse();
                return list.ToArray();
        }

    /// <summary>
    /// Looks the character up in the table for the current position and flags the word for reversal
    /// on a hit.
    /// </summary>
    private byte GetSymbol(string s)
    {
        byte code;
        switch (position)
        {
            case Position.Last:
            if (last.TryGetValue(s, out code))
            {
                needReverse = true;
                return code;
            }
            break;
            case Position.Middle:
            if (middle.TryGetValue(s, out code))
            {
                needReverse = true;
                return code;
            }
            break;
            case Position.First:
            if (first.TryGetValue(s, out code))
            {
                needReverse = true;
                return code;
            }
            break;
            case Position.Indep:
            if (indep.TryGetValue(s, out code))
            {
                needReverse = true;
                return code;
            }
            break;

        }
        return 0;
    }
    /// <summary>
    /// A letter after one of these is shaped as if it began the word. The list also contains
    /// spaces, so a space counts too.
    /// </summary>
    private bool IsGhost(char c)
    {
        return "د ذ ر ز و ؤ آ أ إ ا |".Contains(c+"");
    }
}

        #endregion

        /// <summary>
        /// PackItemData sends these values as a single byte in the answer.
        /// </summary>
        public enum ErrorCodes
        {
            NoError = 0,
            SaleRestricted = 1,
            ItemInfoAbsent = 2,
            NotEnoughQtty = 3,
            ReceiptInvalid = 4
        }
        /// <summary>
        /// Values of the command byte at index 2 of a frame.
        /// </summary>
        private enum OperationCode : byte
        {
            Scan = 0x18,
            GetItemByCodeRequest = 0x08,
            GetItemByBarcodeRequest = 0x09,
            RegisterEvent = 0x1E,
            CloseReceipt = 0x21,

            NoOperation = 0x00
        }
        /// <summary>
        /// Values of byte 3 of a RegisterEvent frame, which select the action in
        /// OperationRegistration.
        /// </summary>
        private enum ECROperType
        {
            Sale = 1, Refund = 2, Tare = 3, StornSale = 4, StornRefund = 5, StornTare = 6,
            SaleWithDiscount = 7, TareWithDiscount = 9, VoidAll = 10, SaleRepeat = 0x87, TareRepeat = 0x89, ReceiptDiscount = 0x81
        }
        private enum PacketType
        {
            Request, Answer
        }
        /// <summary>
        /// Decoded fields of the current request. DecodeRequest fills only the fields its command
        /// uses; the rest appear only in the RegisterEvent log.
        /// </summary>
        public struct RequestStruct
        {
            public byte PacketStart;
            public byte CommandCode;
            public byte RequestId;
            public byte RertriesCount;
            public bool FirstPosition;
            public string ItemCode;
            public double Multiplier;
            public double FreeSum;
            public long Section;
            public bool BySum;
            public byte CardType;
            public string CardId;
            public byte PaymentType;
            public double PaymentSum;
            public long ReceiptNumber;
            public byte PacketFinish;
            public long CRC;
            public string OperationName;
            public string Barcode;
            public bool IsRefund;
        }

        /// <summary>
        /// Answer fields filled by the Get* helpers and printed by the answer branch of
        /// RegisterEvent.
        /// </summary>
        public struct AnswerStruct
        {
            public byte PacketStart;
            public List<byte> ECRLogicNumber;
            public byte CommandCode;
            public byte ErrorCode;
            public byte[] ItemName;
            public double ItemPrice;
            public int ItemSection;
            public int ItemVAT;
            public int ItemMeasure;
            public double ItemStock;
            public double CardDiscountValue;
            public string ServerDate;
            public string ServerTime;
            public byte PacketFinish;
            public long CRC;
        }
        /// <summary>
        /// One row of an OperationProperties receipt. Being a struct, it is copied on read, which
        /// is why AddByID removes and re-adds the edited last row.
        /// </summary>
        public struct Item
        {
            public int ID;
            public double Qtty;
            public double Price;
            public double Discount;
        }
        /// <summary>
        /// Item data from a lookup, later overwritten in part by the registration fields.
        /// </summary>
        public struct ItemStruct
        {
            public int PLU;
            public string Barcode;
            public string Name;
            public double Price;
            public double Stock;
            public byte Section; //Отдел
            public byte Group;//Подотдел
            public byte Measure;//Тип единицы измерения именного товара 0 шт 1 кг
            public byte VAT;//НДС+-
            public double Discount;// Глобальная надбавка скидка
            public byte Flags;                   
            public string Code;                          


            /// <summary>
            /// Set by PopulateItem, and by OperationRegistration when a close finds no open
            /// receipt.
            /// </summary>
            public ErrorCodes ErrorCode;
            public int ID;
            public double Qtty;

            /// <summary>
            /// The registration's flag that, with the operation type, decides the discount sign.
            /// </summary>
            public int DiscountFlag;

            public double Sum;

            public int Number;
        }
    }
}
