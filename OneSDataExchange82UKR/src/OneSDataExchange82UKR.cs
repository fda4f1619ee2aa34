/*
 * Runs a device server that moves documents between the local warehouse data source and an
 * external accounting system through exchange folders. The constructor chooses which inherited
 * parameters this server type uses and creates the working Exchange folder. InitRules fills four
 * lookup tables and the document modifier list with defaults, then overlays them from
 * dictionary.xml. StartWorking derives the IN and OUT folders and starts three Windows Forms
 * timers: a one-second watchdog, a receive timer and a send timer. The two exchange ticks share
 * deviceBusy so that only one exchange runs at a time, and each timer's Tag records that its
 * schedule is finished; once the send timer's Tag is true, the watchdog calls StopWorking.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;
using System.Windows.Forms;
using System.Threading;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using System.Reflection;
using System.Xml.Linq;
using System.Linq;
using System.Text.RegularExpressions;
using SharpSsh;
using Document = JalreTia.Document;
using Timer = System.Windows.Forms.Timer;

namespace OneSDataExchange82UKR
{
    public partial class OneSDataExchange82UKR : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "1C v8.2(1.2) Data Exchange Ukraine";
        /// <summary>
        /// Set once in the constructor to UTF-8; readonly, so it cannot be reassigned after
        /// construction.
        /// </summary>
        private readonly Encoding defaultEncoding;

        #region constants
        private string _Customers;
        private string _POAs;
        private string _Orders;
        #endregion

        private string matchString;
        private double matchValue;

        private List<string> filesList;

        #region operations
        private OrderOperation _orderOperation;
        private SaleOperation _saleOperation;
        private RefundOperation _refundOperation;
        private WasteOperation _wasteOperation;
        private WriteOffOperation _writeOffOperation;
        private RevisionOperation _revisionOperation;
        private DeliveryOperation _deliveryOperation;
        private TransferOperation _transferOperation;
        private WarehouseProOperation _warehouseProOperation;
        #endregion

        /// <summary>
        /// Assigned in StartWorking as GlobalExchangeFolder plus "\IN", recomputed on every start.
        /// </summary>
        private string folderToWrite;
        /// <summary>
        /// Assigned in StartWorking as GlobalExchangeFolder plus "\OUT", next to folderToWrite.
        /// </summary>
        private string folderToWatch;

        // sequence number for files in fiscal report for unload

        private string sequenceNumber;

        /// <summary>
        /// Created empty in the constructor; nothing in this file adds to it.
        /// </summary>
        List<Client> actualClients;

        #region timers

        /// <summary>
        /// Created by InitializeSendTimer; its Tag holds a bool that turns true once sending is
        /// finished or was never scheduled, and ThreadTimerTick stops the whole server when it sees
        /// true.
        /// </summary>
        private Timer SendDataTimer;
        /// <summary>
        /// Created by InitializeGetTimer; its Tag is set the same way as the send timer's, but the
        /// watchdog never reads it.
        /// </summary>
        private Timer GetDataTimer;

        #endregion

        /// <summary>
        /// One-second watchdog created in StartWorking; each tick checks whether the send schedule
        /// has finished.
        /// </summary>
        private Timer ThreadTimer;

        // устанавлиет догда началась операция. Чтобы не выполнялись тики.
        private bool deviceBusy;

        // путь по для обработанных файлов в папке Exchange в 82
        private string ArchiveDirectory = "Archive";

        // объект SSH-клиента для выполнения сеансов SSH
        Sftp sshCp;

        // создается ли сейчас zip
        private bool zipIsWorking = false;

        /// <summary>
        /// Recomputed in StartWorking from whether DocumentTypesList contains the localised "CDR"
        /// string.
        /// </summary>
        private bool CDR = false; // For exchange with module "I_Instrumenti_malogo_predpriyatiya_CDR"

        /// <summary>
        /// Reset to zero every time StartWorking completes.
        /// </summary>
        private int LinkNumber;

        private XmlWriter __xmlWriter;

        #region Guides
        DictionaryW<string, string> DictVAT;
        DictionaryW<string, string> DictCurrency;
        DictionaryW<string, string> DictItemGroups;
        DictionaryW<string, string> DictPartnerGroups;
        DictionaryW<string, string> DictPartners;
        DictionaryW<string, string> DictObjects;
        DictionaryW<string, string> DictItems;
        DictionaryW<string, string> DictOperations;
        DictionaryW<string, string> DictMeasures;
        DictionaryW<string, string> DictVATCalculationMode;
        DictionaryW<string, string> DictPriceType;
        DictionaryW<string, string> DictCountry;
        DictionaryW<string, string> DictFirm;
        DictionaryW<string, string> DictOtherInOut;
        DictionaryW<string, string> DictMoneyFlowStates;
        DictionaryW<string, string> DictContracts;
        DictionaryW<string, string> MeasureItems;
        #endregion

        /// <summary>
        /// Built by plain concatenation with no separator, so GlobalData.AppWorkingFolder must
        /// already end with one for the folder to sit inside it; dictionary.xml is read from here.
        /// </summary>
        private string ApplicationExchangeFolder;

        /// <summary>
        /// Здесь храняться ключ-значения из секции ExchangeRules словаря
        /// </summary>
        public DictionaryW<string, string> ExchangeRules;

        #region Operation link
        /// <summary>
        /// Maps each warehouse operation to the document reference name used for it; InitRules can
        /// override entries from the file, and its default branch uses these values to recognise
        /// modifier sections.
        /// </summary>
        private DictionaryW<MIOperation, string> OperationLink;
        #endregion

        #region Guides
        /// <summary>
        /// Maps English guide keys such as "Partner" to reference names; overriding an entry from
        /// the file also adds the new name to ExchangeRules.
        /// </summary>
        DictionaryW<string, string> Guides;
        #endregion

        /// <summary>
        /// Словарь игнорируемых полей. Вывод полей операции
        /// </summary>
        private static DictionaryW<string, string> Fields;

        /// <summary>
        /// Словарь модификаторов
        /// </summary>
        DocumentObjectValues _modifiersValues;

        /// <summary>
        /// Коллекция выходящих объектов и значение на выходе
        /// </summary> 
        DocumentObjects _documentModifiers;

#region public */

        /// <summary>
        /// Returns the replacement name configured in the Fields section, or the input unchanged if
        /// none is set; for example, with no entries, "Price" comes back as "Price". Fields is
        /// static and only assigned in InitRules, so at least one instance must be constructed
        /// first.
        /// </summary>
        public static string GetFieldName(string fieldName)
        {
            string name = "";
            return Fields.TryGetValue(fieldName, out name) ? name : fieldName;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public OneSDataExchange82UKR()
        {


            // Запрещаем отмечать всё 

            _AutoStart = true;         // Параметр AutoStart    [off]
            // Each underscore flag is an inherited switch for one named parameter; the value
            // assigned here is what applies, whatever the bracketed note beside it says.
            _BaudRate = false;          // Параметр BaudRate     [on]
            _Clients = true;           // Параметр Clients      [on]
            _DatabasePath = false;      // Параметр Database     [off]
            _DataBits = false;          // Параметр DataBits     [on]
            _Enabled = true;            // Параметр Enabled      [off]
            _ExchangeFileIn = false;    // Параметр FileIn       [on]
            _ExchangeFileOut = false;   // Параметр FileOut      [on]
            _ExchangeFolderInbox = false;       // Параметр FolderIn     [on] от 1С
            _ExchangeFolderOutbox = false;      // Параметр FolderOut    [on] от 1С
            _Interface = true;          // Параметр Interface    [off]
            _IPAddress = false;         // Параметр IPAddress    [on]
            _IPPort = false;            // Параметр IPPort       [on]
            _MACAddress = false;        // Параметр MACAddress   [on]
            _MultiDevice = true;        // Параметр MultiDevice  [off]
            _Parity = false;            // Параметр Parity       [on]
            _Permission = false;        // Параметр Permission   [off]
            _PortNumber = false;        // Параметр PortNumber   [on]
            _Prefix = true;             // Параметр Prefix       [on]
            _ServerId = true;           // Параметр ServerId     [on]
            _ServerName = true;         // Параметр ServerName   [on]
            _ServerType = true;         // Параметр ServerType   [off]
            _Started = true;            // Параметр Started      [on]
            _StartTime = false;          // Параметр StartTime    [off]
            _StopBit = false;           // Параметр StopBit      [on]
            _Suffix = false;            // Параметр Suffix       [on]
            _SupportedInterfaces = false;   // Параметр SupportedInterfaces  [off]
            _TerminatorKey = false;     // Параметр TerminatorKey           [off]
            _UseEnter = false;          // Параметр UseEnter                [off]
            _UseExtraSymbols = false;   // Параметр UseExtraSymbols         [off]
            _UsePrefixes = true;       // Параметр UsePrefixes             [off]
            _UseSuffixes = false;       // Параметр UseSuffixes             [off]
            _UseTerminatorKey = false;  // Параметр UseTerminatorKey        [off]
            _UseDriver = false;         // Параметр Driver                  [off]
            _ECRSerialNumber = false;   // Параметр ECRSerialNumber         [off]
            _Partner = false;           // Параметр Partner                 [off]
            _Object = false;            // Параметр Object     [off]
            _RecordId = false;          // Параметр RecordId   [off]


            //---------------------------------------//
            //---- Включаем свои параметры ----------//
            //---------------------------------------//

            _StartTypeSendData = true;          // Параметр StartTypeSendData  [off]
            // This server's own scheduling, folder, FTP, date range and document type parameters,
            // all switched on.
            _TimeToSendData = true;            // Параметр TimeToSendData  [on]
            _SendDataInterval = true;           // Параметр SendDataInterval  [on]
            _GlobalExchangeFolder = true;       // Параметр FolderOut  [off]
            _FTPServerAddress = true;           // Параметр FTPServerAddress  [off]
            _FTPServerPort = true;              // Параметр FTPServerPort  [off]
            _StartDate = true;                  // Параметр StartDate  [off]
            _EndDate = true;                    // Параметр EndDate  [off]
            _DocumentTypesList = true;          // Параметр DocumentTypesList  [off]
            _OnlyTimeToGetData = true;          // Параметр OnlyTimeToGetData  [off]
            _OnlyTimeToSendData = true;         // Параметр OnlyTimeToSendData  [off]

            //---------------------------------------//

            MultiDevice = false;                // Параметр MultiDevice  [off]
            _UseInternalID = true;              //Микроинвест!!

            #region Типы интерфейсов которые использует

            // LPT is the only entry added; StartWorking still checks for Interface == FTP
            // separately.
            SupportedInterfaces = new List<Interfaces>();
            SupportedInterfaces.Add(Interfaces.LPT); // В МИКРОИНВЕСТЕ НЕТ FTP!!!!!!!!!!!!

            #endregion

            // Микроинвест.
            // новый совместимы язык по умолчанию
            defaultEncoding = Encoding.GetEncoding("utf-8");

            // GetName().ToString() yields the full display name (name, version, culture and public
            // key token), not just a version number.
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();

            // The folder InitRules reads dictionary.xml from, so it must be assigned before
            // InitRules is called.
            ApplicationExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";

            actualClients = new List<Client>();

            // Runs before the directory check below, so on a first run the folder and
            // dictionary.xml do not exist yet and only the built-in defaults are loaded.
            InitRules();

            if (!Directory.Exists(ApplicationExchangeFolder))
            {
                Directory.CreateDirectory(ApplicationExchangeFolder);
            }
        }

        /// <summary>
        /// Initializes exchange rules
        /// </summary>
        private void InitRules()
        {
            //хранит соответствия для всех справочников
            ExchangeRules = new DictionaryW<string, string>
            {
                {"СправочникСсылка.Валюты", "Валюты"},
						{"СправочникСсылка.ДоговорыКонтрагентов", "ДоговорыКонтрагентов"},
						{"СправочникСсылка.ВидыНоменклатуры", "ВидыНоменклатуры"},
						{"СправочникСсылка.Сотрудники", "Сотрудники"},
						{"СправочникСсылка.Контрагенты", "Контрагенты"},
						{"СправочникСсылка.Склады", "Склады"},
						{"ПеречислениеСсылка.СтавкиНДС", "СтавкиНДС"},
						{"СправочникСсылка.Цены", "Цены"},
						{"СправочникСсылка.ВариантыРасчетаНалогов", "ВариантыРасчетаНалогов"},
						{"СправочникСсылка.КлассификаторЕдиницИзмерения", "КлассификаторЕдиницИзмерения"},
						{"СправочникСсылка.ТипыЦенНоменклатуры", "ТипыЦенНоменклатуры"},
						{"СправочникСсылка.ДвиженияДенежныхСредств", "ДвиженияДенежныхСредств"},
						{"СправочникСсылка.Номенклатура", "Номенклатура"},
						{"СправочникСсылка.НомераГТД", "НомераГТД"},
						{"СправочникСсылка.БанковскиеСчета", "БанковскиеСчета"},
						{"СправочникСсылка.Банки", "Банки"},
						{"СправочникСсылка.РасчетныеСчета", "РасчетныеСчета"},

                //Микроинвест. Вариант Заплати 
						{"ДокументСсылка.ОтчетОРозничныхПродажах", "ОтчетОРозничныхПродажах"},
						{"ДокументСсылка.ОказаниеУслуг", "ОказаниеУслуг"},
						{"ДокументСсылка.ПоступлениеТоваровУслуг", "ПоступлениеТоваровУслуг"},
						{"ДокументСсылка.РеализацияТоваровУслуг", "РеализацияТоваровУслуг2"},
						{"ДокументСсылка.ПеремещениеТоваров", "ПеремещениеТоваров"},
						{"ДокументСсылка.ПриходныйКассовыйОрдер", "ПриходныйКассовыйОрдер"},
						{"ДокументСсылка.РасходныйКассовыйОрдер", "РасходныйКассовыйОрдер"},
						{"ДокументСсылка.Выписка", "Выписка"},
						{"ДокументСсылка.ИнвентаризацияТоваровНаСкладе", "ИнвентаризацияТоваровНаСкладе"},
						{"ДокументСсылка.БухгалтерскаяСправка", "БухгалтерскаяСправка"},
						{"ПеречислениеСсылка.ЮрФизЛицо", "ЮрФизЛицо"},
						{"ПеречислениеСсылка.ВидыСкладов", "ВидыСкладов"},
						{"ПеречислениеСсылка.ТипыБанковскихСчетов", "ТипыБанковскихСчетов"},
						{"ПеречислениеСсылка.ВидыПлатежа", "ВидыПлатежа"},
						{"ПеречислениеСсылка.ПодстановкаСуммыНДС", "ПодстановкаСуммыНДС"},
						{"СправочникСсылка.КлассификаторСтранМира", "КлассификаторСтранМира"},
						{"СправочникСсылка.НоменклатурныеГруппы", "НоменклатурныеГруппы"},
						{"СправочникСсылка.Организации", "Организации"},
						{"ДокументСсылка.ВозвратТоваровОтПокупателя", "ВозвратТоваровОтПокупателя"},
						{"ДокументСсылка.ВозвратТоваровПоставщику", "ВозвратТоваровПоставщику"},
						{"СправочникСсылка.ПрочиеДоходыИРасходы", "ПрочиеДоходыИРасходы"},
						{"ДокументСсылка.СписаниеТоваров", "СписаниеТоваров"},
						{"СправочникСсылка.СтатьиДвиженияДенежныхСредств", "СтатьиДвиженияДенежныхСредств00001"},

                // --------------------------------------------------------
                //Микроинвест. Вариант Заплати 2 
                // --------------------------------------------------------
						{"ДокументСсылка.КомплектацияНоменклатуры", "КомплектацияНоменклатуры"},
						{"ДокументСсылка.ПлатежноеПоручениеИсходящее", "ПлатежноеПоручениеИсходящее"},
						{"ДокументСсылка.ПлатежноеПоручениеВходящее", "ПлатежноеПоручениеВходящее"},
						{"ДокументСсылка.НалоговаяНакладная", "НалоговаяНакладная"}
            };

            // Several operations share one target: Waste and TransferOut both map to the supplier
            // return document, and OrderIn and OrderOut both map to the tax invoice document.
            OperationLink = new DictionaryW<MIOperation, string>
                {
                    { MIOperation.Purchase, "ДокументСсылка.ПоступлениеТоваровУслуг"},
                    { MIOperation.Sale, "ДокументСсылка.РеализацияТоваровУслуг"},
                    { MIOperation.StockTaking, "ДокументСсылка.ИнвентаризацияТоваровНаСкладе"},
                    { MIOperation.Transfer, "ДокументСсылка.ПеремещениеТоваров"},
                    { MIOperation.PointOfSale, "ДокументСсылка.ОтчетОРозничныхПродажах"},
                    { MIOperation.WriteOff, "ДокументСсылка.СписаниеТоваров"},
                    { MIOperation.Refund,"ДокументСсылка.ВозвратТоваровОтПокупателя" },
                    { MIOperation.TransferOut , "ДокументСсылка.ВозвратТоваровПоставщику" },
                    { MIOperation.Waste,"ДокументСсылка.ВозвратТоваровПоставщику" },
                    { MIOperation.MoneyIn,"ДокументСсылка.ПриходныйКассовыйОрдер" },
                    { MIOperation.MoneyOut,"ДокументСсылка.РасходныйКассовыйОрдер" },
                    { MIOperation.Assembly,"ДокументСсылка.КомплектацияНоменклатуры" },
                    { MIOperation.BankOut,"ДокументСсылка.ПлатежноеПоручениеИсходящее" },
                    { MIOperation.BankIn,"ДокументСсылка.ПлатежноеПоручениеВходящее" },                                                          
                    { MIOperation.OrderIn,"ДокументСсылка.НалоговаяНакладная" },
                    { MIOperation.OrderOut,"ДокументСсылка.НалоговаяНакладная" },
                };

            // Default guide map; every value here is also a key in ExchangeRules above.
            Guides = new DictionaryW<string, string>
                {
                    { "Currency", "СправочникСсылка.Валюты"},
                    { "Contract", "СправочникСсылка.ДоговорыКонтрагентов"},
                    { "NomenclatureType", "СправочникСсылка.ВидыНоменклатуры"},
                    { "User", "СправочникСсылка.Сотрудники"},
                    { "Partner", "СправочникСсылка.Контрагенты"},
                    { "Object", "СправочникСсылка.Склады"},
                    { "VAT", "ПеречислениеСсылка.СтавкиНДС"},
                    { "Price", "СправочникСсылка.Цены"},
                    { "VATCalculationType", "СправочникСсылка.ВариантыРасчетаНалогов"},
                    { "Measure", "СправочникСсылка.КлассификаторЕдиницИзмерения"},
                    { "PriceType", "СправочникСсылка.ТипыЦенНоменклатуры"},
                    { "CashFlow", "СправочникСсылка.ДвиженияДенежныхСредств"},
                    { "Nomenclature", "СправочникСсылка.Номенклатура"},
                    { "CustomDocument", "СправочникСсылка.НомераГТД"},
                    { "BankAccount", "СправочникСсылка.БанковскиеСчета"},
                    { "Bank", "СправочникСсылка.Банки"},
                    { "Account", "СправочникСсылка.РасчетныеСчета"},
                    { "PartnerType", "ПеречислениеСсылка.ЮрФизЛицо"},
                    { "ObjectType", "ПеречислениеСсылка.ВидыСкладов"},
                    { "AccountType", "ПеречислениеСсылка.ТипыБанковскихСчетов"},
                    { "PaymentType", "ПеречислениеСсылка.ВидыПлатежа"},
                    { "VATSubstitution", "ПеречислениеСсылка.ПодстановкаСуммыНДС"},
                    { "Country", "СправочникСсылка.КлассификаторСтранМира"},
                    { "NomenclatureGroups", "СправочникСсылка.НоменклатурныеГруппы"},
                    { "Firm", "СправочникСсылка.Организации"},
                    { "OtherInOut", "СправочникСсылка.ПрочиеДоходыИРасходы"},
                    { "MoneyFlow", "СправочникСсылка.СтатьиДвиженияДенежныхСредств"},
                };

            // Fields is static, so each new instance replaces the map shared by all instances, and
            // GetFieldName then sees only the latest file's entries.
            Fields = new DictionaryW<string, string>();

            //читаем файл настроек
            string pathOfExchangeFile = ApplicationExchangeFolder + "\\dictionary.xml";

            // Modifier collections start empty on every call and are filled only from
            // document-named sections of dictionary.xml.
            _documentModifiers = new DocumentObjects();

            _modifiersValues = new DocumentObjectValues();

            // Without the file, the in-code defaults above are used as they stand.
            if (File.Exists(pathOfExchangeFile))
            {
                XmlDocument xmlDocument = new XmlDocument();
                // A null resolver means external DTDs and entities named in the file are not
                // fetched during Load.
                xmlDocument.XmlResolver = null;
                try
                {
                    xmlDocument.Load(pathOfExchangeFile);
                    string templ = null;
                    // Receives the value the key had before it was overridden; the OperationLink
                    // and Guides branches use it to add a reverse entry to ExchangeRules.
                    string templ2 = null;

                    // Only top-level elements named Dictionary are read; the XML declaration and
                    // any other root-level nodes are skipped.
                    foreach (XmlNode node in xmlDocument.ChildNodes)
                    {
                        if (node.Name != "Dictionary")
                            continue;

                        foreach (XmlNode nodeChild in node.ChildNodes)
                        {
                            if (nodeChild.Name == "xml")
                                continue;

                            switch (nodeChild.Name)
                            {
                                // Existing keys are overwritten and new keys added; an element
                                // with empty text is ignored either way, so a default cannot be
                                // cleared from the file.
                                case "ExchangeRules":
                                    foreach (XmlNode rulesNode in nodeChild.ChildNodes)
                                    {
                                        if (ExchangeRules.TryGetValue(rulesNode.Name, out templ2))
                                        {
                                            if (!string.IsNullOrEmpty(rulesNode.InnerText))
                                                ExchangeRules[rulesNode.Name] = rulesNode.InnerText.ToString();
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(rulesNode.InnerText))
                                                ExchangeRules.Add(rulesNode.Name.ToString(), rulesNode.InnerText.ToString());
                                        }
                                    }
                                    break;
                                // Element names take the form "MIOperation.Sale"; the text is the
                                // document reference name to use for that operation.
                                case "OperationLink":
                                    foreach (XmlNode opNode in nodeChild.ChildNodes)
                                    {
                                        // new MIOperation() is the enum's zero value, and only ten
                                        // element names are recognised below, so any other name
                                        // (for example MIOperation.Assembly) falls through and
                                        // overrides whichever operation has value zero.
                                        MIOperation operation = new MIOperation();
                                        switch (opNode.Name)
                                        {
                                            case "MIOperation.Purchase":
                                                operation = MIOperation.Purchase;
                                                break;
                                            case "MIOperation.Sale":
                                                operation = MIOperation.Sale;
                                                break;
                                            case "MIOperation.StockTaking":
                                                operation = MIOperation.StockTaking;
                                                break;
                                            case "MIOperation.Transfer":
                                                operation = MIOperation.Transfer;
                                                break;
                                            case "MIOperation.Refund":
                                                operation = MIOperation.Refund;
                                                break;
                                            case "MIOperation.Waste":
                                                operation = MIOperation.Waste;
                                                break;
                                            case "MIOperation.PointOfSale":
                                                operation = MIOperation.PointOfSale;
                                                break;
                                            case "MIOperation.WriteOff":
                                                operation = MIOperation.WriteOff;
                                                break;
                                            case "MIOperation.MoneyIn":
                                                operation = MIOperation.MoneyIn;
                                                break;
                                            case "MIOperation.MoneyOut":
                                                operation = MIOperation.MoneyOut;
                                                break;

                                        }
                                        // On override, ExchangeRules also gains new name → old
                                        // default; for Sale, a new name X adds X →
                                        // "ДокументСсылка.РеализацияТоваровУслуг". Add throws on a
                                        // duplicate key and the empty catch swallows that, so the
                                        // first mapping for a name is the one kept.
                                        if (OperationLink.TryGetValue(operation, out templ2))
                                        {
                                            if (!string.IsNullOrEmpty(opNode.InnerText))
                                            {
                                                OperationLink[operation] = opNode.InnerText.ToString();
                                                try
                                                {
                                                    ExchangeRules.Add(opNode.InnerText, templ2);
                                                }
                                                catch (Exception ex)
                                                { }

                                            }
                                        }
                                        else
                                        {
                                            // Reached only when the parsed operation has no
                                            // default entry; empty text is ignored.
                                            if (!string.IsNullOrEmpty(opNode.InnerText))
                                                OperationLink.Add(operation, opNode.InnerText.ToString());
                                        }
                                    }
                                    break;
                                // Same pattern as OperationLink: an overridden guide name is added
                                // to ExchangeRules, pointing at the reference name it replaced.
                                case "Guides":
                                    foreach (XmlNode guidesNode in nodeChild.ChildNodes)
                                    {
                                        if (Guides.TryGetValue(guidesNode.Name, out templ2))
                                        {
                                            if (!string.IsNullOrEmpty(guidesNode.InnerText))
                                            {
                                                Guides[guidesNode.Name] = guidesNode.InnerText.ToString();
                                                try
                                                {
                                                    ExchangeRules.Add(guidesNode.InnerText, templ2);
                                                }
                                                catch(Exception ex)
                                                { }
                                            }
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(guidesNode.InnerText))
                                                Guides.Add(guidesNode.Name.ToString(), guidesNode.InnerText.ToString());
                                        }
                                    }
                                    break;
                                // Fields starts empty on each call, so entries are normally added;
                                // a repeated element name later in the section overwrites the
                                // earlier value.
                                case "Fields":
                                    foreach (XmlNode fieldsNode in nodeChild.ChildNodes)
                                    {
                                        if (Fields.TryGetValue(fieldsNode.Name, out templ2))
                                        {
                                            if (!string.IsNullOrEmpty(fieldsNode.InnerText))
                                                Fields[fieldsNode.Name] = fieldsNode.InnerText.ToString();
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(fieldsNode.InnerText))
                                                Fields.Add(fieldsNode.Name.ToString(), fieldsNode.InnerText.ToString());
                                        }
                                    }
                                    break;
                                // Any other child whose name equals a current OperationLink value
                                // is read as modifiers for that document. The check uses
                                // OperationLink as loaded so far, so an OperationLink section must
                                // come earlier in the file for renamed documents to match.
                                default:
                                    //**** А это модификаторы ****
                                    if (OperationLink.ContainsValue(nodeChild.Name))
                                    {
                                        foreach (XmlNode documentNode in nodeChild.ChildNodes)
                                        {
                                            // Each child of a ТабличнаяЧасть element becomes a
                                            // modifier flagged TablePart; every other child
                                            // becomes a header-level modifier of the document.
                                            if (documentNode.Name == "ТабличнаяЧасть")
                                            {
                                                foreach (XmlNode tableNode in documentNode.ChildNodes)
                                                {
                                                    DocumentObject templateObject1 = new DocumentObject();
                                                    templateObject1.Name = tableNode.Name;
                                                    // Задаем имя документа в который мы записываем значения
                                                    templateObject1.DocumentName = nodeChild.Name;
                                                    templateObject1.Expression = tableNode.InnerText;
                                                    // Type comes from the element's first attribute; an
                                                    // element with no attributes throws, and the outer
                                                    // catch then ends the whole load, leaving later
                                                    // nodes unread.
                                                    templateObject1.Type = tableNode.Attributes[0].InnerText;
                                                    templateObject1.TablePart = true;
                                                    _documentModifiers.Add(templateObject1);
                                                };
                                            }
                                            else
                                            {
                                                // Header-level modifier: its name is the element
                                                // name, its expression is the element text, and
                                                // TablePart keeps its default.
                                                DocumentObject templateObject = new DocumentObject();
                                                templateObject.Name = documentNode.Name;

                                                // Задаем имя документа в который мы записываем значения
                                                templateObject.DocumentName = nodeChild.Name;
                                                templateObject.Expression = documentNode.InnerText;
                                                templateObject.Type = documentNode.Attributes[0].InnerText;
                                                _documentModifiers.Add(templateObject);
                                            }
                                        };
                                    }

                                    break;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Entries applied before the failure stay in effect; the rest of the file is
                    // skipped.
                    Logger.RegisterMessage(this, ex); //log it
                }
            }
        }

        #endregion

#region Start and Stop, connect and disconnect
        /// <summary>
        /// Запускает подключение и проверку к базам данных и проверку сетевых ресурсов
        /// тут будет класс который будет проверять
        /// </summary>
        public override void StartWorking()
        {
            // The base start runs first, before this class checks Started.
            base.StartWorking();
            try
            {

                // Calling this while already started does nothing, so timers are never created
                // twice.
                if (!Started)
                {
                    // With the FTP interface, the configured GlobalExchangeFolder is replaced with
                    // the local Exchange folder under the application's working folder.
                    if (Interface == Interfaces.FTP)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder))
                            Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                    folderToWrite = GlobalExchangeFolder + "\\IN";
                    folderToWatch = GlobalExchangeFolder + "\\OUT";

                    // If the data source cannot be initialised, the method returns with Started
                    // still false and no timers running, so a later call can try again.
                    GlobalData.WHProInit(true);

                    if (GlobalData.WHPro == null)
                        return;

                    // Set before any timer exists; if a later step throws, StopWorking sees
                    // Started as true and tears down.
                    Started = true;

                    // System.Windows.Forms timers tick on the message loop, so this watchdog
                    // cannot fire until this method returns, by which time SendDataTimer has been
                    // created.
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    // Calls WHProInit(true) again, after the check above.
                    InitializeConnection();

                    // The receive timer is created and started before the send timer.
                    InitializeGetTimer();

                    Thread.Sleep(100);



                    // Last timer created; a DoNotStart send schedule sets its Tag to true here,
                    // and the watchdog stops the server on its first tick.
                    InitializeSendTimer();

                    Logger.RegisterMessage(this, "Started");
                    LinkNumber = 0;
                    // Resolves the <Default> and <CHRn> tokens in Prefix and Suffix once per
                    // start, so later code sees the final characters.
                    GetSpecialSymbols();

                    // Compares against the localised string, so the document type list must use
                    // the same language as LocaleString.
                    CDR = DocumentTypesList.Contains(LocaleString("CDR"));
                }
            }
            catch (Exception ex)
            {
                // Any startup failure is logged and the server is stopped; StopWorking only acts
                // if Started was already set.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Stops all work
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                // Only a started server is torn down, so repeated calls are harmless.
                if (Started)
                {
                    Started = false;
                    // Cleared so that an exchange cut short by an exception cannot block ticks
                    // after the next start.
                    deviceBusy = false;
                    base.StopWorking();
                    // Closes the SFTP session only if one exists and is connected.
                    if (sshCp != null && sshCp.Connected)
                        sshCp.Close();
                    // All three timers are stopped and then dropped, so the next StartWorking
                    // builds new ones with the current settings.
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

        /// <summary>
        /// Sets default values
        /// </summary>
        public override void Init()
        {
            base.Init();

        }

        /// <summary>
        /// Initializes all neccesary variables
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            // Remove runs before Add so that Add does not throw on an existing "AlternativeUnload"
            // key in the Russian table.
            GlobalData.GlobalTranslateManager[
                    this.ToString()].ru.Remove("AlternativeUnload");
            GlobalData.GlobalTranslateManager[
                    this.ToString()].ru.Add("AlternativeUnload",
                "ЕНВД");
        }

        /// <summary>
        /// Establishes connection to data source
        /// </summary>
        private void InitializeConnection()
        {
            // Re-initialises the warehouse data source; StartWorking calls this after its own
            // WHProInit check.
            GlobalData.WHProInit(true);
        }
#endregion

        #region Timer
        /// <summary>
        /// Установливает таймер в зависимости прочитанных настроек
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer();

            if (StartTypeSendData == StartTypes.ByPerion)
            {
                // The interval is given in minutes and converted to milliseconds: 15 becomes
                // 900000 ms.
                SendDataTimer.Interval = SendDataInterval * 60000;
            }
            else if (StartTypeSendData == StartTypes.Now)
            {
                // Now fires almost at once; the tick handler then sends once and marks the
                // schedule finished.
                SendDataTimer.Interval = 1000;
            }
            else
            {
                // OnTime and Once poll every minute and compare the clock with TimeToSendData;
                // DoNotStart also lands here but is never started.
                SendDataTimer.Interval = 60000;
            }

            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);
            // False means sending is still pending; the watchdog only stops the server once this
            // becomes true.
            SendDataTimer.Tag = false;

            if (StartTypeSendData != StartTypes.DoNotStart)
            {
                SendDataTimer.Start();
            }
            else
            {
                // With sending disabled, the Tag is true from the start, so the watchdog stops the
                // server within about a second.
                SendDataTimer.Tag = true;
            }

        }

        /// <summary>
        /// Установливает таймер в зависимости прочитанных настроек для вставки документов из файлов в базу данных
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer();
            if (StartTypeGetData == StartTypes.ByPerion)
            {
                // Same minutes-to-milliseconds conversion as the send timer: 5 becomes 300000 ms.
                GetDataTimer.Interval = (GetDataInterval) * 60000;
            }
            else if (StartTypeGetData == StartTypes.Now)
            {
                // Fires almost at once; the tick handler receives once and marks this timer done.
                GetDataTimer.Interval = 1000;
            }
            else
            {
                // Minute polling for the OnTime and Once schedules, compared with TimeToGetData.
                GetDataTimer.Interval = 60000;
            }
            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);

            // This Tag is set like the send timer's, but the watchdog reads only
            // SendDataTimer.Tag, so finishing the receive schedule does not stop the server.
            GetDataTimer.Tag = false;

            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else
            {
                // A disabled receive schedule only marks the Tag; the timer is never started.
                GetDataTimer.Tag = true;
            }
        }

        /// <summary>
        /// Таймер проверяет по какому интерфейсу должно происходить обмен данными и запускает метод для обмена по нему
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // deviceBusy is shared with GetDataTimerTick, so a send tick is dropped while a
                // receive is running, and the reverse.
                if (deviceBusy)
                    return;

                deviceBusy = true;

                // The timer is stopped for the length of the exchange; each schedule case below
                // decides whether to restart it.
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    // A single run: the Tag is set to true and the timer is not restarted, so the
                    // watchdog then stops the server.
                    case StartTypes.Now: // при регистрации документа
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    // Restarted only after the send finishes, so the interval counts from the end
                    // of one run to the start of the next.
                    case StartTypes.ByPerion: // по интервалу
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.OnTime:
                        // Matches to the minute: with TimeToSendData at 14:30, the minute tick
                        // that falls within 14:30 sends, and every other tick only restarts the
                        // timer.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.Once:
                        // Date and minute must both match; after the one send the timer stays
                        // stopped and its Tag is true.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                    default:
                        break;
                }
                // Reached only on success; if an exception is thrown, StopWorking clears
                // deviceBusy instead.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // Any send failure is logged and stops the whole server rather than retrying.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Таймер проверяет по какому интерфейсу должно происходить обмен данными и запускает метод для обмена по нему
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Same shared busy flag as the send tick, so the two exchanges never overlap.
                if (deviceBusy)
                    return;

                deviceBusy = true;
                // Stopped during the receive; restarted below only for the repeating schedules.
                GetDataTimer.Stop();
                switch (StartTypeGetData)
                {
                    case StartTypes.Now: // при регистрации документа
                        // One run, then the Tag is marked done and the timer is left stopped; the
                        // server keeps running unless sending is also finished.
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.ByPerion: // по интервалу
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.OnTime:
                        // Receives only in the minute that matches TimeToGetData, for example
                        // 06:00; polling continues every minute.
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.Once:
                        // One-time receive at an exact date and minute; before that moment the
                        // timer keeps polling.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;

                        }
                        else
                            GetDataTimer.Start();
                        break;
                    default:
                        break;
                }
                // Cleared only when the receive completes without an exception.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // A receive failure is logged and stops the server, the same as a send failure.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        private void ThreadTimerTick(object sender, EventArgs e)
        {
            // The watchdog is stopped while it checks and restarted afterwards, so it never stops
            // the server twice.
            ThreadTimer.Stop();
            // Only the send schedule decides shutdown; the Tag is a bool set in
            // InitializeSendTimer.
            if ((bool)SendDataTimer.Tag == true)
            {
                StopWorking();
                return;
            }
            ThreadTimer.Start();
        }
        #endregion

        /// <summary>
        /// Ждать завершения создания архива если времени больше Timeout 
        /// максимальное выбрасываем Exception
        /// </summary>
        private void WaitForZip()
        {
            // 1000 passes of about 10 ms each give a wait of roughly ten seconds, plus the time
            // spent in DoEvents.
            int upper = 1000;
            for (int i = 0; i < upper; ++i)
            {
                // DoEvents pumps pending messages so that code on the UI thread can run and clear
                // zipIsWorking while this loop waits.
                Application.DoEvents();
                Thread.Sleep(10);
                if (!zipIsWorking)
                {
                    return;
                }
            }
            // On timeout the exception is only logged, and the method returns as it does on
            // success.
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));

        }

        /// <summary>
        /// Гетер для специальных символов
        /// </summary>
        private void GetSpecialSymbols()
        {
            // Перебираем оба текста <Default> суфикса и префикса
            // если <Default> удаляем все
            // либо если есть CHR 
            // ищем по выражению code

            if (UsePrefixes)
            {
                // Any <Default> in Prefix clears the whole prefix, whereas for Suffix only the
                // token itself is removed.
                if (Prefix.Contains("<Default>"))
                {
                    Prefix = "";
                }

                if (Prefix.Contains("<CHR"))
                {
                    // Matches tokens like <CHR65> with one to three decimal digits; the number is
                    // cast straight to a char code, so <CHR65> becomes 'A'.
                    Regex regexCHR = new Regex(@"<CHR(?<code>\d{1,3})>");
                    Match mCHR = regexCHR.Match(Prefix);
                    for (; mCHR.Success; mCHR = mCHR.NextMatch())
                    {
                        // Each pass replaces only the first remaining token with the character of
                        // the current match; since matches come in order, "<CHR65>x<CHR66>"
                        // becomes "Ax<CHR66>" and then "AxB".
                        Prefix = regexCHR.Replace(Prefix, ((char)Convert.ToInt32(mCHR.Groups["code"].Value)).ToString(), 1);
                    }
                }
            }
            else
            {
                // With prefixes turned off, any configured prefix is discarded.
                Prefix = "";
            }

            if (UseSuffixes)
            {
                if (Suffix.Contains("<Default>"))
                {
                    // Only the <Default> token is removed; any other text in the suffix is kept.
                    Suffix = Suffix.Replace("<Default>", "");
                }

                if (Suffix.Contains("<CHR"))
                {
                    // Same <CHRn> expansion as for Prefix, applied to the suffix text.
                    Regex regexCHR = new Regex(@"<CHR(?<code>\d{1,3})>");
                    Match mCHR = regexCHR.Match(Suffix);
                    for (; mCHR.Success; mCHR = mCHR.NextMatch())
                    {
                        // Replaces one token per match, in order, so for example "<CHR65><CHR66>"
                        // ends as "AB".
                        Suffix = regexCHR.Replace(Suffix, ((char)Convert.ToInt32(mCHR.Groups["code"].Value)).ToString(), 1);
                    }
                }
            }
            else
            {
                // With suffixes turned off, any configured suffix is discarded.
                Suffix = "";
            }
        }
    }
}
