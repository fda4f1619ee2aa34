/*
 * Serves electronic cash registers on one serial port. A timer polls each configured register in
 * turn with a scan frame. When a register sends a request, the server decodes it, looks up items
 * in the warehouse database, keeps one open sale or refund per register and writes back an answer
 * frame. Incoming bytes collect in originalPacket until PortDataReceived holds a frame of the
 * length its command needs. DecodeRequest then fills _decodedRequest, PrepareAnswer builds
 * dataPacket through the Get helpers, PopulateItem and OperationRegistration, and the answer is
 * written. Each answer and receipt change applies to the register at ECRCurrentIndex, the one
 * polled last, and StartWorking must create the port, timer and lists first.
 */
using JalreTia;
using JalreTia.Managers;
using Telbebex.Nomenclatures;
using System;
using System.IO;
using System.IO.Ports;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using JalreTia.Operations;
using Telbebex.Operations;
using System.Text;
using System.Runtime.CompilerServices;

namespace OrionECROnline
{
    public partial class OrionECROnline : DeviceServer
    {
        /// <summary>
        /// Text that ToString returns.
        /// </summary>
        public const string SERVER_TYPE_NAME = "Orion ECR Online";

        /// <summary>
        /// Start byte of the frames this server sends, both scan packets and answers.
        /// </summary>
        private const byte STX = 0x17; //23
        /// <summary>
        /// Start byte of a request coming from a register; PortDataReceived begins a frame at the
        /// first one in its buffer.
        /// </summary>
        private const byte STX_SLAVE = 0x18; //24
        /// <summary>
        /// End byte in both directions; frames built here put two sum bytes after it, and the
        /// length checks on incoming frames expect the same.
        /// </summary>
        private const byte ETX = 0x19; //25

        /// <summary>
        /// Created in StartWorking and set to null by StopWorking.
        /// </summary>
        private SerialPort _port;
        /// <summary>
        /// The complete request frame, one char per received byte, handed to DecodeRequest;
        /// ResetParms empties it.
        /// </summary>
        private string bufferData = "";
        /// <summary>
        /// True from the first STX_SLAVE seen until the frame is complete or the state is reset;
        /// while it is true, the timer sends no polls.
        /// </summary>
        private bool startCollect;
        /// <summary>
        /// Expected request length looked up in _request; 0 while the command is unknown.
        /// </summary>
        private int packetSize;
        private int commandCode;
        private int packetStartIndex;
        private int packetFinishIndex;
        /// <summary>
        /// WinForms timer that drives polling, so its Tick runs on the UI thread.
        /// </summary>
        private Timer _scanPacket;
        /// <summary>
        /// Set when a complete frame has been decoded and its answer built in dataPacket, and
        /// cleared by ResetParms after the write; it also holds off polling.
        /// </summary>
        private bool dataCollected;
        /// <summary>
        /// Outgoing frame shared by scan packets and answers; each builder clears it first.
        /// </summary>
        private List<byte> dataPacket;
        /// <summary>
        /// Copy of Clients in start order; ECRCurrentIndex indexes both this list and _op.
        /// </summary>
        private List<Client> ECR;
        private int ECREnumCount;
        /// <summary>
        /// Starts at 0, and the tick increments it before use, so with three registers the polls go
        /// to 1, 2, 0, 1 and so on.
        /// </summary>
        private int ECRCurrentIndex;
        /// <summary>
        /// Liter of the register being polled, sent as the first byte of the logic number in scans
        /// and answers.
        /// </summary>
        private byte factorySign = 10;
        /// <summary>
        /// Serial of the polled register as text; it must parse as a number, because it is sent as
        /// four bytes.
        /// </summary>
        private string ECRSerial = "000012";
        /// <summary>
        /// Encoding chosen from ServerEncoding in StartWorking and used for item names.
        /// </summary>
        private Encoding defString;
        /// <summary>
        /// Working variable that TryGetValue writes into; the open receipt itself lives in
        /// ECRLastOperation.
        /// </summary>
        private WarehouseProOperation Operation;
        /// <summary>
        /// Open receipt for each register. A first position replaces it, and a payment removes it.
        /// </summary>
        private Dictionary<Client, WarehouseProOperation> ECRLastOperation;
        /// <summary>
        /// Receipt details for each register index, sized from Clients at start and written into
        /// ecrreceipts on payment.
        /// </summary>
        private OperationProperties[] _op;
        /// <summary>
        /// Set when an annulment request is decoded; a later payment that finds no open receipt
        /// clears it and answers without error.
        /// </summary>
        private bool _annulment = false;
        /// <summary>
        /// Default request copied into _decodedRequest when a new frame starts, so fields a command
        /// does not carry read as zero or null.
        /// </summary>
        private RequestStruct emptyStruct;
        /// <summary>
        /// Raw bytes received since the last reset, which may include bytes before the start byte.
        /// </summary>
        private List<byte> originalPacket;
        private Arabic arabic;
        /// <summary>
        /// Warehouse data and database access used for item lookups and receipts.
        /// </summary>
        private WarehousePro internalWarehouseObject;
        /// <summary>
        /// The request of the exchange in progress; it is read by answer building, registration and
        /// logging.
        /// </summary>
        private RequestStruct _decodedRequest;
        /// <summary>
        /// Answer of the exchange in progress, rebuilt by PrepareAnswer.
        /// </summary>
        private AnswerStruct _decodedAnswer;
        /// <summary>
        /// Item found for the current request; OperationRegistration may overwrite it with an error
        /// through PopulateItem(null).
        /// </summary>
        private ItemStruct _item;

        // Код запроса и ожидаемая длина пакета
        private readonly byte[,] _request = new byte[,]
        {
            { 65, 26 }, { 66, 26 }, { 68, 21 }, { 70, 17 }, { 71, 17 }, { 75, 12 }, { 76, 12 }, { 77, 12 }, { 78, 12 },
            { 79, 7 }, { 80, 7 }, { 82, 28 }, { 90, 11 }, { 87, 11 }, { 88, 35 }, { 86, 11 }, { 84, 7 }, { 83, 10 }
        };

        // Код ответа и длина пакета
        private readonly byte[,] _answer = new byte[,]
        {
            { 97, 58 }, { 98, 58 }, { 100, 62 }, { 102, 11 }, { 103, 11 }, { 107, 11 }, { 108, 11 }, { 109, 11 }, { 110, 11 },
            { 111, 11 }, { 112, 11 }, { 114, 13 }, { 122, 11 }, { 119, 11 }, { 120, 11 }, { 118, 11 }, { 116, 29 }, { 115, 10 }
        };

        /// <summary>
        /// Values sent as the single error byte of an answer; PopulateItem and
        /// OperationRegistration choose them.
        /// </summary>
        public enum ErrorCodes
        {
            //Номер ошибки 	Описание
            NoError = 0x0,
            ItemInfoAbsent = 0x1,
            NotEnoughQtty = 0x2,
            SaleRestricted = 0x3,
            ReceiptInvalid = 0x4,
            ECRBlocked = 0x5,
            CardInfoAbsent = 0x6
        }

        /// <summary>
        /// Result of PopulateItem. On failure only ErrorCode and an empty Name are set, so ID stays
        /// 0, which OperationRegistration treats as no item.
        /// </summary>
        public struct ItemStruct
        {
            public int ID;
            public string Name;
            public double Price;
            public int Section;
            public int VAT;
            public int Measure;
            public double Stock;
            public string Code;
            public string Barcode;
            public string PLU;
            public ErrorCodes ErrorCode;
        }

        /// <summary>
        /// Receipt data for one register, filled at the first position and at payment, then
        /// inserted into ecrreceipts.
        /// </summary>
        public struct OperationProperties
        {
            public int operType; // 2 = Продажа, 34 = Возврат
            public int receiptType; // 1 = Продажа, 3 = Возврат
            public int acct; // Номер накладной
            public int receiptID; // Номер чека
            public DateTime receiptDate;
            public string description;
            public double total; // Сумма продажи/возврата
            public int userID;
            public DateTime userRealTime;
        }

