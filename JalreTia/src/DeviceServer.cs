/*
 * Describes one configurable device endpoint as a large set of settings. A PropertyGrid shows
 * these settings through their DisplayName, Description, Browsable and Editor attributes, and many
 * of them are paired with an underscore-prefixed boolean of the same name. A few read-only
 * properties turn the goods, partner and object group selections into comma-wrapped ID lists,
 * querying the application database on every read. The lifecycle runs through StartWorking and
 * StopWorking, which set ServerActiveState and may run a before or after .cmd script named from
 * ServerName while the UI message loop keeps pumping. Every write to ServerActiveState or
 * ServerMessage raises its change event, and the constructor wires a cancellable
 * BackgroundWorkerEx to virtual handlers that subclasses override.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Management;
using System.Threading;
using System.Windows.Forms;
using JalreTia.PropertyGridExt;
using System.IO.Ports;
using System.IO;
using JalreTia.Managers;
using PropertyAttributes = JalreTia.PropertyGridExt.PropertyAttributes;

namespace JalreTia
{
    /// <summary>
    /// The virtual methods are the points where a subclass plugs in device behavior, and the base
    /// versions do little or nothing. Everything else is settings and state that callers read and
    /// write directly, with no validation in the setters.
    /// </summary>
    public class DeviceServer
    {
        #region Attributes List
        /// <summary>
        /// Rebuilt as a new empty list by the constructor and again by Initialize.
        /// </summary>
        public List<PropertyAttributes> AttributesList;
        #endregion
	
        #region Config props
        /// <summary>
        /// Kept as plain text. Nothing in this class parses or checks it, so any format rule
        /// belongs to the code that reads it.
        /// </summary>
        [DisplayName("Ключ за автентичност на карта в mifare карта")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string MifareAuthorizationKey { get; set; }

        /// <summary>
        /// Stored as a string, so the 0 to 15 range in its display name is not enforced here, and a
        /// non-numeric value is accepted as is.
        /// </summary>
        [DisplayName("Блок номер в mifare карта (0-15)")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string MifareBlockNumber { get; set; }

        /// <summary>
        /// A plain path string. This class neither checks that it exists nor combines it with the
        /// exchange folders below.
        /// </summary>
        [DisplayName("Пътека до основните програмни файлове")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string InstallationPath { get; set; }

        /// <summary>
        /// A plain string with no validation. Its on/off switch is _Company, declared further down
        /// next to the other switches of this group.
        /// </summary>
        [DisplayName("Пътека до програма Gestimp4")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string Company { get; set; }

        /// <summary>
        /// ProducerKey and MagoApplication below share one display name, so in a grid the two rows
        /// show the same label and differ only by property name.
        /// </summary>
        [DisplayName("Ключ на производителя")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string ProducerKey { get; set; }

        [DisplayName("Ключ на производителя")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string MagoApplication { get; set; }

        /// <summary>
        /// The leading-underscore booleans act as per-option switches that control whether the
        /// matching option is active. Each name mirrors the property it refers to.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за опция 0")]
        [VisibleAttribute(true, false, false)]
        public bool _InstallationPath { get; set; }
        /// <summary>
        /// Follows the same switch pattern as _InstallationPath above. Each switch is an
        /// independent auto-property, and nothing in this class ties its value to the setting it
        /// names.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за опция 1")]
        [VisibleAttribute(true, false, false)]
        public bool _Company { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 2")]
        [VisibleAttribute(true, false, false)]
        public bool _ProducerKey { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 3")]
        [VisibleAttribute(true, false, false)]
        public bool _MagoApplication { get; set; }
        #endregion
	
        #region Options props
        /// <summary>
        /// Nothing in this class reads this flag. The meaning of true versus false is decided
        /// wholly by the code that consumes it.
        /// </summary>
        [VisibleAttribute(true, false, false), DisplayName("Демо режим"), Description("Ако е избрана опцията версията е само за демонстрация и няма да приема информация")]
        public bool NoDemo { get; set; }
        /// <summary>
        /// StringOption0 to StringOption9 are ten free-form text slots that share one display name
        /// and an empty description. In a grid they can be told apart only by their property names.
        /// </summary>
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption0 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption1 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption2 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption3 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption4 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption5 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption6 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption7 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption8 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Списък от текстови опции"), Description("")]
        public string StringOption9 { get; set; }
        /// <summary>
        /// StringOption00 to StringOption09 are a second set of ten slots, separate from
        /// StringOption0 to StringOption9. StringOption00 and StringOption0 are different
        /// properties, so keep them apart when mapping settings by name.
        /// </summary>
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption00 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption01 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption02 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption03 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption04 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption05 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption06 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption07 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption08 { get; set; }
        [DisplayName("Списък от текстови опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string StringOption09 { get; set; }
        /// <summary>
        /// OptionList, OptionList1 and OptionList2 are plain strings with a shared label. Any list
        /// format inside them is up to the code that reads them.
        /// </summary>
        [DisplayName("Списък от опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string OptionList { get; set; }
        [DisplayName("Списък от опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string OptionList1 { get; set; }
        [DisplayName("Списък от опции")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string OptionList2 { get; set; }
        /// <summary>
        /// BoolOption0 to BoolOption9 all start as false, because neither the constructor nor any
        /// initializer sets them.
        /// </summary>
        [VisibleAttribute(true, false, false), DisplayName("Опция 0"), Description("")]
        public bool BoolOption0 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 1"), Description("")]
        public bool BoolOption1 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 2"), Description("")]
        public bool BoolOption2 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 3"), Description("")]
        public bool BoolOption3 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 4"), Description("")]
        public bool BoolOption4 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 5"), Description("")]
        public bool BoolOption5 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 6"), Description("")]
        public bool BoolOption6 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 7"), Description("")]
        public bool BoolOption7 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 8"), Description("")]
        public bool BoolOption8 { get; set; }
        [VisibleAttribute(true, false, false), DisplayName("Опция 9"), Description("")]
        public bool BoolOption9 { get; set; }
        /// <summary>
        /// Only a path string. The file is not opened or checked for existence here.
        /// </summary>
        [DisplayName("Пътека към файл в файлова система")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string SelectedFile { get; set; }
        /// <summary>
        /// Free text, with no uniqueness or format check in this class.
        /// </summary>
        [DisplayName("Ключ за идентификация на устройството")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string IDString { get; set; }
        /// <summary>
        /// MailTo and MailFrom are stored as given. No address parsing happens in this class.
        /// </summary>
        [DisplayName("Изпращане на данни към")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string MailTo { get; set; }
        [DisplayName("Изпращане на данни от")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string MailFrom { get; set; }
        /// <summary>
        /// Option3, Option2 and Option1 share one display name and differ only by property name.
        /// Each has its own switch among the underscore properties.
        /// </summary>
        [DisplayName("Таг/Префикс за търсене")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Option3 { get; set; }
        [DisplayName("Таг/Префикс за търсене")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Option2 { get; set; }
        [DisplayName("Таг/Префикс за търсене")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Option1 { get; set; }
        /// <summary>
        /// Held as text and not checked against the partner tables here, unlike the group lists
        /// further down, which are resolved through queries.
        /// </summary>
        [DisplayName("Контрагент")]
        [Description("Код на контрагент, който ще се използва при извличане на данни")]
        [VisibleAttribute(true, false, false)]
        public string ServerPartner { get; set; }
        /// <summary>
        /// ReplacementString and ReplacingString form a pair of plain strings. This class applies
        /// no replacement itself.
        /// </summary>
        [DisplayName("Символи за разделител")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string ReplacementString { get; set; }
        [DisplayName("Заменя")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string ReplacingString { get; set; }
        /// <summary>
        /// The constructor does not create this list, so it is null until assigned. Code that adds
        /// items must create the list first. The Editor attribute makes a PropertyGrid use
        /// PropertyEditor for editing it.
        /// </summary>
        [DisplayName("Тип файл")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public List<FileTypes> FileTypes { get; set; }

        /// <summary>
        /// The single selected item from FileTypes. It is hidden from the grid, which shows the
        /// list instead.
        /// </summary>
        [Browsable(false)]
        public FileTypes FileType { get; set; }

        /// <summary>
        /// Like FileTypes, this list is null until something assigns it, and DocumentType is not
        /// kept in step with it here.
        /// </summary>
        [DisplayName("Вид Документ")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public List<MIOperation> DocumentTypes { get; set; }

        /// <summary>
        /// The single selected item from DocumentTypes, hidden from the grid.
        /// </summary>
        [Browsable(false)]
        public MIOperation DocumentType { get; set; }

        /// <summary>
        /// Edited in a grid through PropertyEditor. The value starts as the zero value of Usability
        /// until set.
        /// </summary>
        [DisplayName("Ползваемост")]
        [Description("Тип достъп до данните")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public Usability Usability { get; set; }

        /// <summary>
        /// Backing field for DriverID. It starts at 0.
        /// </summary>
        private int driverID;
        /// <summary>
        /// The MIDriverID attribute is metadata for whatever reads it. The property itself only
        /// stores the number.
        /// </summary>
        [DisplayName("ПОС")]
        [Description("")]
        [MIDriverID("", false, false, "Driver", false)]
        [VisibleAttribute(true, false, false)]
        public int DriverID
        {
            // Returns the stored number unchanged.
            get { return driverID; }
            // The setter only stores the value. It raises no event and does not update Driver or
            // look anything up in DriversList.
            set
            {
                // No range check, so any int, including 0 or a negative number, is kept.
                driverID = value;
            }
        }

        /// <summary>
        /// A separate integer from DriverID, and nothing here keeps the two equal. It is hidden
        /// from the grid.
        /// </summary>
        [Browsable(false)]
        public int Driver { get; set; }

        /// <summary>
        /// Backing field for DriversList. It stays null until a caller assigns a dictionary,
        /// because the constructor does not create one.
        /// </summary>
        private Dictionary<int, string> driversList;
        /// <summary>
        /// Exposes the dictionary reference itself, so a caller that changes its entries changes
        /// the list that every reader of this property sees.
        /// </summary>
        [Browsable(false)]
        public Dictionary<int, string> DriversList
        {
            // May return null when nothing has been assigned.
            get { return driversList; }
            // Replaces the reference. It does not copy or merge entries.
            set { driversList = value; }
        }

        /// <summary>
        /// A plain flag. Nothing in this class reads it.
        /// </summary>
        [DisplayName("Корекции от ф-ли към ц-с")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public bool AlternativeUnload { get; set; }

        /// <summary>
        /// Has no display name, so a grid that shows it falls back to the property name.
        /// </summary>
        [VisibleAttribute(false, false, false)]
        public bool UsePricesWithVAT { get; set; }

        /// <summary>
        /// Starts as the zero value of MIPrices until set.
        /// </summary>
        [DisplayName("Цени")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public MIPrices MIPrice { get; set; }

        /// <summary>
        /// Attribute arguments must be compile-time constants, so the concatenation is folded into
        /// one label. The escaped "\\" puts a single backslash into it.
        /// </summary>
        [DisplayName("Папка със снимки" + "\\" + "файлове")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string ImageFolder { get; set; }

        /// <summary>
        /// Built the same way as the ImageFolder label, with a single backslash in the folder text.
        /// </summary>
        [DisplayName("Папка с текстови" + "\\" + "файлове")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string TextFolder { get; set; }

        /// <summary>
        /// A DateTime starts at DateTime.MinValue until set, so code that compares against it
        /// should treat MinValue as "never updated".
        /// </summary>
        [DisplayName("Последна актуализация")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public DateTime LastUpdateTime { get; set; }

        /// <summary>
        /// ServerObject and ServerObject1 share the display name OBJECT and are independent
        /// strings.
        /// </summary>
        [DisplayName("OBJECT")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string ServerObject { get; set; }

        [DisplayName("OBJECT")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string ServerObject1 { get; set; }

        /// <summary>
        /// A flag whose display name matches a column-style name. Its effect lies outside this
        /// class.
        /// </summary>
        [DisplayName("RECORDID")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public bool UseInternalID { get; set; }

        /// <summary>
        /// Kept as a name string, not an Encoding object. Converting it, and handling an unknown
        /// name, is left to the reader.
        /// </summary>
        [DisplayName("Кодиране")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string ServerEncoding { get; set; }

        /// <summary>
        /// UsePredictorKey switches the feature, and PredictorKey below holds the key. Both carry
        /// the same display name.
        /// </summary>
        [DisplayName("Предсказващ ключ")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public bool UsePredictorKey { get; set; }

        /// <summary>
        /// A Keys value edited through PropertyDialog. It starts as Keys.None, whose numeric value
        /// is 0.
        /// </summary>
        [DisplayName("Предсказващ ключ")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyDialog), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public Keys PredictorKey { get; set; }

        /// <summary>
        /// TerminatorKeyCount and PredictorKeyCount are plain counts that start at 0. No lower or
        /// upper bound is applied here.
        /// </summary>
        [DisplayName("Брой прочетени за терминиране")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int TerminatorKeyCount { get; set; }

        [DisplayName("Брой прочетени за предсказване")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int PredictorKeyCount { get; set; }

        /// <summary>
        /// Set to false by the constructor. With no Browsable(false), a PropertyGrid still lists it
        /// under its property name.
        /// </summary>
        public bool LicenseRequired { get; set; }

        /// <summary>
        /// Not set by the constructor, so it starts false like any bool field.
        /// </summary>
        public bool ExtendedLicenseRequired { get; set; }

        /// <summary>
        /// StringStartIndex and StringLengthOut describe a substring window, but nothing here
        /// checks them against a string's length. Both start at 0.
        /// </summary>
        [DisplayName("Начален индекс")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int StringStartIndex { get; set; }

        [DisplayName("Брой цифри")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int StringLengthOut { get; set; }

        /// <summary>
        /// DefaultValue does not assign anything. The property starts as null, and the attribute
        /// only tells a PropertyGrid which value counts as default.
        /// </summary>
        [DefaultValue("")]
        [DisplayName("Версия")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string AssemblyVersion { get; set; }

        /// <summary>
        /// StartWorking and StopWorking build the before and after script names from this value.
        /// Renaming a device therefore changes which .cmd files run.
        /// </summary>
        [DefaultValue("")]
        public string ServerName { get; set; }

        /// <summary>
        /// Plain text. This class does not generate or check it.
        /// </summary>
        public string ServerId { get; set; }

        /// <summary>
        /// Has a label and description but no VisibleAttribute. It is still listed by a grid
        /// because it is not marked Browsable(false).
        /// </summary>
        [DisplayName("Тип устройство")]
        [Description("")]
        public string ServerType { get; set; }

        /// <summary>
        /// Starts as the zero value of Interfaces. Nothing here checks it against
        /// SupportedInterfaces.
        /// </summary>
        [DisplayName("Интерфейс")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyDialog), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public Interfaces Interface { get; set; }

        /// <summary>
        /// PortNumber is an int, while DefaultPort further down is a string. The two are not
        /// synchronized.
        /// </summary>
        [DisplayName("Порт")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int PortNumber { get; set; }

        /// <summary>
        /// A plain int edited through PropertyDialog, separate from the DefaultBaudRate enum. It
        /// starts at 0 because the constructor only sets the default.
        /// </summary>
        [DisplayName("Скорост")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyDialog), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public int BaudRate { get; set; }

        /// <summary>
        /// Starts at 0. SerialPort accepts only a limited range of data bits, so a real value must
        /// be set before this is passed to a port.
        /// </summary>
        [DisplayName("Битове данни")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int DataBits { get; set; }

        /// <summary>
        /// System.IO.Ports.Parity, whose zero value is Parity.None, so a new instance reads as no
        /// parity.
        /// </summary>
        [DisplayName("Паритет")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyDialog), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public Parity Parity { get; set; }

        /// <summary>
        /// System.IO.Ports.StopBits starts at its zero value, StopBits.None, which SerialPort does
        /// not accept. A real value must be set before this is handed to a port.
        /// </summary>
        [DisplayName("Битове завършек")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyDialog), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public StopBits StopBit { get; set; }

        /// <summary>
        /// A plain flag. Nothing in this class reads it or sets it.
        /// </summary>
        [DisplayName("Включен")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public bool Enabled { get; set; }

        /// <summary>
        /// StopWorking sets this to false, but StartWorking does not set it to true, so whoever
        /// starts the device has to set it.
        /// </summary>
        [DisplayName("Стартиран")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public bool Started { get; set; }

        /// <summary>
        /// DefaultValue(true) does not initialize the property. A new instance still holds false
        /// until it is set.
        /// </summary>
        [DefaultValue(true)]
        [DisplayName("С автоматично стартиране")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public bool AutoStart { get; set; }

        /// <summary>
        /// IPAddress is kept as text and is not parsed here. IPPort below is also a string, unlike
        /// HTTPPort, which is an int.
        /// </summary>
        [DisplayName("IP адрес")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string IPAddress { get; set; }

        [DisplayName("IP порт")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string IPPort { get; set; }

        /// <summary>
        /// Stored as given. No separator or length format is applied.
        /// </summary>
        [DisplayName("MAC адрес устройство")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string MACAddress { get; set; }

        /// <summary>
        /// Starts at 0. The constructor sets DefaultRequestInterval to 50 but does not copy it
        /// here.
        /// </summary>
        [DisplayName("Интервал опит за връзка")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int RequestInterval { get; set; }

        /// <summary>
        /// Carries no display attributes, so a grid shows it under its property name. The
        /// DefaultValue attribute does not set the initial value.
        /// </summary>
        [DefaultValue(typeof(Permissions), "Defaul")]
        public Permissions Permission { get; set; }

        /// <summary>
        /// Null until assigned, because the constructor does not create the list.
        /// </summary>
        [DisplayName("Клиенти")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public List<Client> Clients { get; set; }

        /// <summary>
        /// The constructor assigns a new list holding only Interfaces.File. A subclass that
        /// supports more interfaces replaces or extends it after the base constructor runs.
        /// </summary>
        [DefaultValue(typeof(List<Interfaces>), "Defaul")]
        public List<Interfaces> SupportedInterfaces { get; set; }

        /// <summary>
        /// MultiDevice, UsePrefixes, UseSuffixes and UseTerminatorKey are hidden from the grid with
        /// Browsable(false). They start false and are set only in code.
        /// </summary>
        [Browsable(false)]
        public bool MultiDevice { get; set; }

        [Browsable(false)]
        public bool UsePrefixes { get; set; }

        [Browsable(false)]
        public bool UseSuffixes { get; set; }

        [Browsable(false)]
        public bool UseTerminatorKey { get; set; }

        /// <summary>
        /// Prefix and Suffix are plain strings. Whether they are used at all depends on UsePrefixes
        /// and UseSuffixes being read by the consuming code.
        /// </summary>
        [DisplayName("Префикс")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Prefix { get; set; }

        [DisplayName("Суфикс")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Suffix { get; set; }

        /// <summary>
        /// Starts as Keys.None until set, and is edited through PropertyDialog.
        /// </summary>
        [DisplayName("Терминираща")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyDialog), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public Keys TerminatorKey { get; set; }

        /// <summary>
        /// Hidden from the grid and false until set.
        /// </summary>
        [Browsable(false)]
        public bool UseExtraSymbols { get; set; }

        /// <summary>
        /// A plain flag, separate from TerminatorKey.
        /// </summary>
        [DisplayName("Терминираща клавиш")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public bool UseEnter { get; set; }

        /// <summary>
        /// ExchangeFolderInbox and ExchangeFolderOutbox are paths stored as text. This class does
        /// not create the folders or check them.
        /// </summary>
        [DisplayName("Входаща папка")]
        [Description("Пътека по която DeviceManager търси входящите файлове")]
        [VisibleAttribute(true, false, false)]
        public string ExchangeFolderInbox { get; set; }

        [DisplayName("Изходяща папка")]
        [Description("Пътека по която DeviceManager записва изходящите файлове")]
        [VisibleAttribute(true, false, false)]
        public string ExchangeFolderOutbox { get; set; }

        /// <summary>
        /// ExchangeFileIn and ExchangeFileOut are file names kept as strings. This class neither
        /// opens nor combines them with the folders above.
        /// </summary>
        [DisplayName("Входящ файл")]
        [Description("Файл към който устройството записва данни")]
        [VisibleAttribute(true, false, false)]
        public string ExchangeFileIn { get; set; }

        [DisplayName("Изходящ файл")]
        [Description("Файл от който устройството извлича данни")]
        [VisibleAttribute(true, false, false)]
        public string ExchangeFileOut { get; set; }

        /// <summary>
        /// Only stored. The group-list queries in this class run through GlobalData.WHPro.dbApp,
        /// not through this path.
        /// </summary>
        [DisplayName("Път до база данни")]
        [Description("Пътека по която може да се намери базата от данни")]
        [VisibleAttribute(true, false, false)]
        public string DatabasePath { get; set; }

        /// <summary>
        /// GlobalExchangeFolder, GlobalExchangeFolderIn and GlobalExchangeFolderOut have labels but
        /// no VisibleAttribute. They are shown in a grid because they are not hidden.
        /// </summary>
        [DisplayName("Обща папка за обмен")]
        [Description("Обща за устройството и DeviceManager-а папка предназначена да капсулира предаваните данни")]
        public string GlobalExchangeFolder { get; set; }

        [DisplayName("Общ входящ файл")]
        [Description("Обща за устройството и DeviceManager-а файл предназначен за получаване на данни от устройството")]
        public string GlobalExchangeFolderIn { get; set; }

        [DisplayName("Общ изходящ файл")]
        [Description("Обща за устройството и DeviceManager-а файл предназначен за запис на данни в устройството")]
        public string GlobalExchangeFolderOut { get; set; }

        /// <summary>
        /// Kept as a string and not parsed into a time in this class. Its format is up to the
        /// reader.
        /// </summary>
        [DisplayName("Активно в")]
        [Description("Време за стартиране на зададената услуга. Изчислява се спрямо стартиращото време на DeviceManager")]
        [VisibleAttribute(true, false, false)]
        public string StartTime { get; set; }

        /// <summary>
        /// The constructor sets this to BaudRates.bps9600. A subclass may assign another value
        /// after the base constructor.
        /// </summary>
        [DisplayName("Скорост по подразбиране")]
        [Description("Скоростта с която първо DeviceManager ще се опити да комуникира с устройството")]
        [VisibleAttribute(true, false, false)]
        public BaudRates DefaultBaudRate { get; set; }

        /// <summary>
        /// The constructor sets this to 50. The unit is not stated anywhere in this class.
        /// </summary>
        [DisplayName("Заявка интервал по подразбиране")]
        [Description("Времеви интервал който изтича преди DeviceManager да se опите да установи връзка с устройството")]
        [VisibleAttribute(true, false, false)]
        public int DefaultRequestInterval { get; set; }

        /// <summary>
        /// A string, unlike PortNumber, and not set by the constructor, so it starts as null.
        /// </summary>
        [DisplayName("Порт по подразбиране")]
        [Description("Порта с който първо DeviceManager ще се опита да комуникира с устройството")]
        [VisibleAttribute(true, false, false)]
        public string DefaultPort { get; set; }

        /// <summary>
        /// StartTypeSendData and StartTypeGetData each start as the zero value of StartTypes until
        /// set.
        /// </summary>
        [DisplayName("Режим на предаване към устройството")]
        [Description("Начин по който DeviceManager предава информацията към устройството")]
        [VisibleAttribute(false, false, false)]
        public StartTypes StartTypeSendData { get; set; }

        [DisplayName("Режим на взимане от устройството")]
        [Description("Начин по който DeviceManager взема информацията от устройството")]
        [VisibleAttribute(false, false, false)]
        public StartTypes StartTypeGetData { get; set; }

        /// <summary>
        /// TimeToSendData and TimeToGetData are DateTime values that start at DateTime.MinValue. No
        /// schedule is computed from them in this class.
        /// </summary>
        [DisplayName("Време за праща")]
        [Description("Час на който DeviceManager трябва да изпрати информацията към устройството. Може да се укаже само час, само дата или часът и датата заедно")]
        public DateTime TimeToSendData { get; set; }

        [DisplayName("Време за взимане")]
        [Description("Час на който DeviceManager трябва да получи информацията от устройството. Може да се укаже само час, само дата или часът и датата заедно")]
        public DateTime TimeToGetData { get; set; }

        /// <summary>
        /// OnlyTimeToSendData and OnlyTimeToGetData are separate from the full date-time fields
        /// above and are not derived from them here.
        /// </summary>
        [DisplayName("Само време за праща")]
        [Description("Час на който DeviceManager трябва да изпрати информацията към устройството. Самостоятелно или в комбинация с датата и като начало за определяне на следващ интервал от времена за праща")]
        public DateTime OnlyTimeToSendData { get; set; }

        [DisplayName("Само време за взимане")]
        [Description("Час на който DeviceManager трябва да получи информацията от устройството. Самостоятелно или в комбинация с датата и като начало за определяне на следващ интервал от времена за взимане")]
        public DateTime OnlyTimeToGetData { get; set; }

        /// <summary>
        /// SendDataInterval and GetDataInterval are plain ints that start at 0. This class applies
        /// no bounds.
        /// </summary>
        [DisplayName("Интервал за праща (час)")]
        [Description("Времеви интервал между праза на информацията към устройството. Интервалите могат да бъдат оразмерени в зависимост от зададения интервал включено в едно денонощие")]
        public int SendDataInterval { get; set; }

        [DisplayName("Интервал за взимане (час)")]
        [Description("Времеви интервал между получаването на информацията от устройството. Интервалите могат да бъдат оразмерени в зависимост от зададения интервал включено в едно денонощие")]
        public int GetDataInterval { get; set; }

        /// <summary>
        /// Edited through PropertyEditor. It starts as the zero value of SymbolFilterTypes.
        /// </summary>
        [DisplayName("Филтър")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public SymbolFilterTypes SymbolFilterType { get; set; }

        /// <summary>
        /// The initializer writes the field directly, bypassing the setter, so the starting Stopped
        /// state raises no ServerActiveStateChanged event.
        /// </summary>
        private ServerActiveState serverActiveState = ServerActiveState.Stopped;
        [DisplayName("Състояние")]
        [Description("")]
        public ServerActiveState ServerActiveState
        {
            // Reading has no side effects, unlike writing.
            get { return serverActiveState; }
            // Every assignment raises ServerActiveStateChanged, even when the value does not
            // change. Handlers get null EventArgs.
            set
            {
                // The field is stored before the event fires, so handlers that read
                // ServerActiveState already see the new value.
                serverActiveState = value;
                // A handler that writes ServerActiveState again re-enters this setter and fires
                // the event once more.
                InvokeServerActiveStateChanged(null);
            }
        }
        /// <summary>
        /// A plain string with no change event, unlike ServerMessage.
        /// </summary>
        public string ServerDescription { get; set; }

        /// <summary>
        /// Starts as null, so a read before the first StartWorking call gives null, not an empty
        /// string.
        /// </summary>
        private string _serverMessage;
        public string ServerMessage
        {
            // Returns whatever was last assigned, which may be null.
            get { return _serverMessage; }
            // Every assignment raises ServerMessageChanged, including an assignment of the same
            // text. StartWorking sets "" on each start, which raises the event.
            set
            {
                // Stored first, so handlers read the new text.
                _serverMessage = value;
                // Uses the public invoker, the same one outside code can call to raise the event
                // without changing the text.
                InvokeServerMessageChanged(null);
            }
        }

        /// <summary>
        /// Edited through PropertyEditor. It starts as the zero value of GoodIDFields.
        /// </summary>
        [DisplayName("Поле за съотв. на артикул")]
        [Description("Поле в програмата което ще отговаря на данни за артикул")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public GoodIDFields GoodsIDField { get; set; }

        /// <summary>
        /// A second GoodIDFields value with no attributes, so a grid shows it under its property
        /// name. It is independent of GoodsIDField.
        /// </summary>
        public GoodIDFields GoodsIDField1 { get; set; }

        /// <summary>
        /// PartnerIDField and KIDField each start as the zero value of their enum until set.
        /// </summary>
        [DisplayName("Поле за съотв. контрагент")]
        [Description("Поле в програмата което ще отговаря на данни за контрагент")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public PartnerIDFields PartnerIDField { get; set; }

        [DisplayName("Поле за съотв. ПОС")]
        [Description("Поле в програмата което ще отговаря на данни за касов апарат")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public KIDFields KIDField { get; set; }

        /// <summary>
        /// Starts as the zero value of GoodsUnits.
        /// </summary>
        [DisplayName("Мерна единица")]
        [Description("")]
        [Editor(typeof(JalreTia.PropertyGridExt.PropertyEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [VisibleAttribute(true, false, false)]
        public GoodsUnits MeasureUnit { get; set; }

        /// <summary>
        /// A single group string, separate from GoodsGroupList. It does not feed GoodsGroupsIDList.
        /// </summary>
        [DisplayName("Група артикули")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string GoodsGroup { get; set; }

        /// <summary>
        /// Backing field read by GoodsGroupsIDList to pick between the selected-groups query and
        /// the all-groups query.
        /// </summary>
        private string goodsGroupList;
        [DisplayName("Групи стоки")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string GoodsGroupList
        {
            // Returns the raw text as stored.
            get { return goodsGroupList; }
            // The setter stores the text only. It does not update GoodsGroupCodes, which the query
            // actually uses.
            set
            {
                // Any non-empty value, even a single space, sends GoodsGroupsIDList into the
                // selected-groups branch.
                goodsGroupList = value;
            }
        }

        /// <summary>
        /// A list of quoted SQL codes, each ending with a comma. It is read only by
        /// GoodsGroupsIDList.
        /// </summary>
        public string GoodsGroupCodes;

        /// <summary>
        /// Builds a comma-wrapped list of goods group IDs, such as ",4,7,". Every ID has a comma on
        /// both sides, so a search for ",7," cannot match 17. The result is never empty: any
        /// failure, including a database error, gives ",0,".
        /// </summary>
        public string GoodsGroupsIDList
        {
            // Every read runs a new database query and nothing is cached, so read it once into a
            // local when it is needed several times.
            get
            {
                // The try covers the whole getter, including a null GlobalData.WHPro or dbApp, so
                // none of these failures reach the caller.
                try
                {
                    // The leading comma starts the wrapping that keeps every ID between two
                    // commas.
                    string lst = ",";
                    // Stays null if the query method returns null, which the checks below treat as
                    // no rows.
                    DataSet ds = null;
                    // The branch is chosen by goodsGroupList, but the query reads GoodsGroupCodes.
                    // The two have to be set together, or a filled list runs the query with
                    // whatever codes were left from before.
                    if (!String.IsNullOrEmpty(goodsGroupList))
                    {
                        // GoodsGroupCodes goes in just ahead of the closing '0', so it must be
                        // quoted codes each followed by a comma. For example, "'001','002'," gives
                        // IN ('001','002','0'). When it is null or empty, only code '0' is asked
                        // for.
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                            "SELECT ID, Name FROM goodsgroups WHERE Code IN (" + GoodsGroupCodes + "'0')", "goodsgrpoups");

                        // Only a null DataSet is checked. A DataSet with no tables throws on
                        // Tables[0], and the catch below turns that into ",0,".
                        if (ds != null)
                            foreach (DataRow r in ds.Tables[0].Rows)
                            {
                                // Groups whose name contains "@" are left out of an explicit
                                // selection. They are still included in the all-groups branch
                                // below.
                                if (!r["Name"].ToString().Contains("@"))
                                    lst += r["ID"].ToString() + ",";
                            }
                    }
                    else
                    {
                        // With no selection the list starts with -1 and then holds every group ID.
                        // Callers can tell "all groups" apart from a real selection by the -1. For
                        // example, groups 4 and 7 give ",-1,4,7,".
                        lst = ",-1,";
                        // The all-groups query has no filter, so it lists groups whose names
                        // contain "@" as well.
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                            "SELECT ID, Name FROM goodsgroups", "goodsgrpoups");

                        // With a null DataSet the list stays ",-1,", which still marks all groups.
                        if (ds != null)
                            foreach (DataRow r in ds.Tables[0].Rows)
                            {
                                // Each ID is followed by a comma, so the list keeps ending with
                                // one.
                                lst += r["ID"].ToString() + ",";
                            }
                    }

                    // No matching rows leaves just the leading comma. It becomes ",0," so the
                    // result always holds at least one ID.
                    if (lst == ",") lst = ",0,";
                    // A typical result is ",4,7," for a selection, or ",-1,4,7," when nothing is
                    // selected.
                    return lst;
                }
                catch (Exception)
                {
                    // Any exception discards the partial list as well, so a failure in the middle
                    // of the loop also gives ",0,".
                    return ",0,";
                }
            }
        }

        /// <summary>
        /// Backing field read by PartnersGroupsIDList. A null or empty value means all partner
        /// groups.
        /// </summary>
        private string partnersGroupList;
        /// <summary>
        /// A ';'-separated list of group names, passed through unchanged by the setter.
        /// </summary>
        [DisplayName("Групи контрагенти")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string PartnersGroupsList
        {
            get { return partnersGroupList; }
            // Stores the text only. The ID list is resolved when PartnersGroupsIDList is read, not
            // here.
            set
            {
                partnersGroupList = value;
            }
        }

        /// <summary>
        /// Backing field read by ObjectsGroupsIDList. A null or empty value selects all object
        /// groups.
        /// </summary>
        private string objectsGroupList;
        /// <summary>
        /// Holds ';'-separated object group names, in the same format as PartnersGroupsList.
        /// </summary>
        [DisplayName("Групи обекти")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string ObjectsGroupsList
        {
            // Returns the stored names as they are.
            get { return objectsGroupList; }
            // No parsing happens on write. Names are resolved only when ObjectsGroupsIDList is
            // read.
            set
            {
                objectsGroupList = value;
            }
        }

        /// <summary>
        /// Builds the same comma-wrapped ID list as GoodsGroupsIDList, but for partner groups taken
        /// by name from PartnersGroupsList. The list has no outer try, so a failed query in the
        /// all-groups branch reaches the caller.
        /// </summary>
        public string PartnersGroupsIDList
        {
            // Runs two queries for each name on every read, so long name lists cost many round
            // trips. Nothing is cached between reads.
            get
            {
                // The opening comma of the comma-wrapped result.
                string lst = ",";
                // Reused for each name in the loop and reassigned on every pass.
                DataSet ds = null;
                // Only null and "" count as no selection. A value of only ";" goes into the name
                // loop.
                if (!String.IsNullOrEmpty(partnersGroupList))
                {
                    // Names are separated by ';'. Each name is handled on its own, so one bad name
                    // only drops its own IDs. The same ID can appear more than once if two names
                    // reach the same groups.
                    foreach (string str in partnersGroupList.Split(';'))
                    {
                        // The try sits inside the loop, so a failure for one name leaves the IDs
                        // already added from earlier names in place.
                        try
                        {
                            // Single quotes are doubled so that a name such as O'Neil stays inside
                            // the SQL string literal.
                            string name = str.Replace("'", "''");
                            // Finds the three-character code of the named group, which is treated
                            // as the root of a code tree. When no such group exists, ob is null,
                            // the ToString below throws, the catch swallows it, and that name adds
                            // nothing.
                            object ob = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Code FROM partnersgroups WHERE Name = '" + name + "' AND LEN(Code) = 3");
                            // Takes the root and every group whose code starts with it, plus any
                            // group with exactly that name. For example, root "010" matches "010"
                            // and "010001".
                            ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                                "SELECT ID FROM partnersgroups WHERE Code LIKE  '" + ob.ToString().Replace("'", "''") + "%' OR Name = '" + name + "'",
                                "partnersgroups");
                            // Rows are appended in the order the query returns them. No sorting
                            // and no removal of duplicates take place.
                            if (ds != null)
                                foreach (DataRow r in ds.Tables[0].Rows)
                                    lst += r["ID"].ToString() + ",";
                        }
                        catch (Exception)
                        { }
                    }
                }
                else
                {
                    // With no names given, the list is -1 followed by every partner group ID, the
                    // same "all" marker that GoodsGroupsIDList uses.
                    lst = ",-1,";
                    // This query is outside any try, so a database failure here reaches the caller
                    // as an exception.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                        "SELECT ID FROM partnersgroups", "partnersgroups");
                    // A null DataSet leaves ",-1,", which still signals all groups.
                    if (ds != null)
                        foreach (DataRow r in ds.Tables[0].Rows)
                            lst += r["ID"].ToString() + ",";
                }
                // An empty result is turned into ",0,", so callers never receive a bare ",".
                if (lst == ",")
                    lst = ",0,";

                // Examples: names resolving to IDs 3 and 9 give ",3,9,". No names at all with
                // groups 3 and 9 give ",-1,3,9,".
                return lst;
            }
        }

        /// <summary>
        /// Same algorithm as PartnersGroupsIDList, applied to objectsgroups and ObjectsGroupsList:
        /// names separated by ';', three-character root codes, a prefix match, and -1 meaning all
        /// groups.
        /// </summary>
        public string ObjectsGroupsIDList
        {
            // Each read repeats the lookups. Nothing is cached.
            get
            {
                // Opening comma of the wrapped list.
                string lst = ",";
                // Overwritten for each name handled by the loop.
                DataSet ds = null;
                // Only null or "" selects the all-groups branch.
                if (!String.IsNullOrEmpty(objectsGroupList))
                {
                    // Split does not trim, so "A; B" looks up " B" with a leading space. An empty
                    // piece, as from a trailing ';', is looked up as an empty name and normally
                    // adds nothing.
                    foreach (string str in objectsGroupList.Split(';'))
                    {
                        try
                        {
                            // Quotes are doubled so the name stays a single SQL literal.
                            string name = str.Replace("'", "''");
                            // A missing group gives null here. The ToString that follows then
                            // throws inside the try, so that name is skipped without notice.
                            object ob = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Code FROM objectsgroups WHERE Name = '" + name + "' AND LEN(Code) = 3");
                            // Prefix match on the root code plus an exact name match, in the same
                            // way as the partner-group query.
                            ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                                "SELECT ID FROM objectsgroups WHERE Code LIKE  '" + ob.ToString().Replace("'", "''") + "%' OR Name = '" + name + "'",
                                "objectsgroups");
                            // IDs are appended in query order, and a group reached through two
                            // names appears twice.
                            if (ds != null)
                                foreach (DataRow r in ds.Tables[0].Rows)
                                    lst += r["ID"].ToString() + ",";
                        }
                        catch (Exception)
                        { }
                    }
                }
                else
                {
                    // -1 marks the unfiltered case, followed by every object group ID.
                    lst = ",-1,";
                    // Outside any try, so an error here propagates to whoever read the property.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                        "SELECT ID FROM objectsgroups", "objectsgroups");
                    // Each ID gets a trailing comma, which keeps the wrapping intact.
                    if (ds != null)
                        foreach (DataRow r in ds.Tables[0].Rows)
                            lst += r["ID"].ToString() + ",";
                }
                // This keeps the rule that the result holds at least one ID between commas.
                if (lst == ",")
                    lst = ",0,";
                // An all-failed selection gives ",0,", the same fallback value as the other two
                // lists.
                return lst;
            }
        }

        /// <summary>
        /// A plain string, separate from the DocumentTypes list. Nothing here keeps the two
        /// consistent.
        /// </summary>
        [DisplayName("Документи")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string DocumentTypesList { get; set; }

        /// <summary>
        /// StartDate and EndDate start at DateTime.MinValue. No check makes StartDate come before
        /// EndDate.
        /// </summary>
        [DisplayName("От дата")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public DateTime StartDate { get; set; }

        [DisplayName("До дата")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public DateTime EndDate { get; set; }

        /// <summary>
        /// HTTPAddress is text, while HTTPPort below is an int that starts at 0.
        /// </summary>
        [DisplayName("IP Адрес URL")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string HTTPAddress { get; set; }

        [DisplayName("IP Порт")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int HTTPPort { get; set; }

        /// <summary>
        /// Starts at 0. No rounding is applied in this class.
        /// </summary>
        [DisplayName("Десетични знаци за данни")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public int DecimalPlaces { get; set; }

        /// <summary>
        /// UserLogin and UserPassword are hidden plain strings. This class does nothing with them
        /// beyond storing them.
        /// </summary>
        [DisplayName("Потр. име")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string UserLogin { get; set; }

        [DisplayName("Парола")]
        [Description("")]
        [VisibleAttribute(false, false, false)]
        public string UserPassword { get; set; }

        /// <summary>
        /// Password0 to Password9 are ten independent string slots, each with its own switch
        /// property further down.
        /// </summary>
        [DisplayName("Парола0")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Password0 { get; set; }

        [DisplayName("Парола1")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Password1 { get; set; }

        [DisplayName("Парола2")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Password2 { get; set; }

        [DisplayName("Парола3")]
        [Description("")]
        [VisibleAttribute(true, false, false)]

        public string Password3 { get; set; }
        [DisplayName("Парола4")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Password4 { get; set; }

        [DisplayName("Парола5")]
        [Description("")]
        [VisibleAttribute(true, false, false)]

        public string Password5 { get; set; }
        [DisplayName("Парола6")]
        [Description("")]
        [VisibleAttribute(true, false, false)]

        public string Password6 { get; set; }
        [DisplayName("Парола7")]
        [Description("")]
        [VisibleAttribute(true, false, false)]

        public string Password7 { get; set; }
        [DisplayName("Парола8")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string Password8 { get; set; }
        [DisplayName("Парола9")]
        [Description("")]
        [VisibleAttribute(true, false, false)]

        public string Password9 { get; set; }

        /// <summary>
        /// FTPServerAddress and FTPServerPort are both strings, so the port is not parsed as a
        /// number here.
        /// </summary>
        [DisplayName("FTP сървър")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string FTPServerAddress { get; set; }

        [DisplayName("FTP порт")]
        [Description("")]
        [VisibleAttribute(true, false, false)]
        public string FTPServerPort { get; set; }

        /// <summary>
        /// _MifareAuthorizationKey and _MifareBlockNumber are the switches for the two Mifare
        /// settings at the top of the class.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за опция MifareAuthorizationKey")]
        [VisibleAttribute(true, false, false)]
        public bool _MifareAuthorizationKey { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция MifareBlockNumber")]
        [VisibleAttribute(true, false, false)]
        public bool _MifareBlockNumber { get; set; }


        /// <summary>
        /// _StringOption0 to _StringOption9 pair with StringOption0 to StringOption9 by name. Each
        /// starts false.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за опция 0")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption0 { get; set; }

        [DisplayName("Активно")]
        [Description("Слушател за опция 1")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption1 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 2")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption2 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 3")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption3 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 4")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption4 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 5")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption5 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 6")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption6 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 7")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption7 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 8")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption8 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 9")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption9 { get; set; }
        /// <summary>
        /// _StringOption00 to _StringOption09 pair with the second set of string slots. Their
        /// descriptions reuse the option numbers 0 to 9, so go by the property name.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за опция 0")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption00 { get; set; }

        [DisplayName("Активно")]
        [Description("Слушател за опция 1")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption01 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 2")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption02 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 3")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption03 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 4")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption04 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 5")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption05 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 6")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption06 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 7")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption07 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 8")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption08 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 9")]
        [VisibleAttribute(true, false, false)]
        public bool _StringOption09 { get; set; }
        /// <summary>
        /// _BoolOption0 to _BoolOption9 pair with BoolOption0 to BoolOption9. They start false like
        /// the options themselves.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за опция 0")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption0 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 1")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption1 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 2")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption2 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 3")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption3 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 4")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption4 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 5")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption5 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 6")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption6 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 7")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption7 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 8")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption8 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за опция 9")]
        [VisibleAttribute(true, false, false)]
        public bool _BoolOption9 { get; set; }
        /// <summary>
        /// _OptionList, _OptionList1 and _OptionList2 are switches for the three option list
        /// strings.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за OptionList")]
        [VisibleAttribute(true, false, false)]
        public bool _OptionList { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за OptionList1")]
        [VisibleAttribute(true, false, false)]
        public bool _OptionList1 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за OptionList2")]
        [VisibleAttribute(true, false, false)]
        public bool _OptionList2 { get; set; }
        /// <summary>
        /// It does not follow the underscore-plus-name pattern, so it cannot be matched to a
        /// setting by name. The switch for DocumentTypesList is _DocumentTypesList further down.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за визуализация на видовете документи")]
        [VisibleAttribute(true, false, false)]
        public bool HideDocumentTypes { get; set; }
        /// <summary>
        /// _SelectedFile and _IDString are switches that start false. Nothing in this class reads
        /// them.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за SelectedFile")]
        [VisibleAttribute(true, false, false)]
        public bool _SelectedFile { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за IDString")]
        [VisibleAttribute(true, false, false)]
        public bool _IDString { get; set; }
        /// <summary>
        /// Switch for ObjectsGroupsList. ObjectsGroupsIDList does not consult it and queries even
        /// when it is false.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за ObjectsGroupsList")]
        [VisibleAttribute(true, false, false)]
        public bool _ObjectsGroupsList { get; set; }
        /// <summary>
        /// _MailTo, _MailFrom and the _Option switches that follow are plain flags, paired by name
        /// with the settings above.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за MailTo")]
        [VisibleAttribute(true, false, false)]
        public bool _MailTo { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за MailFrom")]
        [VisibleAttribute(true, false, false)]
        public bool _MailFrom { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Option3")]
        [VisibleAttribute(true, false, false)]
        public bool _Option3 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Option2")]
        [VisibleAttribute(true, false, false)]
        public bool _Option2 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Option1")]
        [VisibleAttribute(true, false, false)]
        public bool _Option1 { get; set; }
        /// <summary>
        /// _ServerPartner, _ReplacementString and _ReplacingString start false and are not read in
        /// this class.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за ServerPartner")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerPartner { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ReplacementString")]
        [VisibleAttribute(true, false, false)]
        public bool _ReplacementString { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ReplacingString")]
        [VisibleAttribute(true, false, false)]
        public bool _ReplacingString { get; set; }
        /// <summary>
        /// Named after the hidden single FileType, not after the FileTypes list that the grid
        /// shows.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за FileType")]
        [VisibleAttribute(true, false, false)]
        public bool _FileType { get; set; }
        /// <summary>
        /// Named after the hidden single DocumentType rather than the DocumentTypes list.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за DocumentType")]
        [VisibleAttribute(true, false, false)]
        public bool _DocumentType { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Usability")]
        [VisibleAttribute(true, false, false)]
        public bool _Usability { get; set; }
        /// <summary>
        /// _DriverID and _Driver carry VisibleAttribute(false, false, false), unlike most switches,
        /// which pass true first.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за DriverID")]
        [VisibleAttribute(false, false, false)]
        public bool _DriverID { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Driver")]
        [VisibleAttribute(false, false, false)]
        public bool _Driver { get; set; }
        /// <summary>
        /// _AlternativeUnload, _UsePricesWithVAT and _MIPrice are independent flags. Setting them
        /// does not change the matching settings.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за AlternativeUnload")]
        [VisibleAttribute(true, false, false)]
        public bool _AlternativeUnload { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UsePricesWithVAT")]
        [VisibleAttribute(false, false, false)]
        public bool _UsePricesWithVAT { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за MIPrice")]
        [VisibleAttribute(false, false, false)]
        public bool _MIPrice { get; set; }
		/// <summary>
		/// _ImageFolder and _TextFolder match the two folder settings, which are also declared with
		/// VisibleAttribute(false, false, false).
		/// </summary>
		[DisplayName("Активно")]
        [Description("Слушател за ImageFolder")]
        [VisibleAttribute(false, false, false)]
        public bool _ImageFolder { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за TextFolder")]
        [VisibleAttribute(false, false, false)]
        public bool _TextFolder { get; set; }
        /// <summary>
        /// _LastUpdateTime and the switches that follow start false, because no initializer or
        /// constructor sets them.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за LastUpdateTime")]
        [VisibleAttribute(true, false, false)]
        public bool _LastUpdateTime { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ServerObject")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerObject { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ServerObject1")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerObject1 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UseInternalID")]
        [VisibleAttribute(true, false, false)]
        public bool _UseInternalID { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ServerEncoding")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerEncoding { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UsePredictorKey")]
        [VisibleAttribute(true, false, false)]
        public bool _UsePredictorKey { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за PredictorKey")]
        [VisibleAttribute(true, false, false)]
        public bool _PredictorKey { get; set; }
        /// <summary>
        /// _TerminatorKeyCount and _PredictorKeyCount are switches only. The counts keep their
        /// values whether these are on or off.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за TerminatorKeyCount")]
        [VisibleAttribute(true, false, false)]
        public bool _TerminatorKeyCount { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за PredictorKeyCount")]
        [VisibleAttribute(true, false, false)]
        public bool _PredictorKeyCount { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за StringStartIndex")]
        [VisibleAttribute(true, false, false)]
        public bool _StringStartIndex { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за StringLengthOut")]
        [VisibleAttribute(true, false, false)]
        public bool _StringLengthOut { get; set; }
        /// <summary>
        /// A switch for ServerName. StartWorking and StopWorking use ServerName for script names
        /// regardless of this flag.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за ServerName")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerName { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ServerId")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerId { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ServerType")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerType { get; set; }
        /// <summary>
        /// _Interface through _StopBit pair with the connection settings. They do not check or
        /// change those values.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за Interface")]
        [VisibleAttribute(true, false, false)]
        public bool _Interface { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за PortNumber")]
        [VisibleAttribute(true, false, false)]
        public bool _PortNumber { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за BaudRate")]
        [VisibleAttribute(true, false, false)]
        public bool _BaudRate { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за DataBits")]
        [VisibleAttribute(true, false, false)]
        public bool _DataBits { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Parity")]
        [VisibleAttribute(true, false, false)]
        public bool _Parity { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за StopBit")]
        [VisibleAttribute(true, false, false)]
        public bool _StopBit { get; set; }
        /// <summary>
        /// _Enabled and _Started are switches. StopWorking changes Started itself, never this flag.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за Enabled")]
        [VisibleAttribute(true, false, false)]
        public bool _Enabled { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Started")]
        [VisibleAttribute(true, false, false)]
        public bool _Started { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за AutoStart")]
        [VisibleAttribute(true, false, false)]
        public bool _AutoStart { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за IPAddress")]
        [VisibleAttribute(true, false, false)]
        public bool _IPAddress { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за IPPort")]
        [VisibleAttribute(true, false, false)]
        public bool _IPPort { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за MACAddress")]
        [VisibleAttribute(true, false, false)]
        public bool _MACAddress { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за RequestInterval")]
        [VisibleAttribute(true, false, false)]
        public bool _RequestInterval { get; set; }
        /// <summary>
        /// _Permission and _Clients start false and are not read here.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за Permission")]
        [VisibleAttribute(true, false, false)]
        public bool _Permission { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Clients")]
        [VisibleAttribute(true, false, false)]
        public bool _Clients { get; set; }
        /// <summary>
        /// A switch for SupportedInterfaces. The constructor fills that list regardless of it.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за SupportedInterfaces")]
        [VisibleAttribute(true, false, false)]
        public bool _SupportedInterfaces { get; set; }
        /// <summary>
        /// _MultiDevice through _UseExtraSymbols pair with hidden settings, yet they themselves
        /// pass true as the first VisibleAttribute argument.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за MultiDevice")]
        [VisibleAttribute(true, false, false)]
        public bool _MultiDevice { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UsePrefixes")]
        [VisibleAttribute(true, false, false)]
        public bool _UsePrefixes { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UseSuffixes")]
        [VisibleAttribute(true, false, false)]
        public bool _UseSuffixes { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UseTerminatorKey")]
        [VisibleAttribute(true, false, false)]
        public bool _UseTerminatorKey { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Prefix")]
        [VisibleAttribute(true, false, false)]
        public bool _Prefix { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Suffix")]
        [VisibleAttribute(true, false, false)]
        public bool _Suffix { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за TerminatorKey")]
        [VisibleAttribute(true, false, false)]
        public bool _TerminatorKey { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UseExtraSymbols")]
        [VisibleAttribute(true, false, false)]
        public bool _UseExtraSymbols { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UseEnter")]
        [VisibleAttribute(true, false, false)]
        public bool _UseEnter { get; set; }
        /// <summary>
        /// _ExchangeFolderInbox through _DatabasePath switch the exchange and database settings by
        /// name.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за ExchangeFolderInbox")]
        [VisibleAttribute(true, false, false)]
        public bool _ExchangeFolderInbox { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ExchangeFolderOutbox")]
        [VisibleAttribute(true, false, false)]
        public bool _ExchangeFolderOutbox { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ExchangeFileIn")]
        [VisibleAttribute(true, false, false)]
        public bool _ExchangeFileIn { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ExchangeFileOut")]
        [VisibleAttribute(true, false, false)]
        public bool _ExchangeFileOut { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за DatabasePath")]
        [VisibleAttribute(true, false, false)]
        public bool _DatabasePath { get; set; }
        /// <summary>
        /// The three global exchange switches use VisibleAttribute(false, false, false), while
        /// their settings have no VisibleAttribute at all.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за GlobalExchangeFolder")]
        [VisibleAttribute(false, false, false)]
        public bool _GlobalExchangeFolder { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за GlobalExchangeFolderIn")]
        [VisibleAttribute(false, false, false)]
        public bool _GlobalExchangeFolderIn { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за GlobalExchangeFolderOut")]
        [VisibleAttribute(false, false, false)]
        public bool _GlobalExchangeFolderOut { get; set; }
        /// <summary>
        /// _StartTime and the scheduling switches that follow are paired by name. This class
        /// schedules nothing from them.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за StartTime")]
        [VisibleAttribute(true, false, false)]
        public bool _StartTime { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за StartTypeSendData")]
        [VisibleAttribute(true, false, false)]
        public bool _StartTypeSendData { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за StartTypeGetData")]
        [VisibleAttribute(true, false, false)]
        public bool _StartTypeGetData { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за TimeToSendData")]
        [VisibleAttribute(true, false, false)]
        public bool _TimeToSendData { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за TimeToGetData")]
        [VisibleAttribute(true, false, false)]
        public bool _TimeToGetData { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за OnlyTimeToSendData")]
        [VisibleAttribute(true, false, false)]
        public bool _OnlyTimeToSendData { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за OnlyTimeToGetData")]
        [VisibleAttribute(true, false, false)]
        public bool _OnlyTimeToGetData { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за SendDataInterval")]
        [VisibleAttribute(true, false, false)]
        public bool _SendDataInterval { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за GetDataInterval")]
        [VisibleAttribute(true, false, false)]
        public bool _GetDataInterval { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за SymbolFilterType")]
        [VisibleAttribute(true, false, false)]
        public bool _SymbolFilterType { get; set; }
        /// <summary>
        /// A switch for ServerActiveState. The state setter raises its event whatever this flag
        /// holds.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за ServerActiveState")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerActiveState { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ServerDescription")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerDescription { get; set; }
        /// <summary>
        /// A switch for ServerMessage. Writes to ServerMessage raise ServerMessageChanged whether
        /// or not it is set.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за ServerMessage")]
        [VisibleAttribute(true, false, false)]
        public bool _ServerMessage { get; set; }
        /// <summary>
        /// _GoodsIDField and _GoodsIDField1 are separate switches, like the two fields they are
        /// named after.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за GoodsIDField")]
        [VisibleAttribute(true, false, false)]
        public bool _GoodsIDField { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за GoodsIDField1")]
        [VisibleAttribute(true, false, false)]
        public bool _GoodsIDField1 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за PartnerIDField")]
        [VisibleAttribute(true, false, false)]
        public bool _PartnerIDField { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за KIDField")]
        [VisibleAttribute(true, false, false)]
        public bool _KIDField { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за MeasureUnit")]
        [VisibleAttribute(true, false, false)]
        public bool _MeasureUnit { get; set; }
        /// <summary>
        /// _GoodsGroup belongs to the single GoodsGroup string, not to GoodsGroupList, whose switch
        /// is _GoodsGroupList below.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за GoodsGroup")]
        [VisibleAttribute(true, false, false)]
        public bool _GoodsGroup { get; set; }
        /// <summary>
        /// _StartDate and _EndDate switch the date range settings and start false.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за StartDate")]
        [VisibleAttribute(true, false, false)]
        public bool _StartDate { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за EndDate")]
        [VisibleAttribute(true, false, false)]
        public bool _EndDate { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за FTPServerAddress")]
        [VisibleAttribute(true, false, false)]
        public bool _FTPServerAddress { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за FTPServerPort")]
        [VisibleAttribute(true, false, false)]
        public bool _FTPServerPort { get; set; }
        /// <summary>
        /// _UserLogin and _UserPassword pass true first in VisibleAttribute, unlike the settings
        /// they name.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за UserLogin")]
        [VisibleAttribute(true, false, false)]
        public bool _UserLogin { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за UserPassword")]
        [VisibleAttribute(true, false, false)]
        public bool _UserPassword { get; set; }
        /// <summary>
        /// _Password0 to _Password9 pair with the ten password slots by number.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за Password0")]
        [VisibleAttribute(true, false, false)]
        public bool _Password0 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password1")]
        [VisibleAttribute(true, false, false)]
        public bool _Password1 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password2")]
        [VisibleAttribute(true, false, false)]
        public bool _Password2 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password3")]
        [VisibleAttribute(true, false, false)]
        public bool _Password3 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password4")]
        [VisibleAttribute(true, false, false)]
        public bool _Password4 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password5")]
        [VisibleAttribute(true, false, false)]
        public bool _Password5 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password6")]
        [VisibleAttribute(true, false, false)]
        public bool _Password6 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password7")]
        [VisibleAttribute(true, false, false)]
        public bool _Password7 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password8")]
        [VisibleAttribute(true, false, false)]
        public bool _Password8 { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Password9")]
        [VisibleAttribute(true, false, false)]
        public bool _Password9 { get; set; }
        /// <summary>
        /// _GoodsGroupList, _PartnersGroupsList and _ObjectsGroupsList are not consulted by the
        /// ID-list properties, which build their lists on every read regardless.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за GoodsGroupList")]
        [VisibleAttribute(true, false, false)]
        public bool _GoodsGroupList { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за PartnersGroupsList")]
        [VisibleAttribute(true, false, false)]
        public bool _PartnersGroupsList { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за DocumentTypesList")]
        [VisibleAttribute(true, false, false)]
        public bool _DocumentTypesList { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за HTTPAddress")]
        [VisibleAttribute(true, false, false)]
        public bool _HTTPAddress { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за HTTPPort")]
        [VisibleAttribute(true, false, false)]
        public bool _HTTPPort { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за DecimalPlaces")]
        [VisibleAttribute(true, false, false)]
        public bool _DecimalPlaces { get; set; }
        /// <summary>
        /// This switch and those that follow share the same attribute pattern, and the last four
        /// pass false first in VisibleAttribute.
        /// </summary>
        [DisplayName("Активно")]
        [Description("Слушател за UseDriver")]
        [VisibleAttribute(true, false, false)]
        public bool _UseDriver { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за ECRSerialNumber")]
        [VisibleAttribute(true, false, false)]
        public bool _ECRSerialNumber { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Liter")]
        [VisibleAttribute(false, false, false)]
        public bool _Liter { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Partner")]
        [VisibleAttribute(false, false, false)]
        public bool _Partner { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за Object")]
        [VisibleAttribute(false, false, false)]
        public bool _Object { get; set; }
        [DisplayName("Активно")]
        [Description("Слушател за RecordId")]
        [VisibleAttribute(false, false, false)]
        public bool _RecordId { get; set; }
        #endregion

        /// <summary>
        /// Created and wired by the constructor. Replacing it leaves the new worker without the
        /// DoWork, ProgressChanged and RunWorkerCompleted handlers.
        /// </summary>
        public BackgroundWorkerEx Worker;




        /// <summary>
        /// LastMessage and LastErrorMessage below are plain strings that nothing in this class
        /// assigns, so they stay null until a subclass or caller sets them.
        /// </summary>
        [VisibleAttribute(false, false, false)]
        public string LastMessage { get; set; }

        [VisibleAttribute(false, false, false)]
        public string LastErrorMessage { get; set; }

        /// <summary>
        /// Handlers on these events get null EventArgs from the setters and from StartScript, so
        /// they must not read the args.
        /// </summary>
        public event Handle ServerStopped;
        /// <summary>
        /// StopWorking does not call this, so ServerStopped fires only when some caller invokes
        /// this method.
        /// </summary>
        public void InvokeServerStopped(EventArgs args)
        {
            // With no subscribers nothing happens, and no exception is raised.
            if (ServerStopped != null)
                ServerStopped(this, args);
        }
        /// <summary>
        /// Raised by every write to ServerActiveState, including the writes StartWorking,
        /// StopWorking and StartScript make.
        /// </summary>
        public event Handle ServerActiveStateChanged;
        /// <summary>
        /// Private: the change event is raised only through the ServerActiveState setter, so every
        /// state write notifies listeners.
        /// </summary>
        private void InvokeServerActiveStateChanged(EventArgs args)
        {
            // Handlers run synchronously on the thread that wrote the state, before the setter
            // returns.
            if (ServerActiveStateChanged != null)
                ServerActiveStateChanged(this, args);
        }
        /// <summary>
        /// Raised by every write to ServerMessage, or by a direct call to the public invoker below.
        /// </summary>
        public event Handle ServerMessageChanged;
        /// <summary>
        /// Public, unlike the state invoker, so listeners can be told to refresh without the text
        /// changing.
        /// </summary>
        public void InvokeServerMessageChanged(EventArgs args)
        {
            // Handlers run inline, before the ServerMessage setter returns.
            if (ServerMessageChanged != null)
                ServerMessageChanged(this, args);
        }

        /// <summary>
        /// Sets the state to Idle and clears the message before the optional pre-start script runs.
        /// StartScript therefore saves Idle and puts Idle back, and listeners see Idle before the
        /// script starts.
        /// </summary>
        public virtual void StartWorking()
        {
            // This write and the message write below each raise their change event, so listeners
            // get two notifications before any script starts.
            ServerActiveState = ServerActiveState.Idle;
            // Sets an empty string, so after StartWorking the message is never null.
            ServerMessage = "";
            // The script name is relative, so it is looked up in the current working directory.
            // For example, ServerName "Scale1" gives "beforeScale1.cmd". A null ServerName gives
            // "before.cmd".
            String scriptFile = "before" + ServerName + ".cmd";
            // File.Exists returns false on any error, such as an invalid path, instead of
            // throwing. A missing script is therefore skipped without notice.
            if (File.Exists(scriptFile))
            {
                // Blocks until the script exits or is killed, and keeps pumping UI messages while
                // it waits.
                StartScript(scriptFile);
            }
        }
        /// <summary>
        /// Started is cleared first so that other code sees the device as stopping while the
        /// after-script runs. Stopped is set only after the script has finished.
        /// </summary>
        public virtual void StopWorking()
        {
            // A plain auto-property write, so no event tells listeners that Started changed.
            Started = false;

            // The script is looked up as "after" + ServerName + ".cmd" in the current working
            // directory, the counterpart of the before-script.
            String scriptFile = "after" + ServerName + ".cmd";
            // A missing after-script is skipped, and the method goes straight to setting Stopped.
            if (File.Exists(scriptFile))
            {
                // If Process.Start throws here, for example because the file vanished after the
                // check, the exception leaves StopWorking before the Stopped assignment runs.
                StartScript(scriptFile);
            }

            // Set last, so it overrides whatever state StartScript put back. Stopped is always the
            // final state after StopWorking.
            ServerActiveState = ServerActiveState.Stopped;
        }
        /// <summary>
        /// Whether the whole second of scheduled comes after that of fromTime and not after that of toTime. A
        /// plug-in's timer checks each tick's time against the previous tick's, so a late tick skips no second.
        /// </summary>
        protected static bool SecondPassed(DateTime scheduled, DateTime fromTime, DateTime toTime)
        {
            // Cuts scheduled down to its whole second. For example, 12:00:05.700 becomes
            // 12:00:05.000. Ticks ignore DateTimeKind, so all three arguments should use the same
            // kind.
            long s = scheduled.Ticks - scheduled.Ticks % TimeSpan.TicksPerSecond;
            // fromTime is floored the same way. For example, 12:00:05.200 becomes 12:00:05.000.
            long f = fromTime.Ticks - fromTime.Ticks % TimeSpan.TicksPerSecond;
            // toTime is floored the same way. For example, 12:00:06.100 becomes 12:00:06.000.
            long t = toTime.Ticks - toTime.Ticks % TimeSpan.TicksPerSecond;
            // With those values, scheduled 12:00:05.700 gives s equal to f, so false, because that
            // second belonged to the earlier check. Scheduled 12:00:06.300 gives true. When
            // fromTime and toTime fall in the same second, the result is always false.
            return s > f && s <= t;
        }
        /// <summary>
        /// The base class has no log and returns an empty string, never null.
        /// </summary>
        public virtual string ReportLog()
        {
            // Subclasses that keep a log override this method. Callers can append the result
            // without a null check.
            return "";
        }
        /// <summary>
        /// Replaces AttributesList with a new empty list and drops anything already added to it.
        /// Call it before registering attributes, not after.
        /// </summary>
        public virtual void Initialize()
        {
            // Unlike the constructor, this leaves the supported interfaces, defaults and worker as
            // they are and only resets the list.
            AttributesList = new List<PropertyAttributes>();
        }
        /// <summary>
        /// An empty hook in the base class. A subclass override runs only if some caller invokes
        /// Init.
        /// </summary>
        public virtual void Init()
        {
        }
        /// <summary>
        /// An empty hook for device configuration. The base class configures nothing.
        /// </summary>
        public virtual void ConfigServer()
        {
        }
        /// <summary>
        /// The base class has no driver settings dialog and reports success.
        /// </summary>
        [DefaultValue(true)]
        public virtual Boolean OpenDriverSettings()
        {
            // Callers treat true as success, so the base class lets them go on without showing any
            // dialog.
            return true;
        }
        /// <summary>
        /// Defaults that derived devices may override: File is the only supported interface, 9600
        /// bps first, a request interval of 50, a warehouse required, and no license. The worker is
        /// wired here once, so the handlers must not be attached again elsewhere.
        /// </summary>
        public DeviceServer()
        {
            // Created here so that AttributesList is never null, even if Initialize is never
            // called.
            AttributesList = new List<PropertyAttributes>();
            // A new list per instance, so a subclass that adds interfaces to it does not affect
            // other devices.
            SupportedInterfaces = new List<Interfaces>() { Interfaces.File };
            // Only the default is set. BaudRate itself still starts at 0.
            DefaultBaudRate = BaudRates.bps9600;
            // Only the default is set. RequestInterval itself still starts at 0.
            DefaultRequestInterval = 50;
            SetCulture();
            // WarehouseRequired is set here, before any subclass constructor body runs, so a
            // subclass can still override it.
            WarehouseRequired = true;
            // Explicitly false, the same value a bool field would start with anyway.
            LicenseRequired = false;
            // Cancellation support is needed because Worker_DoWork loops until CancellationPending
            // is set. Progress reporting is needed because the loop calls ReportProgress.
            Worker = new BackgroundWorkerEx() { WorkerReportsProgress = true, WorkerSupportsCancellation = true };
            // The handlers are virtual, so each delegate calls the most-derived override. A
            // subclass changes the worker's behavior by overriding, not by rewiring.
            Worker.DoWork += new DoWorkEventHandler(Worker_DoWork);
            // Receives each ReportProgress call from Worker_DoWork.
            Worker.ProgressChanged += new ProgressChangedEventHandler(Worker_ProgressChanged);
            // Runs once per run of the worker, after Worker_DoWork returns.
            Worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(Worker_RunWorkerCompleted);
        }
        /// <summary>
        /// Set to true by the constructor.
        /// </summary>
        public bool WarehouseRequired;
        public void SetCulture()
        {
        }
        /// <summary>
        /// A cancelled run returns at once. Overrides that handle results should check e.Cancelled
        /// first, because Result cannot be read after a cancellation.
        /// </summary>
        public virtual void Worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // The base class does nothing in either case. The check only makes the early return
            // explicit for a cancelled run.
            if (e.Cancelled)
            {
                // Returns without touching e.Result.
                return;
            }
        }
        /// <summary>
        /// Empty in the base class, so the progress reports from the default loop have no effect
        /// unless a subclass overrides this.
        /// </summary>
        public virtual void Worker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
        }
        /// <summary>
        /// Default loop: it does no work and reports progress 1 about every 10 ms until
        /// cancellation is asked for. It ends only through cancellation.
        /// </summary>
        public virtual void Worker_DoWork(object sender, DoWorkEventArgs e)
        {
            // The local copy hides the Worker field and uses the worker that raised the event. If
            // sender is not a BackgroundWorkerEx, the loop has no way to stop.
            BackgroundWorkerEx Worker = sender as BackgroundWorkerEx;
            // The only way out is the cancellation check below. Without a CancelAsync call the run
            // never completes.
            while (true)
            {
                // Cancellation is checked before each sleep, so a cancel request is seen within
                // about one pass of about 10 ms.
                if (Worker != null && Worker.CancellationPending)
                {
                    // Marks the run as cancelled, so Worker_RunWorkerCompleted sees e.Cancelled
                    // set to true.
                    e.Cancel = true;
                    break;
                }
                // Sets the pace of the loop at roughly 100 passes a second.
                Thread.Sleep(10);
                // Pumps messages for the thread that runs this handler.
                System.Windows.Forms.Application.DoEvents();
                // Sends progress 1 on every pass, so the ProgressChanged handler receives about a
                // hundred calls a second for as long as the loop runs.
                if (Worker != null)
                    Worker.ReportProgress(1);
            }
        }
        /// <summary>
        /// Runs a script hidden and waits for it while pumping the UI message loop, so the form
        /// stays responsive. The state is forced to Idle while the script runs. If anything moves
        /// the state away from Idle during the wait, the script is killed and the earlier state is
        /// not restored.
        /// </summary>
        void StartScript(string scriptPath)
        {
            // The state is saved so that it can be put back after a normal exit. The Idle
            // assignment below raises ServerActiveStateChanged.
            ServerActiveState StartState = ServerActiveState;
            // When called from StartWorking, the state is already Idle, so the saved state is Idle
            // as well and the later restore leaves it at Idle.
            ServerActiveState = ServerActiveState.Idle;
            // A new Process object for each script run.
            Process p = new Process();
            // The path is the relative name built by StartWorking or StopWorking, so it resolves
            // against the current working directory.
            p.StartInfo.FileName = scriptPath;
            // Hidden window and no console, so the .cmd does not pop up a window in front of the
            // user.
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            p.StartInfo.CreateNoWindow = true;
            // If Start throws, the state stays Idle and the exception passes up to StartWorking's
            // or StopWorking's caller.
            p.Start();
            // This is a busy poll with no sleep, so it takes CPU for as long as the script runs. A
            // script that never exits keeps this loop going until the state changes.
            while (!p.HasExited)
            {
                // Setting ServerActiveState to anything but Idle, from an event handler run by
                // DoEvents or from elsewhere, is the only way to cut a running script short.
                if (ServerActiveState != ServerActiveState.Idle)
                {
                    // Only the started process is killed.
                    p.Kill();
                    // Returns at once and keeps the new state that cut the wait short. The saved
                    // StartState is dropped.
                    return;
                }
                // Pumping messages lets UI events run inside this wait, including handlers that
                // call back into this object or change its state.
                System.Windows.Forms.Application.DoEvents();
            }
            // Only reached after a normal exit. The state goes back to what it was before the
            // script and raises the change event once more.
            ServerActiveState = StartState;
        }
    }
}
