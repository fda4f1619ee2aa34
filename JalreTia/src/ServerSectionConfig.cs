/*
 * Maps one server's settings and its clients onto sections of an application configuration file.
 * Each property is a typed view of one XML attribute, read and written through the
 * ConfigurationElement indexer under its camel-case key. An attribute missing from the file comes
 * back as its declared DefaultValue; where none is declared, strings read as empty and value types
 * as their zero value, so getters cast without null checks. ServerSectionConfig finds its clients
 * by scanning all loaded sections for ClientConf entries with its ServerId, and takes its running
 * state from the server manager, not the file.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO.Ports;
using System.Windows.Forms;

namespace JalreTia
{
    /// <summary>
    /// One server section of the .config file: every setting that ServerManager.RefreshServerData
    /// copies onto its DeviceServer. The section name is the server id.
    /// </summary>
    public class ServerSectionConfig : ConfigurationSection
    {
        /// <summary>
        /// The key in the attribute and the key in the indexer must be identical; a bool without a
        /// DefaultValue, like this one, reads as false when absent.
        /// </summary>
        [ConfigurationProperty("autoStart")]
        public bool AutoStart { get { return (bool)this["autoStart"]; } set { this["autoStart"] = value; } }

        /// <summary>
        /// The explicit default is 8; no range is enforced here, so any int written to the file is
        /// returned as is.
        /// </summary>
        [ConfigurationProperty("dataBits", DefaultValue = 8)]
        public int DataBits { get { return (int)this["dataBits"]; } set { this["dataBits"] = value; } }

        /// <summary>
        /// Reads as false when the attribute is missing, so a section must say true to read as
        /// enabled.
        /// </summary>
        [ConfigurationProperty("enabled")]
        public bool Enabled { get { return (bool)this["enabled"]; } set { this["enabled"] = value; } }

        /// <summary>
        /// When absent, this reads as the Interfaces member with value 0. In the grid, a property
        /// named Interface is edited by PropertyDialog from the current server's supported
        /// interfaces.
        /// </summary>
        [ConfigurationProperty("interface")]
        public Interfaces Interface { get { return (Interfaces)this["interface"]; } set { this["interface"] = value; } }

        /// <summary>
        /// Free text with no format check; it is empty when unset.
        /// </summary>
        [ConfigurationProperty("iPAddress", DefaultValue = "")]
        public string IPAddress { get { return (string)this["iPAddress"]; } set { this["iPAddress"] = value; } }

        /// <summary>
        /// The port is kept as a string, not a number, so readers must parse it and cope with the
        /// empty default.
        /// </summary>
        [ConfigurationProperty("iPPort", DefaultValue = "")]
        public string IPPort { get { return (string)this["iPPort"]; } set { this["iPPort"] = value; } }

        /// <summary>
        /// Another free-text address, empty by default, with no validation here.
        /// </summary>
        [ConfigurationProperty("mACAddress", DefaultValue = "")]
        public string MACAddress { get { return (string)this["mACAddress"]; } set { this["mACAddress"] = value; } }

        /// <summary>
        /// When absent, this reads as Parity.None, the zero member of System.IO.Ports.Parity.
        /// </summary>
        [ConfigurationProperty("parity")]
        public Parity Parity { get { return (Parity)this["parity"]; } set { this["parity"] = value; } }

        /// <summary>
        /// The display name is separate from ServerId; nothing here requires it to be unique.
        /// </summary>
        [ConfigurationProperty("serverName", DefaultValue = "")]
        public string ServerName { get { return (string)this["serverName"]; } set { this["serverName"] = value; } }

        /// <summary>
        /// Client sections point back to this value through their own serverId, and Started passes
        /// it to the server manager.
        /// </summary>
        [ConfigurationProperty("serverId", DefaultValue = "")]
        public string ServerId { get { return (string)this["serverId"]; } set { this["serverId"] = value; } }

        /// <summary>
        /// The server type is plain text with an empty default; nothing here restricts its values.
        /// </summary>
        [ConfigurationProperty("serverType", DefaultValue = "")]
        public string ServerType { get { return (string)this["serverType"]; } set { this["serverType"] = value; } }

        /// <summary>
        /// StopBits.One is declared explicitly because the type's zero value, StopBits.None, is one
        /// that SerialPort refuses.
        /// </summary>
        [ConfigurationProperty("stopBit", DefaultValue = StopBits.One)]
        public StopBits StopBit { get { return (StopBits)this["stopBit"]; } set { this["stopBit"] = value; } }

        /// <summary>
        /// Without a DefaultValue an absent interval reads as 0, and negative numbers pass through
        /// unchecked.
        /// </summary>
        [ConfigurationProperty("requestInterval")]
        public int RequestInterval { get { return (int)this["requestInterval"]; } set { this["requestInterval"] = value; } }

        /// <summary>
        /// The prefix, suffix and terminator-key flags are read independently, and each is false
        /// when its attribute is missing.
        /// </summary>
        [ConfigurationProperty("usePrefixes")]
        public bool UsePrefixes { get { return (bool)this["usePrefixes"]; } set { this["usePrefixes"] = value; } }

        [ConfigurationProperty("useSuffixes")]
        public bool UseSuffixes { get { return (bool)this["useSuffixes"]; } set { this["useSuffixes"] = value; } }

        [ConfigurationProperty("useTerminatorKey")]
        public bool UseTerminatorKey { get { return (bool)this["useTerminatorKey"]; } set { this["useTerminatorKey"] = value; } }

        /// <summary>
        /// Prefix and Suffix default to empty strings, so adding them to text changes nothing until
        /// the file sets them.
        /// </summary>
        [ConfigurationProperty("prefix", DefaultValue = "")]
        public string Prefix { get { return (string)this["prefix"]; } set { this["prefix"] = value; } }

        [ConfigurationProperty("suffix", DefaultValue = "")]
        public string Suffix { get { return (string)this["suffix"]; } set { this["suffix"] = value; } }

        /// <summary>
        /// Absent, this reads as Keys.None. A Keys property is set in the grid by pressing the key,
        /// so it may include modifier flags.
        /// </summary>
        [ConfigurationProperty("terminatorKey")]
        public Keys TerminatorKey { get { return (Keys)this["terminatorKey"]; } set { this["terminatorKey"] = value; } }

        /// <summary>
        /// This flag and UseEnter both read as false when absent.
        /// </summary>
        [ConfigurationProperty("useExtraSymbols")]
        public bool UseExtraSymbols { get { return (bool)this["useExtraSymbols"]; } set { this["useExtraSymbols"] = value; } }

        [ConfigurationProperty("useEnter")]
        public bool UseEnter { get { return (bool)this["useEnter"]; } set { this["useEnter"] = value; } }

        /// <summary>
        /// A DateTime with no DefaultValue reads as DateTime.MinValue when the attribute is
        /// missing.
        /// </summary>
        [ConfigurationProperty("timeToSendData")]
        public DateTime TimeToSendData { get { return (DateTime)this["timeToSendData"]; } set { this["timeToSendData"] = value; } }

        /// <summary>
        /// Same as TimeToSendData: absent means DateTime.MinValue.
        /// </summary>
        [ConfigurationProperty("timeToGetData")]
        public DateTime TimeToGetData { get { return (DateTime)this["timeToGetData"]; } set { this["timeToGetData"] = value; } }

        /// <summary>
        /// An absent start type reads as the StartTypes member with value 0; the get and send start
        /// types are stored separately.
        /// </summary>
        [ConfigurationProperty("startTypeGetData")]
        public StartTypes StartTypeGetData { get { return (StartTypes)this["startTypeGetData"]; } set { this["startTypeGetData"] = value; } }

        [ConfigurationProperty("startTypeSendData")]
        public StartTypes StartTypeSendData { get { return (StartTypes)this["startTypeSendData"]; } set { this["startTypeSendData"] = value; } }

        /// <summary>
        /// An absent filter type reads as the zero member of SymbolFilterTypes.
        /// </summary>
        [ConfigurationProperty("symbolFilterType")]
        public SymbolFilterTypes SymbolFilterType { get { return (SymbolFilterTypes)this["symbolFilterType"]; } set { this["symbolFilterType"] = value; } }

        /// <summary>
        /// The grid routes this property and the In and Out folders below to DirectoryNameEditor by
        /// name; all three are empty until chosen.
        /// </summary>
        [ConfigurationProperty("globalExchangeFolder", DefaultValue = "")]
        public string GlobalExchangeFolder { get { return (string)this["globalExchangeFolder"]; } set { this["globalExchangeFolder"] = value; } }

        [ConfigurationProperty("globalExchangeFolderIn", DefaultValue = "")]
        public string GlobalExchangeFolderIn { get { return (string)this["globalExchangeFolderIn"]; } set { this["globalExchangeFolderIn"] = value; } }

        [ConfigurationProperty("globalExchangeFolderOut", DefaultValue = "")]
        public string GlobalExchangeFolderOut { get { return (string)this["globalExchangeFolderOut"]; } set { this["globalExchangeFolderOut"] = value; } }

        /// <summary>
        /// The FTP address and port are text, while the FtpClient constructor takes an int port and
        /// a timeout in seconds, so the port must be parsed before use.
        /// </summary>
        [ConfigurationProperty("fTPServerAddress", DefaultValue = "")]
        public string FTPServerAddress { get { return (string)this["fTPServerAddress"]; } set { this["fTPServerAddress"] = value; } }

        [ConfigurationProperty("fTPServerPort", DefaultValue = "")]
        public string FTPServerPort { get { return (string)this["fTPServerPort"]; } set { this["fTPServerPort"] = value; } }

        /// <summary>
        /// The login is a plain string with an empty default.
        /// </summary>
        [ConfigurationProperty("userLogin", DefaultValue = "")]
        public string UserLogin { get { return (string)this["userLogin"]; } set { this["userLogin"] = value; } }

        [ConfigurationProperty("userPassword", DefaultValue = "")]
        public string UserPassword { get { return (string)this["userPassword"]; } set { this["userPassword"] = value; } }

        /// <summary>
        /// Ten numbered slots, Password0 to Password9, each read and written independently and each
        /// empty when unset.
        /// </summary>
        [ConfigurationProperty("password0", DefaultValue = "")]
        public string Password0 { get { return (string)this["password0"]; } set { this["password0"] = value; } }

        [ConfigurationProperty("password1", DefaultValue = "")]
        public string Password1 { get { return (string)this["password1"]; } set { this["password1"] = value; } }

        [ConfigurationProperty("password2", DefaultValue = "")]
        public string Password2 { get { return (string)this["password2"]; } set { this["password2"] = value; } }

        [ConfigurationProperty("password3", DefaultValue = "")]
        public string Password3 { get { return (string)this["password3"]; } set { this["password3"] = value; } }

        [ConfigurationProperty("password4", DefaultValue = "")]
        public string Password4 { get { return (string)this["password4"]; } set { this["password4"] = value; } }

        [ConfigurationProperty("password5", DefaultValue = "")]
        public string Password5 { get { return (string)this["password5"]; } set { this["password5"] = value; } }

        [ConfigurationProperty("password6", DefaultValue = "")]
        public string Password6 { get { return (string)this["password6"]; } set { this["password6"] = value; } }

        [ConfigurationProperty("password7", DefaultValue = "")]
        public string Password7 { get { return (string)this["password7"]; } set { this["password7"] = value; } }

        [ConfigurationProperty("password8", DefaultValue = "")]
        public string Password8 { get { return (string)this["password8"]; } set { this["password8"] = value; } }

        [ConfigurationProperty("password9", DefaultValue = "")]
        public string Password9 { get { return (string)this["password9"]; } set { this["password9"] = value; } }

        /// <summary>
        /// GoodsIDField and GoodsIDField1 are separate attributes of the same enum type, each
        /// reading as its zero member when absent.
        /// </summary>
        [ConfigurationProperty("goodsIDField")]
        public GoodIDFields GoodsIDField { get { return (GoodIDFields)this["goodsIDField"]; } set { this["goodsIDField"] = value; } }

        [ConfigurationProperty("goodsIDField1")]
        public GoodIDFields GoodsIDField1 { get { return (GoodIDFields)this["goodsIDField1"]; } set { this["goodsIDField1"] = value; } }

        /// <summary>
        /// The single goods group is stored apart from GoodsGroupCodes and GoodsGroupList; nothing
        /// here keeps them consistent.
        /// </summary>
        [ConfigurationProperty("goodsGroup", DefaultValue = "")]
        public string GoodsGroup { get { return (string)this["goodsGroup"]; } set { this["goodsGroup"] = value; } }

        /// <summary>
        /// StartDate and EndDate read as DateTime.MinValue when absent, and no ordering between
        /// them is enforced.
        /// </summary>
        [ConfigurationProperty("startDate")]
        public DateTime StartDate { get { return (DateTime)this["startDate"]; } set { this["startDate"] = value; } }

        [ConfigurationProperty("endDate")]
        public DateTime EndDate { get { return (DateTime)this["endDate"]; } set { this["endDate"] = value; } }

        /// <summary>
        /// This is a free string with no built-in format check.
        /// </summary>
        [ConfigurationProperty("goodsGroupCodes", DefaultValue = "")]
        public string GoodsGroupCodes { get { return (string)this["goodsGroupCodes"]; } set { this["goodsGroupCodes"] = value; } }

        /// <summary>
        /// The grid edits GoodsGroupList with GroupsEditor, chosen by the property name in
        /// PropertyEditor.EditorFor.
        /// </summary>
        [ConfigurationProperty("goodsGroupList", DefaultValue = "")]
        public string GoodsGroupList { get { return (string)this["goodsGroupList"]; } set { this["goodsGroupList"] = value; } }

        /// <summary>
        /// DocumentTypesList, like a property named DocumentTypes, is edited by
        /// DocumentTypesEditor.
        /// </summary>
        [ConfigurationProperty("documentTypesList", DefaultValue = "")]
        public string DocumentTypesList { get { return (string)this["documentTypesList"]; } set { this["documentTypesList"] = value; } }

        /// <summary>
        /// The HTTP address is text, but unlike the IP and FTP ports the HTTP port below is an int.
        /// </summary>
        [ConfigurationProperty("hTTPAddress", DefaultValue = "")]
        public string HTTPAddress { get { return (string)this["hTTPAddress"]; } set { this["hTTPAddress"] = value; } }

        /// <summary>
        /// When absent, the port reads as 0.
        /// </summary>
        [ConfigurationProperty("hTTPPort")]
        public int HTTPPort { get { return (int)this["hTTPPort"]; } set { this["hTTPPort"] = value; } }

        /// <summary>
        /// When absent this reads as 0, and no range is enforced.
        /// </summary>
        [ConfigurationProperty("decimalPlaces")]
        public int DecimalPlaces { get { return (int)this["decimalPlaces"]; } set { this["decimalPlaces"] = value; } }

        /// <summary>
        /// PartnersGroupsEditor writes this as names each followed by ';', and treats an empty
        /// value as all groups selected.
        /// </summary>
        [ConfigurationProperty("partnersGroupsList", DefaultValue = "")]
        public string PartnersGroupsList { get { return (string)this["partnersGroupsList"]; } set { this["partnersGroupsList"] = value; } }

        /// <summary>
        /// PartnerIDField, MeasureUnit and KIDField are enums that each read as their zero member
        /// when absent.
        /// </summary>
        [ConfigurationProperty("partnerIDField")]
        public PartnerIDFields PartnerIDField { get { return (PartnerIDFields)this["partnerIDField"]; } set { this["partnerIDField"] = value; } }

        [ConfigurationProperty("measureUnit")]
        public GoodsUnits MeasureUnit { get { return (GoodsUnits)this["measureUnit"]; } set { this["measureUnit"] = value; } }

        [ConfigurationProperty("kIDField")]
        public KIDFields KIDField { get { return (KIDFields)this["kIDField"]; } set { this["kIDField"] = value; } }

        /// <summary>
        /// The predictor key mirrors the terminator key: a flag, a Keys value that reads as
        /// Keys.None when absent, and a count.
        /// </summary>
        [ConfigurationProperty("usePredictorKey")]
        public bool UsePredictorKey { get { return (bool)this["usePredictorKey"]; } set { this["usePredictorKey"] = value; } }

        [ConfigurationProperty("predictorKey")]
        public Keys PredictorKey { get { return (Keys)this["predictorKey"]; } set { this["predictorKey"] = value; } }

        /// <summary>
        /// Both key counts read as 0 when absent and are not range-checked.
        /// </summary>
        [ConfigurationProperty("predictorKeyCount")]
        public int PredictorKeyCount { get { return (int)this["predictorKeyCount"]; } set { this["predictorKeyCount"] = value; } }

        [ConfigurationProperty("terminatorKeyCount")]
        public int TerminatorKeyCount { get { return (int)this["terminatorKeyCount"]; } set { this["terminatorKeyCount"] = value; } }

        /// <summary>
        /// Reads as false when absent.
        /// </summary>
        [ConfigurationProperty("useInternalID")]
        public bool UseInternalID { get { return (bool)this["useInternalID"]; } set { this["useInternalID"] = value; } }

        /// <summary>
        /// ServerObject and ServerObject1 are independent strings, each empty by default.
        /// </summary>
        [ConfigurationProperty("serverObject", DefaultValue = "")]
        public string ServerObject { get { return (string)this["serverObject"]; } set { this["serverObject"] = value; } }

        [ConfigurationProperty("serverObject1", DefaultValue = "")]
        public string ServerObject1 { get { return (string)this["serverObject1"]; } set { this["serverObject1"] = value; } }

        /// <summary>
        /// ImageFolder and TextFolder are edited in the grid with DirectoryNameEditor and are empty
        /// until set.
        /// </summary>
        [ConfigurationProperty("imageFolder", DefaultValue = "")]
        public string ImageFolder { get { return (string)this["imageFolder"]; } set { this["imageFolder"] = value; } }

        [ConfigurationProperty("textFolder", DefaultValue = "")]
        public string TextFolder { get { return (string)this["textFolder"]; } set { this["textFolder"] = value; } }

        /// <summary>
        /// Reads as false unless the file says true.
        /// </summary>
        [ConfigurationProperty("usePricesWithVAT")]
        public bool UsePricesWithVAT { get { return (bool)this["usePricesWithVAT"]; } set { this["usePricesWithVAT"] = value; } }

        /// <summary>
        /// An absent price choice reads as the zero member of MIPrices.
        /// </summary>
        [ConfigurationProperty("mIPrice")]
        public MIPrices MIPrice { get { return (MIPrices)this["mIPrice"]; } set { this["mIPrice"] = value; } }

        /// <summary>
        /// Reads as false when absent.
        /// </summary>
        [ConfigurationProperty("alternativeUnload")]
        public bool AlternativeUnload { get { return (bool)this["alternativeUnload"]; } set { this["alternativeUnload"] = value; } }

        /// <summary>
        /// The driver id reads as 0 when absent.
        /// </summary>
        [ConfigurationProperty("driverID")]
        public int DriverID { get { return (int)this["driverID"]; } set { this["driverID"] = value; } }

        /// <summary>
        /// Picked in the grid with DirectoryNameEditor.
        /// </summary>
        [ConfigurationProperty("installationPath", DefaultValue = "")]
        public string InstallationPath { get { return (string)this["installationPath"]; } set { this["installationPath"] = value; } }

        /// <summary>
        /// Company, ProducerKey and MagoApplication are free strings that are empty by default.
        /// </summary>
        [ConfigurationProperty("company", DefaultValue = "")]
        public string Company { get { return (string)this["company"]; } set { this["company"] = value; } }

        [ConfigurationProperty("producerKey", DefaultValue = "")]
        public string ProducerKey { get { return (string)this["producerKey"]; } set { this["producerKey"] = value; } }

        [ConfigurationProperty("magoApplication", DefaultValue = "")]
        public string MagoApplication { get { return (string)this["magoApplication"]; } set { this["magoApplication"] = value; } }

        /// <summary>
        /// Usability, DocumentType and FileType are enums that each read as their zero member when
        /// absent.
        /// </summary>
        [ConfigurationProperty("usability")]
        public Usability Usability { get { return (Usability)this["usability"]; } set { this["usability"] = value; } }

        [ConfigurationProperty("documentType")]
        public MIOperation DocumentType { get { return (MIOperation)this["documentType"]; } set { this["documentType"] = value; } }

        [ConfigurationProperty("fileType")]
        public FileTypes FileType { get { return (FileTypes)this["fileType"]; } set { this["fileType"] = value; } }

        /// <summary>
        /// ReplacementString and ReplacingString are stored separately; nothing here ties one to
        /// the other.
        /// </summary>
        [ConfigurationProperty("replacementString", DefaultValue = "")]
        public string ReplacementString { get { return (string)this["replacementString"]; } set { this["replacementString"] = value; } }

        [ConfigurationProperty("replacingString", DefaultValue = "")]
        public string ReplacingString { get { return (string)this["replacingString"]; } set { this["replacingString"] = value; } }

        /// <summary>
        /// A free string with an empty default.
        /// </summary>
        [ConfigurationProperty("serverPartner", DefaultValue = "")]
        public string ServerPartner { get { return (string)this["serverPartner"]; } set { this["serverPartner"] = value; } }

        /// <summary>
        /// Option1 to Option3 are independent strings that are empty by default.
        /// </summary>
        [ConfigurationProperty("option1", DefaultValue = "")]
        public string Option1 { get { return (string)this["option1"]; } set { this["option1"] = value; } }

        [ConfigurationProperty("option2", DefaultValue = "")]
        public string Option2 { get { return (string)this["option2"]; } set { this["option2"] = value; } }

        [ConfigurationProperty("option3", DefaultValue = "")]
        public string Option3 { get { return (string)this["option3"]; } set { this["option3"] = value; } }

        /// <summary>
        /// MailTo and MailFrom are stored as given, with no address format check.
        /// </summary>
        [ConfigurationProperty("mailTo", DefaultValue = "")]
        public string MailTo { get { return (string)this["mailTo"]; } set { this["mailTo"] = value; } }

        [ConfigurationProperty("mailFrom", DefaultValue = "")]
        public string MailFrom { get { return (string)this["mailFrom"]; } set { this["mailFrom"] = value; } }

        /// <summary>
        /// Empty when unset.
        /// </summary>
        [ConfigurationProperty("iDString", DefaultValue = "")]
        public string IDString { get { return (string)this["iDString"]; } set { this["iDString"] = value; } }

        /// <summary>
        /// All three option lists are edited in the grid by StringListEditor, chosen by property
        /// name.
        /// </summary>
        [ConfigurationProperty("optionList", DefaultValue = "")]
        public string OptionList { get { return (string)this["optionList"]; } set { this["optionList"] = value; } }

        [ConfigurationProperty("optionList1", DefaultValue = "")]
        public string OptionList1 { get { return (string)this["optionList1"]; } set { this["optionList1"] = value; } }

        [ConfigurationProperty("optionList2", DefaultValue = "")]
        public string OptionList2 { get { return (string)this["optionList2"]; } set { this["optionList2"] = value; } }

        /// <summary>
        /// Chosen in the grid with SelectFileNameEditor.
        /// </summary>
        [ConfigurationProperty("selectedFile", DefaultValue = "")]
        public string SelectedFile { get { return (string)this["selectedFile"]; } set { this["selectedFile"] = value; } }

        /// <summary>
        /// Both Mifare values are strings, including the block number, so callers parse the number
        /// themselves.
        /// </summary>
        [ConfigurationProperty("mifareAuthorizationKey", DefaultValue = "")]
        public string MifareAuthorizationKey { get { return (string)this["mifareAuthorizationKey"]; } set { this["mifareAuthorizationKey"] = value; } }

        [ConfigurationProperty("mifareBlockNumber", DefaultValue = "")]
        public string MifareBlockNumber { get { return (string)this["mifareBlockNumber"]; } set { this["mifareBlockNumber"] = value; } }

        /// <summary>
        /// ObjectsGroupsEditor writes this as names each followed by ';', and treats an empty value
        /// as all groups selected.
        /// </summary>
        [ConfigurationProperty("objectsGroupsList", DefaultValue = "")]
        public string ObjectsGroupsList { get { return (string)this["objectsGroupsList"]; } set { this["objectsGroupsList"] = value; } }

        /// <summary>
        /// Kept as the encoding's name; a caller turning it into an Encoding must handle the empty
        /// default.
        /// </summary>
        [ConfigurationProperty("serverEncoding", DefaultValue = "")]
        public string ServerEncoding { get { return (string)this["serverEncoding"]; } set { this["serverEncoding"] = value; } }

        /// <summary>
        /// The explicit default is 1, not 0.
        /// </summary>
        [ConfigurationProperty("stringStartIndex", DefaultValue = 1)]
        public int StringStartIndex { get { return (int)this["stringStartIndex"]; } set { this["stringStartIndex"] = value; } }

        /// <summary>
        /// Reads as 0 when absent.
        /// </summary>
        [ConfigurationProperty("stringLengthOut")]
        public int StringLengthOut { get { return (int)this["stringLengthOut"]; } set { this["stringLengthOut"] = value; } }

        /// <summary>
        /// The explicit default is 1, so an absent port number reads as 1, not 0.
        /// </summary>
        [ConfigurationProperty("portNumber", DefaultValue = 1)]
        public int PortNumber { get { return (int)this["portNumber"]; } set { this["portNumber"] = value; } }

        /// <summary>
        /// The send and get intervals each default to 30 when absent, and no range is enforced.
        /// </summary>
        [ConfigurationProperty("sendDataInterval", DefaultValue = 30)]
        public int SendDataInterval { get { return (int)this["sendDataInterval"]; } set { this["sendDataInterval"] = value; } }

        [ConfigurationProperty("getDataInterval", DefaultValue = 30)]
        public int GetDataInterval { get { return (int)this["getDataInterval"]; } set { this["getDataInterval"] = value; } }

        /// <summary>
        /// The default is the bps9600 member of BaudRates.
        /// </summary>
        [ConfigurationProperty("baudRate", DefaultValue = BaudRates.bps9600)]
        public BaudRates BaudRate { get { return (BaudRates)this["baudRate"]; } set { this["baudRate"] = value; } }

        /// <summary>
        /// StringOption0 to StringOption9 are ten independent strings, each empty by default.
        /// </summary>
        [ConfigurationProperty("stringOption0", DefaultValue = "")]
        public string StringOption0 { get { return (string)this["stringOption0"]; } set { this["stringOption0"] = value; } }

        [ConfigurationProperty("stringOption1", DefaultValue = "")]
        public string StringOption1 { get { return (string)this["stringOption1"]; } set { this["stringOption1"] = value; } }

        [ConfigurationProperty("stringOption2", DefaultValue = "")]
        public string StringOption2 { get { return (string)this["stringOption2"]; } set { this["stringOption2"] = value; } }

        [ConfigurationProperty("stringOption3", DefaultValue = "")]
        public string StringOption3 { get { return (string)this["stringOption3"]; } set { this["stringOption3"] = value; } }

        [ConfigurationProperty("stringOption4", DefaultValue = "")]
        public string StringOption4 { get { return (string)this["stringOption4"]; } set { this["stringOption4"] = value; } }

        [ConfigurationProperty("stringOption5", DefaultValue = "")]
        public string StringOption5 { get { return (string)this["stringOption5"]; } set { this["stringOption5"] = value; } }

        [ConfigurationProperty("stringOption6", DefaultValue = "")]
        public string StringOption6 { get { return (string)this["stringOption6"]; } set { this["stringOption6"] = value; } }

        [ConfigurationProperty("stringOption7", DefaultValue = "")]
        public string StringOption7 { get { return (string)this["stringOption7"]; } set { this["stringOption7"] = value; } }

        [ConfigurationProperty("stringOption8", DefaultValue = "")]
        public string StringOption8 { get { return (string)this["stringOption8"]; } set { this["stringOption8"] = value; } }

        [ConfigurationProperty("stringOption9", DefaultValue = "")]
        public string StringOption9 { get { return (string)this["stringOption9"]; } set { this["stringOption9"] = value; } }

        /// <summary>
        /// The keys "stringOption00" to "stringOption09" are distinct from "stringOption0" to
        /// "stringOption9", so StringOption0 and StringOption00 never share a value.
        /// </summary>
        [ConfigurationProperty("stringOption00", DefaultValue = "")]
        public string StringOption00 { get { return (string)this["stringOption00"]; } set { this["stringOption00"] = value; } }

        [ConfigurationProperty("stringOption01", DefaultValue = "")]
        public string StringOption01 { get { return (string)this["stringOption01"]; } set { this["stringOption01"] = value; } }

        [ConfigurationProperty("stringOption02", DefaultValue = "")]
        public string StringOption02 { get { return (string)this["stringOption02"]; } set { this["stringOption02"] = value; } }

        [ConfigurationProperty("stringOption03", DefaultValue = "")]
        public string StringOption03 { get { return (string)this["stringOption03"]; } set { this["stringOption03"] = value; } }

        [ConfigurationProperty("stringOption04", DefaultValue = "")]
        public string StringOption04 { get { return (string)this["stringOption04"]; } set { this["stringOption04"] = value; } }

        [ConfigurationProperty("stringOption05", DefaultValue = "")]
        public string StringOption05 { get { return (string)this["stringOption05"]; } set { this["stringOption05"] = value; } }

        [ConfigurationProperty("stringOption06", DefaultValue = "")]
        public string StringOption06 { get { return (string)this["stringOption06"]; } set { this["stringOption06"] = value; } }

        [ConfigurationProperty("stringOption07", DefaultValue = "")]
        public string StringOption07 { get { return (string)this["stringOption07"]; } set { this["stringOption07"] = value; } }

        [ConfigurationProperty("stringOption08", DefaultValue = "")]
        public string StringOption08 { get { return (string)this["stringOption08"]; } set { this["stringOption08"] = value; } }

        [ConfigurationProperty("stringOption09", DefaultValue = "")]
        public string StringOption09 { get { return (string)this["stringOption09"]; } set { this["stringOption09"] = value; } }

        /// <summary>
        /// BoolOption0 to BoolOption9 each read as false when absent.
        /// </summary>
        [ConfigurationProperty("boolOption0")]
        public bool BoolOption0 { get { return (bool)this["boolOption0"]; } set { this["boolOption0"] = value; } }

        [ConfigurationProperty("boolOption1")]
        public bool BoolOption1 { get { return (bool)this["boolOption1"]; } set { this["boolOption1"] = value; } }

        [ConfigurationProperty("boolOption2")]
        public bool BoolOption2 { get { return (bool)this["boolOption2"]; } set { this["boolOption2"] = value; } }

        [ConfigurationProperty("boolOption3")]
        public bool BoolOption3 { get { return (bool)this["boolOption3"]; } set { this["boolOption3"] = value; } }

        [ConfigurationProperty("boolOption4")]
        public bool BoolOption4 { get { return (bool)this["boolOption4"]; } set { this["boolOption4"] = value; } }

        [ConfigurationProperty("boolOption5")]
        public bool BoolOption5 { get { return (bool)this["boolOption5"]; } set { this["boolOption5"] = value; } }

        [ConfigurationProperty("boolOption6")]
        public bool BoolOption6 { get { return (bool)this["boolOption6"]; } set { this["boolOption6"] = value; } }

        [ConfigurationProperty("boolOption7")]
        public bool BoolOption7 { get { return (bool)this["boolOption7"]; } set { this["boolOption7"] = value; } }

        [ConfigurationProperty("boolOption8")]
        public bool BoolOption8 { get { return (bool)this["boolOption8"]; } set { this["boolOption8"] = value; } }

        [ConfigurationProperty("boolOption9")]
        public bool BoolOption9 { get { return (bool)this["boolOption9"]; } set { this["boolOption9"] = value; } }

        /// <summary>
        /// The running state is not kept in the file: it is the loaded server's own, so a server
        /// always loads as stopped and StartWorking is not skipped by a stale value.
        /// </summary>
        public bool Started { get { return GlobalData.ServerManager != null && GlobalData.ServerManager.IsServerStarted(ServerId); } set { } }

        /// <summary>
        /// The clients of this server, read from the client sections whose serverId is this
        /// section's id, in file order.
        /// </summary>
        public List<Client> Clients
        {
            // Each read rebuilds the list from the loaded configuration, so adding to or removing
            // from the returned list changes no section.
            get
            {
                List<Client> clients = new List<Client>();
                // Every section in the whole configuration is scanned, so clients added since the
                // last read show up on the next one.
                foreach (ConfigurationSection section in GlobalData.Config.Sections)
                {
                    // The as-cast skips sections of other types, including server sections,
                    // without throwing.
                    ClientConf cc = section as ClientConf;
                    // String == is ordinal and case-sensitive, so the ids must match exactly.
                    if (cc != null && cc.ServerId == ServerId)
                        clients.Add(new Client(cc));
                }
                // Clients come back in the order the configuration enumerates its sections; an
                // empty list means no section matched.
                return clients;
            }
        }
    }

    /// <summary>
    /// One client (device, register or named server) of a server, kept as its own section named by
    /// its RecordId.
    /// </summary>
    public class ClientConf : ConfigurationSection
    {
        /// <summary>
        /// The record id is also the section's name, per the class summary, and is empty by
        /// default.
        /// </summary>
        [ConfigurationProperty("recordId", DefaultValue = "")]
        public string RecordId { get { return (string)this["recordId"]; } set { this["recordId"] = value; } }

        /// <summary>
        /// Compared with ServerSectionConfig.ServerId when a server collects its clients.
        /// </summary>
        [ConfigurationProperty("serverId", DefaultValue = "")]
        public string ServerId { get { return (string)this["serverId"]; } set { this["serverId"] = value; } }

        /// <summary>
        /// The key is "ecrSerialNumber" in lower case, unlike the property name, and the file must
        /// use that exact spelling.
        /// </summary>
        [ConfigurationProperty("ecrSerialNumber", DefaultValue = "")]
        public string ECRSerialNumber { get { return (string)this["ecrSerialNumber"]; } set { this["ecrSerialNumber"] = value; } }

        [ConfigurationProperty("liter", DefaultValue = "")]
        public string Liter { get { return (string)this["liter"]; } set { this["liter"] = value; } }

        /// <summary>
        /// Partner and Object are free strings, each empty by default.
        /// </summary>
        [ConfigurationProperty("partner", DefaultValue = "")]
        public string Partner { get { return (string)this["partner"]; } set { this["partner"] = value; } }

        [ConfigurationProperty("object", DefaultValue = "")]
        public string Object { get { return (string)this["object"]; } set { this["object"] = value; } }

        /// <summary>
        /// The keys differ in case: "exchangeFolderInbox" has a lower-case b and
        /// "exchangeFolderOutBox" an upper-case B, and each must appear in the file exactly so.
        /// </summary>
        [ConfigurationProperty("exchangeFolderInbox", DefaultValue = "")]
        public string ExchangeFolderInbox { get { return (string)this["exchangeFolderInbox"]; } set { this["exchangeFolderInbox"] = value; } }

        [ConfigurationProperty("exchangeFolderOutBox", DefaultValue = "")]
        public string ExchangeFolderOutBox { get { return (string)this["exchangeFolderOutBox"]; } set { this["exchangeFolderOutBox"] = value; } }

        /// <summary>
        /// The default is declared as 0 explicitly.
        /// </summary>
        [ConfigurationProperty("driver", DefaultValue = 0)]
        public int Driver { get { return (int)this["driver"]; } set { this["driver"] = value; } }
    }
}