        /// <summary>
        /// Fields decoded from one request frame; each command fills only its own fields, and the
        /// rest keep the defaults from emptyStruct.
        /// </summary>
        public struct RequestStruct
        {
            /*
             * Поле име(может иметь) следующие значения:
             * 0x17 - стартовый байт главного устройства
             * 0x18 - стартовый байт подчиненного устройства;
             */
            public byte PacketStart;
            // код команды "Продажа"
            public byte CommandCode;
            /*
             * Содержит номер запроса.
             * Протокол подразумевает циклический порядок следования номеров запросов в диапазоне [1… 31].
             * В ответе должен содержаться тот же самый номер запроса, что и в запросе
             */
            public byte RequestId;
            // количество повторений запроса. Устанавливается хостом при повторной отправке
            public byte RertriesCount;
            // тип позиции: начало/продолжение (0 – считается началом чека и все предыдущие позиции аннулируются.)
            public bool FirstPosition;
            // код товара (в ответе заполняется полностью – дополняется нулями)
            public string ItemCode;
            // количество или сумма товара в сторону увеличения (0,001нед.ед. или 0,01грн.)
            public double Multiplier;
            // цена товара, если значения определены в данных. В ответе не используется.
            public double FreeSum;
            // номер секции (0 – если отсутствует)
            public long Section;
            // в процентах (если FALSE) или в абстрактных единицах (FALSE)
            public bool BySum;
            // тип карточки и скидки с ней связанной. В продажах не используется. Программно настраиваются на цену.
            public byte CardType;
            // номер карты. В продажах не используется.
            public string CardId;
            // тип оплаты, 0 – наличные
            public byte PaymentType;
            // сумма платежа в денежных единицах (0,01 грн)
            public double PaymentSum;
            // уникальный номер чека.
            public long ReceiptNumber;
            /* Поле должно иметь следующие значения: 0x19 – коллинарный байт */
            public byte PacketFinish;
            // контрольная сумма
            public long CRC;

            /// <summary>
            /// Readable command name, used in the log text of RegisterEvent.
            /// </summary>
            public string OperationName;
        }

        /// <summary>
        /// Values that PrepareAnswer writes into dataPacket; PacketFinish and CRC are read back
        /// from the built frame.
        /// </summary>
        public struct AnswerStruct
        {
            public byte PacketStart;
            /// <summary>
            /// Liter byte followed by the four serial bytes, five bytes in all.
            /// </summary>
            public List<byte> ECRLogicNumber;
            public byte CommandCode;
            public byte ErrorCode;
            /// <summary>
            /// Encoded name filling the 40-byte name field of item answers.
            /// </summary>
            public byte[] ItemName;
            public double ItemPrice;
            public int ItemSection;
            public int ItemVAT;
            public int ItemMeasure;
            public double ItemStock;
            public double CardDiscountValue;
            /// <summary>
            /// Text ending in a zero character, nine ASCII bytes with it.
            /// </summary>
            public string ServerDate;
            public string ServerTime;
            public byte PacketFinish;
            public long CRC;
        }

        /// <summary>
        /// Request command bytes, each an ASCII capital letter, such as 0x41 'A' for a sale. The
        /// date-time request 0x54 and the scan 0x53 have no member and are matched as plain
        /// numbers.
        /// </summary>
        private enum OperationCodes : byte
        {
            //Operation name                                    //						Код тестовой операции на  реальном ECR
            Sale = 0x41,                                        //Продажа												0x41
            Refund = 0x42,                                        //Возврат												0x42
            ItemInfo = 0x44,                                        //Справка о товаре									0x44
            SaleFreeSum = 0x46,                                        //Продажа - свободная сумма							0x46
            RefundFreeSum = 0x47,                                        //Возврат - свободная сумма							0x47
            LastPositionDiscount = 0x4B,                                        //Скидка на последнюю продажу						0x4B
            LastPositionIncrease = 0x4C,                                        //Надбавка на последнюю продажу						0x4C
            ReceiptDiscount = 0x4D,                                        //Скидка на чек										0x4D
            ReceiptIncrease = 0x4E,                                        //Надбавка на чек										0x4E
            LastPositionAnnulment = 0x4F,                                        //Аннулирование последней продажи					0x4F
            ReceiptAnnulment = 0x50,                                        //Аннулирование чека									0x50
            CardDiscountInfo = 0x52,                                        //Скидка по карте										0x52
            PayIn = 0x5A,                                        //Внесение наличности									0x5A
            PayOut = 0x57,                                        //Выплата наличности									0x57
            Payment = 0x58,                                        //Оплата												0x58
            CloseReceipt = 0x56                                        //Закрытие чека										0x56
        }

        /// <summary>
        /// Direction label that selects which fields RegisterEvent logs.
        /// </summary>
        private enum PacketType
        {
            Request,
            Answer
        }

        /// <summary>
        /// Only sets flags and defaults and builds the Arabic encoder. The port, timer, lists and
        /// encoding come from StartWorking, so nothing here touches the hardware.
        /// </summary>
        public OrionECROnline()
            : base()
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
            _Liter = true;
            _Partner = true;
            _Object = true;
            _RecordId = true;
            _DecimalPlaces = true;
            _ServerEncoding = true;
            _AlternativeUnload = true;

            MultiDevice = true;

            // GlobalData.WHPro may not be initialised yet; StartWorking takes it again after
            // calling WHProInit.
            internalWarehouseObject = GlobalData.WHPro;


            DefaultBaudRate = BaudRates.br57600;
            DefaultRequestInterval = 30;
            // RS-232 is the only interface offered.
            SupportedInterfaces = new List<Interfaces>() { Interfaces.ciRS232 };
            SetCulture();

            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
            // Kept for the whole life of the server; GetEncodedString uses it for the Arabic
            // encodings.
            arabic = new Arabic();
        }

        /// <summary>
        /// UTF-8 and Windows-1256 go through the Arabic encoder, which returns one byte per input
        /// character. Other encodings encode directly. defString is set by StartWorking, so this
        /// must not run before it.
        /// </summary>
        private byte[] GetEncodedString(string text)
        {
            switch (defString.BodyName)
            {
                case "utf-8":
                case "windows-1256":
                    return arabic.GetBytes(text);
            }
            return defString.GetBytes(text);
        }

        /// <summary>
        /// Writes the value, times 10 to the power given and rounded, as plain binary, least
        /// significant byte first. Example: 12.34 with power 2 and 4 bytes is 1234, hex 000004D2,
        /// giving D2 04 00 00.
        /// </summary>
        private byte[] ToBCDFormatA(double value, short power, short qbytes)
        {
            byte[] result = new byte[qbytes];
            string format = "{0:X" + (qbytes * 2).ToString() + "}";
            // The value is rounded to a whole number of units. A value needing more than qbytes*2
            // hex digits makes the substring offsets wrong and throws.
            string hexValue = String.Format(format, (long)Math.Round(value * Math.Pow(10, power)));
            // Byte i takes the hex pair counted from the right end of the string, so the lowest
            // pair lands first.
            for (int i = 0; i < qbytes; i++)
            {
                result[i] = Convert.ToByte(hexValue.Substring((qbytes - i - 1) * 2, 2), 16);
            }
            return result;
        }

        /// <summary>
        /// Whole values with no scaling; a liter of 10 with one byte gives 0x0A.
        /// </summary>
        private byte[] ToBCDFormatA(double value, short qbytes)
        {
            return ToBCDFormatA(value, 0, qbytes);
        }

        /// <summary>
        /// Reverse of ToBCDFormatA: the first element is the least significant. Example: D2 04 00
        /// 00 is read as 000004D2, that is 1234, which the request fields then divide by 100 or
        /// 1000.
        /// </summary>
        private static long FromBCDFormatA(IEnumerable data)
        {
            string hexValue = "";
            foreach (object item in data)
            {
                hexValue = String.Format("{0:X2}", item) + hexValue;
            }
            return Convert.ToInt64(hexValue.Trim(), 16);
        }

        /// <summary>
        /// Always leaves _item set, either from the goods record with NoError or with an error
        /// code, an empty name and ID 0. A null or empty code gives ReceiptInvalid, a failed goods
        /// load gives SaleRestricted, and a missing item or any exception gives ItemInfoAbsent.
        /// OperationRegistration relies on the null case to report ReceiptInvalid.
        /// </summary>
        private void PopulateItem(string code)
        {
            try
            {
                bool found = false;
                if (string.IsNullOrEmpty(code))
                {
                    _item = new ItemStruct() { ErrorCode = ErrorCodes.ReceiptInvalid, Name = "" };
                    return;
                }
                if (!internalWarehouseObject.LoadGoods())
                {
                    _item = new ItemStruct() { ErrorCode = ErrorCodes.SaleRestricted, Name = "" };
                    return;
                }

                // Normalizes the code as a number, so leading zeros from the 14-character field
                // are dropped. A non-numeric code throws and is logged below, and is answered as
                // an absent item.
                code = Convert.ToDecimal(code).ToString();

                // '-1' is what DecodeRequest puts in ItemCode for free-sum requests.
                if (code == "-1")
                {
                    // Свободная сумма: товар по номеру секции, иначе товар с ID = 1
                    if (internalWarehouseObject.goods.Find(_decodedRequest.Section.ToString()) != INomenclature.SearchResultsType.Found)
                    {
                        // No goods record matches the section number given as text, so the item
                        // with ID 1 is used. Its tax group is set to the VAT group found by the
                        // section number, or to 1 when none is found.
                        internalWarehouseObject.goods.Find(1L);
                        if (internalWarehouseObject.vatgroups.Find(_decodedRequest.Section) == INomenclature.SearchResultsType.Found)
                        {
                            if (internalWarehouseObject.vatgroups.VATGroup.ID != internalWarehouseObject.goods.Good.VATGroupID)
                            {
                                // The goods row is changed in the database. Goods are then
                                // reloaded and ID 1 found again, so Good carries the new tax
                                // group.
                                internalWarehouseObject.dbApp.ExecuteNonQuery("UPDATE goods SET TaxGroup = ? WHERE ID = ?",
                                    internalWarehouseObject.vatgroups.VATGroup.ID,
                                    internalWarehouseObject.goods.Good.ID);
                                internalWarehouseObject.LoadGoods();
                                internalWarehouseObject.goods.Find(1L);
                            }
                        }
                        else
                        {
                            if (internalWarehouseObject.goods.Good.VATGroupID != 1)
                            {
                                internalWarehouseObject.dbApp.ExecuteNonQuery("UPDATE goods SET TaxGroup = 1 WHERE ID = ?",
                                    internalWarehouseObject.goods.Good.ID);
                                internalWarehouseObject.LoadGoods();
                                internalWarehouseObject.goods.Find(1L);
                            }
                        }
                    }
                }
                else
                {
                    // Lookup order is Code first, then any of three barcode columns; in each query
                    // the first row found wins.
                    object id = internalWarehouseObject.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM Goods WHERE Code = ?", code);
                    if (id != null)
                    {
                        internalWarehouseObject.goods.Find((long)Convert.ToInt32(id));
                        Logger.RegisterMessage(this, "item code " + code + " ID" + id);
                        found = true;
                    }
                    else
                    {
                        id = internalWarehouseObject.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM Goods WHERE Barcode1 = ? OR Barcode2 = ? OR Barcode3 = ?", code, code, code);
                        if (id != null)
                        {
                            internalWarehouseObject.goods.Find((long)Convert.ToInt32(id));
                            found = true;
                            Logger.RegisterMessage(this, "item barcode " + code + " ID" + id);
                        }
                    }

                    // A code found by neither query ends here with ItemInfoAbsent, before any
                    // register data is read.
                    if (!found)
                    {
                        _item = new ItemStruct() { ErrorCode = ErrorCodes.ItemInfoAbsent, Name = "" };
                        Logger.RegisterMessage(this, "item code " + code + " not found!");
                        return;
                    }
                }

                // Selects the current register's object and partner in the warehouse object before
                // the item fields, including the price, are read.
                internalWarehouseObject.objects.Find(ECR[ECRCurrentIndex].Object);
                internalWarehouseObject.partners.Find(ECR[ECRCurrentIndex].Partner);

                // Section and VAT both come from the goods VAT group ID, and Measure is always 0.
                _item = new ItemStruct()
                {
                    ID = internalWarehouseObject.goods.Good.ID,
                    Name = internalWarehouseObject.goods.Good.DisplayName,
                    Measure = 0,
                    VAT = internalWarehouseObject.goods.Good.VATGroupID,
                    Stock = internalWarehouseObject.goods.Good.Qtty,
                    Price = internalWarehouseObject.GetPriceOut(internalWarehouseObject.goods.Good),
                    Section = internalWarehouseObject.goods.Good.VATGroupID,
                    Code = internalWarehouseObject.goods.Good.Code,
                    Barcode = internalWarehouseObject.goods.Good.BarCode1,
                    PLU = internalWarehouseObject.goods.Good.Code,
                    ErrorCode = ErrorCodes.NoError
                };

                // With AlternativeUnload, a record file named after the item code padded to 13
                // digits overrides the name and price. If there is no such file, both stay as they
                // are.
                if (AlternativeUnload)
                {
                    // Convert.ToInt32 throws for a non-numeric code, and the catch below answers
                    // that as ItemInfoAbsent.
                    string recordPath = "C:\\OrionPrint\\Record." + Convert.ToInt32(_item.Code).ToString("0000000000000");
                    if (File.Exists(recordPath))
                    {
                        string[] record = File.ReadAllText(recordPath, Encoding.ASCII).Split(';');
                        // Fields 1 and 2 of the semicolon list hold the price in hundredths and
                        // the quantity in thousandths; 150 and 2000 give 1.50 and 2.
                        double price = Convert.ToDouble(record[1]) / 100;
                        double qtty = Convert.ToDouble(record[2]) / 1000;
                        // The name is fitted to 24 characters, then cut to leave room for the '
                        // quantity*price' suffix. Example: quantity 2 and price 1.50 give '
                        // 2*1.50', 7 characters, so 17 name characters remain. Quantity 0.5 would
                        // give ' 0.500*1.50' instead.
                        _item.Name = _item.Name.PadRight(24, ' ').Substring(0, 24);
                        string suffix;
                        if (qtty == (int)qtty)
                        {
                            suffix = String.Format(" {0:F0}*{1:F2}", qtty, price);
                        }
                        else
                        {
                            suffix = String.Format(" {0:F3}*{1:F2}", qtty, price);
                        }
                        _item.Name = _item.Name.Substring(0, 24 - suffix.Length);
                        _item.Name += suffix;
                        // The price becomes the line total, here 2 × 1.50 = 3.00.
                        _item.Price = Math.Round(qtty * price, 2);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a bad code, becomes ItemInfoAbsent, so the register still
                // gets an answer.
                Logger.RegisterMessage(this, ex);
                _item = new ItemStruct() { ErrorCode = ErrorCodes.ItemInfoAbsent, Name = "" };
            }
        }

        /// <summary>
        /// Initialises the warehouse data first. Only if it exists does this create the port,
        /// timer, lists and encoding and then open the port; without it, the port is never opened.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();

            GlobalData.WHProInit(true);

            if (!(GlobalData.WHPro is null))
            {
                internalWarehouseObject = GlobalData.WHPro;

                _port = new SerialPort();
                _scanPacket = new Timer();
                ECR = new List<Client>();
                // ServerEncoding is the key into GlobalData.EncodingDictionary, and the name found
                // there picks the encoding for item names.
                defString = Encoding.GetEncoding(GlobalData.EncodingDictionary[ServerEncoding]);
                ECRLastOperation = new Dictionary<Client, WarehouseProOperation>();
                // _op is sized to the client count here, and the overload below fills ECR from the
                // same Clients, so their indexes agree.
                _op = new OperationProperties[Clients.Count];
                originalPacket = new List<byte>();

                // originalPacket must exist before this call, because ResetParms clears it.
                ResetParms();

                // The port name is 'COM' plus the configured number, so 3 gives COM3.
                StartWorking("COM" + PortNumber, BaudRate, Parity, DataBits, StopBit, RequestInterval);
            }
        }

        /// <summary>
        /// Configures and opens the port and starts polling, doing so only when not yet Started. If
        /// the port ends up closed, the user is told and everything is stopped again.
        /// StartWorking() must have created the port and timer first.
        /// </summary>
        public void StartWorking(string portName, int baudRate, Parity parity, int dataBits, StopBits stopBits, int requestInterval)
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
                    // The port's text encoding is 866; writes here use byte arrays, which this
                    // setting does not affect.
                    _port.Encoding = Encoding.GetEncoding(866);
                    // Incoming bytes are handled in PortDataReceived, which the serial port raises
                    // on its own thread.
                    _port.DataReceived += new SerialDataReceivedEventHandler(PortDataReceived);
                    // Reads and writes give up after 10 seconds.
                    _port.ReadTimeout = 10000;
                    _port.WriteTimeout = 10000;

                    // The interval is in milliseconds; with 30, a poll goes out every 30 ms while
                    // the registers take turns.
                    _scanPacket.Interval = requestInterval;
                    _scanPacket.Tick += new EventHandler(ScanPacketTick);

                    foreach (Client client in Clients)
                    {
                        ECR.Add(client);
                    }
                    // The count is fixed here, so changes to Clients take effect only after a stop
                    // and a new start.
                    ECREnumCount = ECR.Count;
                    _port.Open();
                    _scanPacket.Start();
                    Started = true;
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // Started is set even on failure, so that StopWorking, which acts only when
                // Started is true, releases what was created.
                Started = true;
            }

            // A port that stays closed, whether after an exception or with a name that does not
            // exist, leads to a message box and a full stop.
            if (!_port.IsOpen)
            {
                MessageBox.Show(string.Format(GlobalData.TranslateManager.Localize("Port {0} is busy or not exists!"), _port.PortName));
                StopWorking();
            }
        }

        /// <summary>
        /// Logs the type of serial error reported.
        /// </summary>
        private void PortErrorReceived(object sender, SerialErrorReceivedEventArgs e)
        {
            Logger.RegisterMessage(this, e.EventType.ToString());
        }

        /// <summary>
        /// Stops the timer before closing the port so no tick writes afterwards, then drops the
        /// port, timer, lists and open receipts. Receipts not yet paid are lost. It acts only when
        /// Started, and any error is logged.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    _scanPacket.Stop();

                    if (_port.IsOpen)
                    {
                        // Pending bytes in both directions are discarded before the port is
                        // closed.
                        _port.DiscardInBuffer();
                        _port.DiscardOutBuffer();
                        _port.Close();
                        _port.Dispose();
                    }

                    _port = null;
                    _scanPacket.Dispose();
                    ECR.Clear();
                    Started = false;

                    _port = null;
                    _scanPacket = null;
                    ECR = null;
                    ECRLastOperation = null;
                    dataPacket = null;

                    GC.Collect();

                    base.StopWorking();
                    Logger.RegisterMessage(this, "Stopped");
                    ServerActiveState = JalreTia.ServerActiveState.ssInactive;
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


        /// <summary>
        /// Plain sum of the bytes with no wrap; callers send its two low bytes through
        /// ToBCDFormatA. The longest frame built here, 62 bytes, keeps the sum below 65536, so it
        /// fits in two bytes.
        /// </summary>
        private long CRC(byte[] sequence)
        {
            long result = 0;
            for (int i = 0; i < sequence.Length; i++)
            {
                result += sequence[i];
            }

            return result;
        }

        /// <summary>
        /// Same sum over character codes, equal to the byte version when every char is below 256.
        /// </summary>
        private long CRC(string sequence)
        {
            long result = 0;
            for (int i = 0; i < sequence.Length; i++)
            {
                result += sequence[i];
            }

            return result;
        }

        /// <summary>
        /// Each tick polls the next register in turn with a scan packet, but only when no request
        /// is arriving or being answered. It and PortDataReceived run one at a time.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private void ScanPacketTick(object sender, EventArgs e)
        {
            // No poll goes out while a request is being received or its answer is pending, so a
            // scan never interrupts an exchange.
            if (startCollect || dataCollected) return;

            try
            {
                // With no registers configured there is nothing to poll.
                if (ECREnumCount == 0) return;

                // Round robin. The register chosen here is also the one charged with any request
                // that arrives before the next tick.
                ECRCurrentIndex++;
                if (ECRCurrentIndex >= ECREnumCount) ECRCurrentIndex = 0;

                // The liter must fit in a byte and the serial must parse as a number; otherwise
                // the exception is logged and the parse state is reset.
                factorySign = Convert.ToByte(ECR[ECRCurrentIndex].Liter);
                ECRSerial = ECR[ECRCurrentIndex].ECRSerialNumber;
                dataPacket.Clear();

                // Scan frame: start, liter, four serial bytes, the scan code 115, the end byte and
                // two sum bytes, 10 bytes in all. Example: liter 10 and serial 12 give 17 0A 0C 00
                // 00 00 73 19, which sum to 185, so B9 00 follows.
                dataPacket.Add(STX);
                dataPacket.AddRange(ToBCDFormatA(factorySign, 1));
                dataPacket.AddRange(ToBCDFormatA(Convert.ToInt64(ECRSerial), 4));
                dataPacket.Add(_answer[17, 0]);
                dataPacket.Add(ETX);
                dataPacket.AddRange(ToBCDFormatA(CRC(dataPacket.ToArray()), 2));
                // Полученную последовательность отправить через СОМ порт
                if (!(_port is null)) _port.Write(dataPacket.ToArray(), 0, dataPacket.Count);
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
                // A failed tick also discards any partly received request.
                ResetParms();
            }
        }

        /// <summary>
        /// Fills _decodedRequest from a frame held as one char per byte, with offsets counted from
        /// the start byte. Bytes 0 to 3 are start, command, request number and retry count, and
        /// each command's own fields follow from offset 4. Amounts are four bytes, least
        /// significant first, divided by 1000 for quantities and by 100 for money. An unknown
        /// command code leaves only the common fields set.
        /// </summary>
        private void DecodeRequest(string encodedstring)
        {
            // Стартовый байт (1 байт)
            _decodedRequest.PacketStart = (byte)encodedstring[0];

            // Код команды (1 байт)
            _decodedRequest.CommandCode = (byte)encodedstring[1];

            // Request ID(1 байт)
            _decodedRequest.RequestId = (byte)encodedstring[2];

            // RertriesCount(1 байт)
            _decodedRequest.RertriesCount = (byte)encodedstring[3];

            // PacketFinish(1 байт)
            _decodedRequest.PacketFinish = (byte)encodedstring[encodedstring.Length - 3];

            switch (_decodedRequest.CommandCode)
            {
                // Sale frame: flag at 4, a 14-character code at 5 to 18 and the quantity at 19 to
                // 22. Example: quantity bytes E8 03 00 00 are 1000, so 1.000 units. Any nonzero
                // flag counts as a first position. Trim cannot move the front because 0x18 is not
                // white space, so the offsets still hold.
                case (byte)OperationCodes.Sale://"Продажа":
                    _decodedRequest.OperationName = "Продажа";
                    // тип позиции: начало/продолжение (0 – считается началом чека и все предыдущие позиции аннулируются.)
                    _decodedRequest.FirstPosition = Convert.ToBoolean((byte)encodedstring[4]);
                    // Код товара (14 ASCII символов)
                    _decodedRequest.ItemCode = encodedstring.Trim().Substring(5, 14).Trim();
                    // Количество/сумма товара (0,001 шт/ 0,01 грн.)
                    _decodedRequest.Multiplier = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[19], (byte)encodedstring[20], (byte)encodedstring[21], (byte)encodedstring[22] }) / 1000;
                    break;
                case (byte)OperationCodes.Refund://"Возврат":
                    _decodedRequest.OperationName = "Возврат";
                    _decodedRequest.FirstPosition = Convert.ToBoolean((byte)encodedstring[4]);
                    _decodedRequest.ItemCode = encodedstring.Trim().Substring(5, 14).Trim();
                    _decodedRequest.Multiplier = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[19], (byte)encodedstring[20], (byte)encodedstring[21], (byte)encodedstring[22] }) / 1000;
                    break;
                // An item-info frame has no flag, so the code starts one byte earlier, at offset
                // 4.
                case (byte)OperationCodes.ItemInfo://"Справка о товаре":
                    _decodedRequest.OperationName = "Справка о товаре";
                    _decodedRequest.ItemCode = encodedstring.Trim().Substring(4, 14).Trim();
                    break;
                // Free-sum frame: flag at 4, quantity at 5 to 8, price in hundredths at 9 to 12
                // and section at 13. An item code of '-1' tells PopulateItem to use the section
                // instead of a code lookup.
                case (byte)OperationCodes.SaleFreeSum://"Продажа - свободная сумма":
                    _decodedRequest.OperationName = "Продажа - свободная сумма";
                    _decodedRequest.FirstPosition = Convert.ToBoolean((byte)encodedstring[4]);
                    _decodedRequest.Multiplier = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7], (byte)encodedstring[8] }) / 1000;
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[9], (byte)encodedstring[10], (byte)encodedstring[11], (byte)encodedstring[12] }) / 100;
                    _decodedRequest.Section = FromBCDFormatA(new byte[] { (byte)encodedstring[13] });
                    _decodedRequest.ItemCode = "-1";
                    break;
                case (byte)OperationCodes.RefundFreeSum://"Возврат - свободная сумма":
                    _decodedRequest.OperationName = "Возврат - свободная сумма";
                    _decodedRequest.FirstPosition = Convert.ToBoolean((byte)encodedstring[4]);
                    _decodedRequest.Multiplier = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7], (byte)encodedstring[8] }) / 1000;
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[9], (byte)encodedstring[10], (byte)encodedstring[11], (byte)encodedstring[12] }) / 100;
                    _decodedRequest.Section = FromBCDFormatA(new byte[] { (byte)encodedstring[13] });
                    _decodedRequest.ItemCode = "-1";
                    break;
                // Discount and increase frames carry a flag at 4 and a value in hundredths at 5 to
                // 8; any nonzero flag sets BySum.
                case (byte)OperationCodes.LastPositionDiscount://"Скидка на последнюю продажу":
                    _decodedRequest.OperationName = "Скидка на последнюю продажу";
                    _decodedRequest.BySum = Convert.ToBoolean((byte)encodedstring[4]);
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7], (byte)encodedstring[8] }) / 100;
                    break;
                case (byte)OperationCodes.LastPositionIncrease://"Надбавка на последнюю продажу":
                    _decodedRequest.OperationName = "Надбавка на последнюю продажу";
                    _decodedRequest.BySum = Convert.ToBoolean((byte)encodedstring[4]);
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7], (byte)encodedstring[8] }) / 100;
                    break;
                case (byte)OperationCodes.ReceiptDiscount://"Скидка на чек":
                    _decodedRequest.OperationName = "Скидка на чек";
                    _decodedRequest.BySum = Convert.ToBoolean((byte)encodedstring[4]);
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7], (byte)encodedstring[8] }) / 100;
                    break;
                case (byte)OperationCodes.ReceiptIncrease://"Надбавка на чек":
                    _decodedRequest.OperationName = "Надбавка на чек";
                    _decodedRequest.BySum = Convert.ToBoolean((byte)encodedstring[4]);
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7], (byte)encodedstring[8] }) / 100;
                    break;
                // Annulments carry no data; the flag is read later by the payment case in
                // OperationRegistration.
                case (byte)OperationCodes.LastPositionAnnulment://"Аннулирование последней продажи":
                    _decodedRequest.OperationName = "Аннулирование последней продажи";
                    _annulment = true;
                    break;
                case (byte)OperationCodes.ReceiptAnnulment: //"Аннулирование чека":
                    _decodedRequest.OperationName = "Аннулирование чека";
                    _annulment = true;
                    break;
                // Card frame: type at 4 and a 20-character number at 5 to 24.
                case (byte)OperationCodes.CardDiscountInfo://"Скидка по карте":
                    _decodedRequest.OperationName = "Скидка по карте";
                    _decodedRequest.CardType = (byte)encodedstring[4];
                    _decodedRequest.CardId = encodedstring.Trim().Substring(5, 20).Trim();
                    break;
                case (byte)OperationCodes.PayIn://"Внесение наличности":
                    _decodedRequest.OperationName = "Внесение наличности";
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[4], (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7] }) / 100;
                    break;
                case (byte)OperationCodes.PayOut://"Выплата наличности":
                    _decodedRequest.OperationName = "Выплата наличности";
                    _decodedRequest.FreeSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[4], (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7] }) / 100;
                    break;
                // Payment frame: type at 4, sum in hundredths at 5 to 8, a two-byte receipt number
                // at 9 and 10, card type at 11 and card number at 12 to 31.
                case (byte)OperationCodes.Payment://"Оплата":
                    _decodedRequest.OperationName = "Оплата";
                    _decodedRequest.PaymentType = (byte)encodedstring[4];
                    _decodedRequest.PaymentSum = (double)FromBCDFormatA(new byte[] { (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7], (byte)encodedstring[8] }) / 100;
                    _decodedRequest.ReceiptNumber = FromBCDFormatA(new byte[] { (byte)encodedstring[9], (byte)encodedstring[10] });
                    _decodedRequest.CardType = (byte)encodedstring[11];
                    _decodedRequest.CardId = encodedstring.Trim().Substring(12, 20).Trim();
                    break;
                // Close frame: a four-byte receipt number at 4 to 7.
                case (byte)OperationCodes.CloseReceipt://"Закрытие чека":
                    _decodedRequest.OperationName = "Закрытие чека";
                    _decodedRequest.ReceiptNumber = FromBCDFormatA(new byte[] { (byte)encodedstring[4], (byte)encodedstring[5], (byte)encodedstring[6], (byte)encodedstring[7] });
                    break;
                // Date-time and scan requests carry no fields beyond the common ones.
                case 0x54://"Запрос даты и времени":
                    _decodedRequest.OperationName = "Запрос даты и времени";
                    break;
                case 0x53://"Скан-пакет":
                    _decodedRequest.OperationName = "Скан-пакет";
                    break;
            }
        }

        /// <summary>
        /// Builds the whole answer in dataPacket. For item and receipt commands, the Get helpers
        /// first do the database work and set the result fields. Layout: start 0x17, five
        /// logic-number bytes, answer code, command fields, end byte and two sum bytes. A sale
        /// answer is 7 + 1 + 40 + 4 + 3 + 1 + 2 = 58 bytes.
        /// </summary>
        private void PrepareAnswer()
        {
            _decodedAnswer = new AnswerStruct();

            // The header uses the liter and serial from the last poll, so the answer goes to the
            // register polled last.
            GetPacketHeader();
            // Clearing here removes the scan packet still held in the shared list.
            dataPacket.Clear();
            //Стартовый байт (1 байт)
            dataPacket.Add(_decodedAnswer.PacketStart);
            // Номер логического ECR (5 байт)
            dataPacket.AddRange(_decodedAnswer.ECRLogicNumber);
            // Код команды (1 байт)
            dataPacket.Add(_decodedAnswer.CommandCode);

            switch (_decodedRequest.CommandCode)
            {
                // GetItemInfo must run before the bytes are added, since it sets the error, name
                // and price. The price is scaled by DecimalPlaces: 12.34 with 2 places is 1234,
                // sent as D2 04 00 00. Section, VAT and measure go out as their low bytes.
                case (byte)OperationCodes.Sale://"Продажа":
                    GetItemInfo();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    dataPacket.AddRange(_decodedAnswer.ItemName);
                    dataPacket.AddRange(ToBCDFormatA(_decodedAnswer.ItemPrice, (short)DecimalPlaces, 4));
                    dataPacket.Add((byte)_decodedAnswer.ItemSection);
                    dataPacket.Add((byte)_decodedAnswer.ItemVAT);
                    dataPacket.Add((byte)_decodedAnswer.ItemMeasure);
                    break;
                case (byte)OperationCodes.Refund://"Возврат":
                    GetItemInfo();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    dataPacket.AddRange(_decodedAnswer.ItemName);
                    dataPacket.AddRange(ToBCDFormatA(_decodedAnswer.ItemPrice, (short)DecimalPlaces, 4));
                    dataPacket.Add((byte)_decodedAnswer.ItemSection);
                    dataPacket.Add((byte)_decodedAnswer.ItemVAT);
                    dataPacket.Add((byte)_decodedAnswer.ItemMeasure);
                    break;
                case (byte)OperationCodes.ItemInfo://"Справка о товаре":
                    GetItemInfo();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    dataPacket.AddRange(_decodedAnswer.ItemName);
                    dataPacket.AddRange(ToBCDFormatA(_decodedAnswer.ItemPrice, (short)DecimalPlaces, 4));
                    dataPacket.Add((byte)_decodedAnswer.ItemSection);
                    dataPacket.Add((byte)_decodedAnswer.ItemVAT);
                    dataPacket.Add((byte)_decodedAnswer.ItemMeasure);
                    // Item info adds the stock in thousandths, so 1.5 becomes 1500, giving a
                    // 62-byte answer.
                    dataPacket.AddRange(ToBCDFormatA(_decodedAnswer.ItemStock, 3, 4));
                    break;
                // Free-sum answers carry only the error byte, although registration still runs
                // inside GetItemInfo.
                case (byte)OperationCodes.SaleFreeSum://"Продажа - свободная сумма":
                    GetItemInfo();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.RefundFreeSum://"Возврат - свободная сумма":
                    GetItemInfo();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                // These commands answer NoError unless OperationRegistration sets a different
                // code.
                case (byte)OperationCodes.LastPositionDiscount://"Скидка на последнюю продажу":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.LastPositionIncrease://"Надбавка на последнюю продажу":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.ReceiptDiscount://"Скидка на чек":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.ReceiptIncrease://"Надбавка на чек":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.LastPositionAnnulment://"Аннулирование последней продажи":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.ReceiptAnnulment: //"Аннулирование чека":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                // Card answer: error byte, then the discount in hundredths over two bytes; the
                // fixed 10 becomes 1000, sent as E8 03.
                case (byte)OperationCodes.CardDiscountInfo://"Скидка по карте":
                    GetCardInfo();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    dataPacket.AddRange(ToBCDFormatA(_decodedAnswer.CardDiscountValue, 2, 2));
                    break;
                case (byte)OperationCodes.PayIn://"Внесение наличности":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.PayOut://"Выплата наличности":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.Payment://"Оплата":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                case (byte)OperationCodes.CloseReceipt://"Закрытие чека":
                    GetErrorCode();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    break;
                // Date and time are ASCII with their closing zero, nine bytes each, so the answer
                // is 7 + 1 + 9 + 9 + 3 = 29 bytes.
                case 0x54://"Запрос даты и времени":
                    GetDateTime();
                    dataPacket.Add(_decodedAnswer.ErrorCode);
                    dataPacket.AddRange(Encoding.ASCII.GetBytes(_decodedAnswer.ServerDate));
                    dataPacket.AddRange( Encoding.ASCII.GetBytes(_decodedAnswer.ServerTime));
                    break;
                // A scan request gets only the header, end byte and sum, 10 bytes in all.
                case 0x53://"Скан-пакет":
                    break;
            }

            dataPacket.Add(ETX);

            // The sum covers everything from the start byte through the end byte.
            dataPacket.AddRange(ToBCDFormatA(CRC(dataPacket.ToArray()), 2));


            // Must come after the sum is added, because the footer reads it back from the last two
            // bytes.
            GetPacketFooter();
        }

        /// <summary>
        /// Turns each byte into one char so the text overload can log it.
        /// </summary>
        private void RegisterEvent(IEnumerable<byte> dataBytes, PacketType packetType)
        {
            string dataString = "";
            foreach (byte ch in dataBytes)
            {
                dataString += (char)ch;
            }

            RegisterEvent(dataString, packetType);
            GC.Collect();
        }

        /// <summary>
        /// Logs a hex dump, then the fields of the current request or answer for the given
        /// direction; the fields come from _decodedRequest or _decodedAnswer, not from the bytes
        /// passed in.
        /// </summary>
        private void RegisterEvent(IEnumerable<char> dataString, PacketType packetType)
        {
            string hexData = "";
            foreach (char ch in dataString)
            {
                // FromBCDFormatA on one byte is just that byte's value, printed as two lowercase
                // hex digits.
                hexData += String.Format("{0:x2} ", FromBCDFormatA(new byte[] { (byte)ch }));
            }

            string toStr = "";

            toStr += String.Format("\r\n{0} {1} \r\n{2}: {3}\r\n", DateTime.Now.ToShortDateString(), DateTime.Now.ToString("HH:mm:ss.ffffff"), packetType, _decodedRequest.OperationName);
            toStr += String.Format("{0}\r\n", hexData);

            if (packetType == PacketType.Answer)
            {
                toStr += String.Format("PacketStart: 0x{0:X}\r\n", _decodedAnswer.PacketStart);
                toStr += String.Format("ECRLogicNumber: {0} {1}\r\n", factorySign, ECRSerial);
                toStr += String.Format("CommandCode: {0}\r\n", (char)_decodedAnswer.CommandCode);
                toStr += String.Format("ErrorCode: {0}\r\n", _decodedAnswer.ErrorCode);
                toStr += String.Format("ItemName: {0}\r\n", _decodedAnswer.ItemName);
                toStr += String.Format("ItemPrice: {0}\r\n", _decodedAnswer.ItemPrice);
                toStr += String.Format("ItemSection: {0}\r\n", _decodedAnswer.ItemSection);
                toStr += String.Format("ItemVAT: {0}\r\n", _decodedAnswer.ItemVAT);
                toStr += String.Format("ItemMeasure: {0}\r\n", _decodedAnswer.ItemMeasure);
                toStr += String.Format("ItemStock: {0}\r\n", _decodedAnswer.ItemStock);
                toStr += String.Format("CardDiscountValue: {0}\r\n", _decodedAnswer.CardDiscountValue);
                toStr += String.Format("ServerDate: {0}\r\n", _decodedAnswer.ServerDate);
                toStr += String.Format("ServerTime: {0}\r\n", _decodedAnswer.ServerTime);
                toStr += String.Format("PacketFinish: 0x{0:X}\r\n", _decodedAnswer.PacketFinish);
                toStr += String.Format("CRC: {0}\r\n", _decodedAnswer.CRC);

            }
            else
            {
                toStr += String.Format("PacketStart: 0x{0:X}\r\n", _decodedRequest.PacketStart);
                toStr += String.Format("CommandCode: {0}\r\n", (char)_decodedRequest.CommandCode);
                toStr += String.Format("RequestId: {0}\r\n", _decodedRequest.RequestId);
                toStr += String.Format("RertriesCount: {0}\r\n", _decodedRequest.RertriesCount);
                toStr += String.Format("FirstPosition: {0}\r\n", _decodedRequest.FirstPosition);
                toStr += String.Format("ItemCode: {0}\r\n", _decodedRequest.ItemCode);
                toStr += String.Format("Multiplier: {0}\r\n", _decodedRequest.Multiplier);
                toStr += String.Format("FreeSum: {0}\r\n", _decodedRequest.FreeSum);
                toStr += String.Format("Section: {0}\r\n", _decodedRequest.Section);
                toStr += String.Format("BySum: {0}\r\n", _decodedRequest.BySum);
                toStr += String.Format("CardType: {0}\r\n", _decodedRequest.CardType);
                toStr += String.Format("CardId: {0}\r\n", _decodedRequest.CardId);
                toStr += String.Format("PaymentType: {0}\r\n", _decodedRequest.PaymentType);
                toStr += String.Format("PaymentSum: {0}\r\n", _decodedRequest.PaymentSum);
                toStr += String.Format("ReceiptNumber: {0}\r\n", _decodedRequest.ReceiptNumber);
                toStr += String.Format("PacketFinish: 0x{0:X}\r\n", _decodedRequest.PacketFinish);
                toStr += String.Format("CRC: {0:}\r\n", _decodedRequest.CRC);
            }

            Logger.RegisterMessage(this, toStr);
        }

        /// <summary>
        /// Applies the current request to the register's open receipt in ECRLastOperation. Sales
        /// and refunds add rows, annulments remove them, and a payment saves the receipt and
        /// records it in ecrreceipts. Failures show up either through PopulateItem(null), which
        /// turns _item into ReceiptInvalid, or through an error code set directly on the answer.
        /// </summary>
        private void OperationRegistration()
        {// Регистрируем продажу/возврат товара
            // A register whose object or partner is not found gets no registration, and its answer
            // keeps the code set before this call.
            if (internalWarehouseObject.objects.Find(ECR[ECRCurrentIndex].Object) != INomenclature.SearchResultsType.Found) return;
            if (internalWarehouseObject.partners.Find(ECR[ECRCurrentIndex].Partner) != INomenclature.SearchResultsType.Found) return;

            switch (_decodedRequest.CommandCode)
            {
                // Only items that PopulateItem found, which have an ID above 0, are registered.
                case (byte)OperationCodes.SaleFreeSum:
                    //Продажа - свободная сумма
                    if (_item.ID > 0)
                    {
                        // A first position discards this register's open receipt without saving it
                        // and starts a new sale; operType 2 and receiptType 1 are kept for the
                        // payment record.
                        if (_decodedRequest.FirstPosition)
                        {
                            if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                            {
                                ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            }
                            Operation = new SaleOperation(GlobalData.WHPro);
                            ((SaleOperation)Operation).Init(internalWarehouseObject.partners.Partner, internalWarehouseObject.objects.Object);
                            ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                            _op[ECRCurrentIndex].operType = 2;
                            _op[ECRCurrentIndex].receiptType = 1;
                        }

                        // The row is added at the price from the request. With no open receipt, or
                        // a refused row, the answer reports ReceiptInvalid.
                        if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                        {
                            if (Operation.AddByID(_item.ID, _decodedRequest.Multiplier, _decodedRequest.FreeSum))
                            {
                                // The answer then shows the free price instead of the goods price.
                                _item.Price = _decodedRequest.FreeSum;
                            }
                            else
                            {
                                PopulateItem(null);
                            }
                        }
                        else
                        {
                            PopulateItem(null);
                        }
                    }
                    break;
                // Same as the free-sum sale, but with a refund and types 34 and 3; the 34 later
                // selects the refund document number.
                case (byte)OperationCodes.RefundFreeSum:
                    //Возврат - свободная сумма
                    if (_item.ID > 0)
                    {
                        if (_decodedRequest.FirstPosition)
                        {
                            if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                            {
                                ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            }
                            Operation = new RefundOperation(GlobalData.WHPro);
                            ((RefundOperation)Operation).Init(internalWarehouseObject.partners.Partner, internalWarehouseObject.objects.Object);
                            ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                            _op[ECRCurrentIndex].operType = 34;
                            _op[ECRCurrentIndex].receiptType = 3;
                        }
                        if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                        {
                            // свободная цена
                            if (Operation.AddByID(_item.ID, _decodedRequest.Multiplier, _decodedRequest.FreeSum))
                            {
                                _item.Price = _decodedRequest.FreeSum;
                            }
                            else
                            {
                                PopulateItem(null);
                            }
                        }
                        else
                        {
                            PopulateItem(null);
                        }
                    }
                    break;
                // A regular sale adds the row without a price, and the answer takes the warehouse
                // out price of the current good.
                case (byte)OperationCodes.Sale:
                    //Продажа
                    if (_item.ID > 0)
                    {

                        if (_decodedRequest.FirstPosition)
                        {
                            if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                            {
                                ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            }
                            Operation = new SaleOperation(GlobalData.WHPro);
                            ((SaleOperation)Operation).Init(internalWarehouseObject.partners.Partner, internalWarehouseObject.objects.Object);
                            ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                            _op[ECRCurrentIndex].operType = 2;
                            _op[ECRCurrentIndex].receiptType = 1;
                        }

                        if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                        {
                            if (Operation.AddByID(_item.ID, _decodedRequest.Multiplier))
                            {
                                _item.Price = Operation.whPro.GetPriceOut(internalWarehouseObject.goods.Good);
                            }
                            else
                            {
                                PopulateItem(null);
                            }
                        }
                        else
                        {
                            PopulateItem(null);
                        }
                    }

                    break;
                // Same as the sale case, but with a refund and types 34 and 3.
                case (byte)OperationCodes.Refund:
                    //Возврат
                    if (_item.ID > 0)
                    {
                        if (_decodedRequest.FirstPosition)
                        {
                            if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                            {
                                ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            }
                            Operation = new RefundOperation(GlobalData.WHPro);
                            ((RefundOperation)Operation).Init(internalWarehouseObject.partners.Partner, internalWarehouseObject.objects.Object);
                            ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                            _op[ECRCurrentIndex].operType = 34;
                            _op[ECRCurrentIndex].receiptType = 3;
                        }
                        if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                        {
                            if (Operation.AddByID(_item.ID, _decodedRequest.Multiplier))
                            {
                                _item.Price = Operation.whPro.GetPriceOut(
                                    internalWarehouseObject.goods.Good);
                            }
                            else
                            {
                                PopulateItem(null);
                            }
                        }
                        else
                        {
                            PopulateItem(null);
                        }
                    }
                    break;
                // Empties the receipt but keeps it open, so later rows can be added without a
                // first position.
                case (byte)OperationCodes.ReceiptAnnulment:
                    //Аннулирование чека
                    if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                    {
                        Operation.Clear();
                    }
                    break;
                case (byte)OperationCodes.LastPositionAnnulment:
                    //Аннулирование последней продажи
                    if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                    {
                        // Removes the newest row, or clears the receipt when at most one row is
                        // left.
                        if (Operation.RowCount <= 1)
                        {
                            Operation.Clear();
                        }
                        else
                        {
                            Operation.DeleteRow(Operation.RowCount - 1);
                        }

                    }
                    break;
                // With AlternativeUnload, the open receipt is dropped without saving it or writing
                // a receipt record.
                case (byte)OperationCodes.Payment:
                    //Оплата
                    if (AlternativeUnload)
                    {
                        if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                        {
                            Operation.Clear();
                            ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                        }
                        break;
                    }

                    // The total and receipt number are taken from the payment request before the
                    // receipt is saved.
                    _op[ECRCurrentIndex].total = _decodedRequest.PaymentSum;
                    _op[ECRCurrentIndex].receiptID = (int)_decodedRequest.ReceiptNumber;

                    if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                    {
                        // An empty receipt, for example one left after an annulment, is closed
                        // with no document.
                        if (Operation.RowCount == 0)
                        {
                            Operation.Clear();
                            ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                        }
                        else
                        {
                            // After a successful save, acct becomes the document number of the
                            // saved refund or sale, chosen by operType 34. One ecrreceipts row is
                            // then written with the register serial as ECRID.
                            if (Operation.Save())
                            {
                                _op[ECRCurrentIndex].acct =
                                    _op[ECRCurrentIndex].operType == 34 ? Operation.whPro.refund.DocNumber : Operation.whPro.sale.DocNumber;
                                _op[ECRCurrentIndex].receiptDate = DateTime.Now;
                                _op[ECRCurrentIndex].userRealTime = DateTime.Now;
                                _op[ECRCurrentIndex].userID = internalWarehouseObject.activeUser.ID;
                                _op[ECRCurrentIndex].description = "";

                                internalWarehouseObject.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, " +
                                    "[Description] , Total, UserID, UserRealTime) " +
                                    "VALUES(?,?,?,?,?,?,?,?,?,?)",
                                    _op[ECRCurrentIndex].operType,
                                    _op[ECRCurrentIndex].acct,
                                    _op[ECRCurrentIndex].receiptID,
                                    _op[ECRCurrentIndex].receiptDate,
                                    _op[ECRCurrentIndex].receiptType,
                                    ECR[ECRCurrentIndex].ECRSerialNumber,
                                    _op[ECRCurrentIndex].description,
                                    _op[ECRCurrentIndex].total,
                                    _op[ECRCurrentIndex].userID,
                                    _op[ECRCurrentIndex].userRealTime);

                                // The receipt is closed after recording, so the next sale needs a
                                // first position.
                                Operation.Clear();
                                ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            }
                            else
                            {
                                // A failed save answers SaleRestricted and logs the reason when
                                // the operation supplies one.
                                PopulateItem(null);
                                _decodedAnswer.ErrorCode = (byte)ErrorCodes.SaleRestricted;
                                if (Operation.InvalidData != null) Logger.RegisterMessage(this, Operation.InvalidData.Value.Message);
                            }
                        }
                    }
                    else
                    {
                        // A payment with no open receipt answers ReceiptInvalid. If an annulment
                        // was decoded before it, the flag is cleared instead and the answer stays
                        // NoError.
                        if (!_annulment)
                        {
                            PopulateItem(null);
                            _decodedAnswer.ErrorCode = (byte)ErrorCodes.ReceiptInvalid;
                        }
                        else
                        {
                            _annulment = false;
                        }
                    }
                    break;
                // Close, cash in, item info and cash out change nothing here.
                case (byte)OperationCodes.CloseReceipt:
                    //Закрытие чека
                    break;
                case (byte)OperationCodes.PayIn:
                    //Внесения суммы наличных в ECR
                    break;
                case (byte)OperationCodes.ItemInfo:
                    //Справка о товаре
                    break;
                case (byte)OperationCodes.PayOut:
                    //Выплата
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Starts from NoError, so any failure code comes from OperationRegistration.
        /// </summary>
        private void GetErrorCode()
        {
            _decodedAnswer.ErrorCode = (byte)ErrorCodes.NoError;
            OperationRegistration();
        }

        /// <summary>
        /// Looks the item up, registers the request, then copies _item into the answer. The copy
        /// comes last, so a registration failure replaces the lookup result. Names are padded or
        /// cut to 40 characters before encoding. Exceptions are logged and leave the answer fields
        /// as they were.
        /// </summary>
        private void GetItemInfo()
        {
            try
            {
                PopulateItem(_decodedRequest.ItemCode);
                OperationRegistration();
                if (_decodedRequest.ItemCode == null) return;
                _decodedAnswer.ItemName = GetEncodedString(_item.Name.PadRight(40, ' ').Substring(0, 40));
                _decodedAnswer.ItemPrice = _item.Price;
                _decodedAnswer.ItemSection = _item.Section;
                _decodedAnswer.ItemVAT = _item.VAT;
                _decodedAnswer.ItemMeasure = _item.Measure;
                _decodedAnswer.ItemStock = _item.Stock;
                _decodedAnswer.ErrorCode = (byte)_item.ErrorCode;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
            }
        }

        /// <summary>
        /// Every card gets a discount value of 10.
        /// </summary>
        private void GetCardInfo()
        {
            _decodedAnswer.CardDiscountValue = 10;
        }

        /// <summary>
        /// In .NET format strings, '/' and ':' stand for the current culture's date and time
        /// separators, so the culture decides them; each string ends with a zero character.
        /// </summary>
        private void GetDateTime()
        {
            _decodedAnswer.ServerDate = String.Format("{0:MM/dd/yy}\0", DateTime.Today);
            _decodedAnswer.ServerTime = String.Format("{0:HH:mm:ss}\0", DateTime.Now);
        }

        /// <summary>
        /// Answer header for the register polled last: start 0x17, the liter, the serial as four
        /// bytes, and the request code plus 0x20, so 0x41 'A' is answered with 0x61 'a'.
        /// </summary>
        private void GetPacketHeader()
        {
            _decodedAnswer.PacketStart = STX;
            _decodedAnswer.ECRLogicNumber = new List<byte> { factorySign };
            _decodedAnswer.ECRLogicNumber.AddRange(ToBCDFormatA(Convert.ToInt32(ECRSerial), 4));
            _decodedAnswer.CommandCode = (byte)(_decodedRequest.CommandCode + 0x20);
        }

        /// <summary>
        /// Rebuilds the sum from the last two bytes, with the high byte last in the frame: C6 39
        /// gives 0x39C6, that is 14790.
        /// </summary>
        private void GetPacketFooter()
        {
            _decodedAnswer.PacketFinish = ETX;
            _decodedAnswer.CRC = Convert.ToInt32(
                String.Format("{0:X2}{1:X2}",
                    dataPacket[dataPacket.Count - 1],
                    dataPacket[dataPacket.Count - 2]), 16);
        }

        /// <summary>
        /// Collects bytes until a full request frame is held, then builds and writes the answer.
        /// This runs on the serial port's event thread, while polling runs on the timer, never both
        /// at once.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private void PortDataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Any output still queued, such as an unsent scan packet, is dropped before input is
            // handled.
            _port.DiscardOutBuffer();
            try
            {
                int bytesToRead = _port.BytesToRead;

                if (bytesToRead == 0) return;

                byte[] byteBuffer = new byte[bytesToRead];
                int bytesRead = _port.Read(byteBuffer, 0, byteBuffer.Length);

                // Bytes build up across events, because a frame may arrive in several pieces.
                originalPacket.AddRange(byteBuffer);

                // Ищем в полученной посылке признак стартового байта
                if (originalPacket.Contains(STX_SLAVE))
                {
                    startCollect = true;
                    // The first start byte in the buffer marks the frame; the request fields are
                    // reset on every event that still finds one.
                    packetStartIndex = originalPacket.FindIndex(0, delegate (byte myByte) { return (myByte == STX_SLAVE); });
                    _decodedRequest = emptyStruct;
                }
                // Если уже находились в процессе получения пакета и в пакете есть специальный стоповый байт
                if (startCollect && originalPacket.Contains(ETX))
                {
                    packetStartIndex = originalPacket.FindIndex(0, delegate (byte myByte)
                    { return (myByte == STX_SLAVE); });
                    //Получаем код запроса
                    if (originalPacket.Count > packetStartIndex + 1)
                    {
                        // The byte after the start is the command. _request pairs 18 request codes
                        // with full frame lengths that count the start byte, the end byte and the
                        // two sum bytes.
                        commandCode = originalPacket[packetStartIndex + 1];
                        //Определяем ожидаемую длину пакета
                        for (int i = 0; i < _request.Length / 2; i++)
                        {
                            // _request.Length counts all 36 cells, so halving it gives the 18
                            // rows.
                            if (commandCode == _request[i, 0]) packetSize = _request[i, 1];
                        }
                        // An unknown command discards everything buffered so far.
                        if (packetSize == 0) //длина пакета не определена
                        {
                            ResetParms();
                            return;
                        }
                        else
                        {
                            //Если длина посылки больше или равна ожидаемой длине пакета и минимального размера пакета
                            if (originalPacket.Count >= packetStartIndex + packetSize && originalPacket.Count > 3)
                            {
                                //Определяем наличие сивола - признака конца пакета в позиции больше или равно 
                                //минимальной длине пакета
                                packetFinishIndex = originalPacket.FindIndex(packetStartIndex + packetSize - 3, delegate (byte myByte)
                                { return (myByte == ETX); });
                                //Если такой символ найден и его позиция с учетом контрольной суммы не превышает размер посылки
                                if ((packetFinishIndex > -1))
                                {
                                    // The end byte is searched for from where the length says it
                                    // must be, three bytes before the frame's end, and adding 2
                                    // moves to the last sum byte. Example: a sale starting at 0
                                    // with length 26 has its end byte at 23, so packetFinishIndex
                                    // becomes 25, and 25 − 0 − 26 + 1 = 0 marks the frame
                                    // complete.
                                    packetFinishIndex += 2;
                                    if (packetFinishIndex - packetStartIndex - packetSize + 1 == 0)
                                    //Выглядит как полный пакет
                                    {
                                        // From here the timer holds off polling until ResetParms
                                        // runs.
                                        dataCollected = true;
                                        // Bytes from the start up to, but not including,
                                        // packetFinishIndex are copied, one char each.
                                        for (int i = packetStartIndex; i < packetFinishIndex; i++)
                                        {
                                            bufferData += (Char)originalPacket[i];
                                        }
                                        startCollect = false;

                                        // Decoding and answering, database work included, run
                                        // inside this handler before the answer is written below.
                                        DecodeRequest(bufferData);
                                        PrepareAnswer();
                                    }
                                }
                            }
                        }
                    }
                }

                // Если получен пакет
                if (dataCollected)
                {
                    // The answer goes out at once. All parse state and the raw buffer are then
                    // cleared, which also lets polling resume.
                    _port.DiscardOutBuffer();
                    _port.Write(dataPacket.ToArray(), 0, dataPacket.Count);
                    //восстановить переменные и оригинальный невскрытый пакет после выполнениея операций над пакетом - ответом
                    ResetParms();
                }
            }
            catch (Exception ex)
            {
                // Any failure discards the partial frame, so the register must send it again.
                Logger.RegisterMessage(this, ex);
                ResetParms();
            }
        }

        /// <summary>
        /// Puts the receiver back to waiting for a start byte and clears the raw buffer; dataPacket
        /// keeps its bytes until the next frame is built. Called after each answer, on errors and
        /// at start, so originalPacket must already exist.
        /// </summary>
        public void ResetParms()
        {
            bufferData = "";
            startCollect = false;
            packetSize = 0;
            commandCode = 0;
            packetStartIndex = 0;
            packetFinishIndex = 0;
            dataCollected = false;
            originalPacket.Clear();
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}
