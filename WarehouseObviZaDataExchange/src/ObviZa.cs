/*
 * Runs the shop data exchange as a device server, driven by three WinForms timers. StartWorking
 * copies the settings into static fields, builds the category paths, loads the warehouse data and
 * starts the timers. The send timer posts the catalog XML feed to the shop. The get timer fetches
 * orders newer than the stored last order number and hands them to ParseNode and GetOrdersData.
 * deviceBusy keeps the two exchanges from overlapping. ThreadTimer stops the server once both
 * timers' Tag values are true.
 */
using System;
using JalreTia;
using Managers = JalreTia.Managers;

namespace Warehouse.ObviZaDataExchange
{

    public partial class ObviZa : DeviceServer
    {
        #region Variables & Constantes
        /// <summary>
        /// ToString returns this name, and Initialize uses it as the key for its translation
        /// entries.
        /// </summary>
        public new const string SERVER_TYPE_NAME = "ObviZa Data Exchange(XML)";
        private string folderToWrite, folderToWatch;
        System.Windows.Forms.Timer SendDataTimer;
        System.Windows.Forms.Timer GetDataTimer;
        System.Windows.Forms.Timer ThreadTimer;
        /// <summary>
        /// The tick handlers run on the UI thread, but a message box shown during an exchange pumps
        /// messages. Another tick can then arrive mid-exchange, and this flag makes it return at
        /// once. StopWorking clears the flag.
        /// </summary>
        bool deviceBusy;
        string ApplicationExchangeFolder;

        /// <summary>
        /// These statics are filled in StartWorking and are read by the catalog and order code.
        /// </summary>
        private static string GroupFilter;
        private static Telbebex.Data.Database db;
        private static string cultureName;
        private static GoodIDFields goodsIDField;
        private static string syncPriceOutField;
        private static string usability;
        private static Catalog catalog;
        /// <summary>
        /// Maps a goods group ID to eight strings. FIllCategoryBranch stores the code at [0], the
        /// name at [6] and the ancestor path at [7].
        /// </summary>
        private static System.Collections.Generic.Dictionary<int, string[]> groupCode;
        private static string option1;
        private static string option2;
        private static string option3;
        private static string httpAddress;
        /// <summary>
        /// This field is set only after the warehouse data has initialised and loaded.
        /// </summary>
        private WarehousePro WHPro;
        /// <summary>
        /// GetDataFromERP replaces this list on every fetch before ParseNode fills it.
        /// </summary>
        public __Orders Orders;
        /// <summary>
        /// SaveOrder holds the sale or client order document it is building here.
        /// </summary>
        private JalreTia.Operations.WarehouseProOperation operation;

        #endregion

        #region Constructors
        /// <summary>
        /// Sets the base-class flags, declares Sale and ClientOrder as document types and IData as
        /// the interface, and creates an Exchange folder under the working folder if it is missing.
        /// </summary>
        public ObviZa()
        {
            _Usability = true;
            _AutoStart = true;
            _Enabled = true;
            _Interface = true;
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
            _GlobalExchangeFolder = true;
            _HTTPAddress = true;
            _GoodsGroupList = true;
            _UserLogin = true;
            _UserPassword = true;

            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _MIPrice = true;
            _ServerObject = true;
            _DocumentType = true;
            _Option1 = true;
            _Option2 = true;
            _Option3 = true;
            _GoodsIDField = true;
            #region For ObviZa
            _StringOption0 = true;
            _BoolOption0 = true;
            #endregion
            _ObjectsGroupsList = true;
   
            LicenseRequired = true;
            ExtendedLicenseRequired = true;
            DocumentTypes = new System.Collections.Generic.List<MIOperation>
            {
                                                     MIOperation.Sale,
                                                     MIOperation.ClientOrder
            };
            SupportedInterfaces = new System.Collections.Generic.List<Interfaces>
            {
                                                              Interfaces.IData
            };
            System.Text.Encoding encoder = System.Text.Encoding.GetEncoding("utf-8");

            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
             
            ApplicationExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
            if (!System.IO.Directory.Exists(ApplicationExchangeFolder))
                System.IO.Directory.CreateDirectory(ApplicationExchangeFolder);

        }
        #endregion

        #region Public methods
        /// <summary>
        /// Replaces the labels of four settings in four languages. Each key is removed before it is
        /// added, so the Add does not meet an existing entry.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("StringOption0");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StringOption0", "Валюта");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("StringOption0", "Валута");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("StringOption0", "Currency");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("StringOption0", "Valuta");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("GoodsIDField");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("GoodsIDField", "Поле для Brand");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("GoodsIDField", "Поле за Brand");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("GoodsIDField", "Brand field");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("GoodsIDField", "Camp pentru Brand");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption0");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption0", "ObviZa v5");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption0", "ObviZa v5");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption0", "ObviZa v5");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption0", "ObviZa v5");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("ObjectsGroupsList");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("ObjectsGroupsList");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("ObjectsGroupsList");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("ObjectsGroupsList");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("ObjectsGroupsList", "Группы объектов для склада");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("ObjectsGroupsList", "Групи от обекти за количества");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("ObjectsGroupsList", "Object groups for store");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("ObjectsGroupsList", "Grupe depozite pentru cantitati");

         

        }
        /// <summary>
        /// Does nothing when the server has already started. Any exception is logged and
        /// StopWorking is called.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();            

            try
            {
                if (!Started)
                {
                    // Drops the first and last characters of GoodsGroupsIDList and wraps the rest
                    // in parentheses, for the IN clause in FIllCategoryBranch. A list shorter than
                    // two characters throws here.
                    GroupFilter = "(" + GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2) + ")";
                    db = GlobalData.WHPro.dbApp;
                    // The first two letters of the culture, upper-cased, are kept: "bg-BG" gives
                    // "BG", and the default "en" gives "EN".
                    cultureName = GlobalData.GetApplicationProperty("Culture", "en").ToUpper().Substring(0, 2);
                    goodsIDField = GoodsIDField;
                    option1 = Option1;
                    option2 = Option2;
                    option3 = Option3;
                    boolOption0 = BoolOption0;
                    defaultCurrency = StringOption0.ToUpper().Trim();
                    objectsGroupsList = ObjectsGroupsList;
                    objectsGroupsIDList = ObjectsGroupsIDList;


                    // This call must follow the GroupFilter assignment, because the query uses it.
                    FIllCategoryBranch();

                    // Usability values 0, 1 and 2 map to "(0)", "(-1)" and "(0,-1)". Any other
                    // value falls back to "(0)".
                    switch (((int)Usability).ToString())
                    {
                        case "0":
                            usability = "(0)";
                            break;
                        case "1":
                            usability = "(-1)";
                            break;
                        case "2":
                            usability = "(0,-1)";
                            break;
                        default:
                            usability = "(0)";
                            break;
                    }

                    syncPriceOutField = MIPrice.ToString();
                    // Started is still false here, so StopWorking does no more than its GC call.
                    // The Error state set next marks the failure.
                    if ((DocumentType == MIOperation.Sale && string.IsNullOrEmpty(ServerObject.Trim())))
                    {
                        Managers.Logger.RegisterMessage(this, new Exception(GlobalData.TranslateManager.Localize("NoObjectSelected")));
                        StopWorking();
                        ServerActiveState = ServerActiveState.Error;
                        return;
                    }
                    // A non-zero Init result, a failed load or a null instance returns without
                    // setting Started, so no timers run.
                    GlobalData.WHProInit(false);

                    if (GlobalData.WHPro.Init() != 0)
                        return;

                    if (!GlobalData.WHPro.LoadNomenclatures(true))
                        return;

                    if (GlobalData.WHPro == null)
                        return;
                    WHPro = GlobalData.WHPro;

                    // Started is set before the timers are created, because StopWorking acts only
                    // when it is true.
                    Started = true;
                    ThreadTimer = new System.Windows.Forms.Timer() { Interval = 1000 };
                    ThreadTimer.Tick += new System.EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    InitializeConnection();
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();


                    Managers.Logger.RegisterMessage(this, "Started");

                    // Prefix and Suffix are resolved once per start.
                    GetSpecialSymbols();
                }
            }
            #region catch
            catch (Exception e)
            {
                Managers.Logger.RegisterMessage(this, e);
                StopWorking();
            }
            #endregion

            System.GC.Collect();
        }
        /// <summary>
        /// Started is cleared first, so a second call does nothing. The timers are stopped and
        /// dropped, and StartWorking creates new ones.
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
                    Managers.Logger.RegisterMessage(this, "Stopped");
                }
            }
            #region catch
            catch (Exception e)
            {
                Managers.Logger.RegisterMessage(this, e);
            }
            #endregion
            System.GC.Collect();

        }
        public override void Init()
        {
            base.Init();
        }
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
        #endregion
        #region Private methods
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }
        /// <summary>
        /// The interval depends on the start type. Period uses SendDataInterval minutes, so 15
        /// gives 900000 ms. Immediately uses 1000 ms. The time-based modes use 60000 ms, so they
        /// compare the clock once a minute. An interval below 1 throws, which ends StartWorking
        /// through its catch.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new System.Windows.Forms.Timer()
            {
                Interval = StartTypeSendData == StartTypes.Period ? SendDataInterval * 60000 : 60000,
                Tag = false
            };

            if (StartTypeSendData == StartTypes.Immediately)
                SendDataTimer.Interval = 1000;

            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);

            // In OnlyGet mode the send timer never starts. Its Tag is set true at once, so
            // ThreadTimer counts the send side as finished.
            if (StartTypeSendData != StartTypes.OnlyGet)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }
        private void InitializeGetTimer()
        {
            GetDataTimer = new System.Windows.Forms.Timer()
            {
                Interval = StartTypeGetData == StartTypes.Period ? GetDataInterval * 60000 : 60000,
                Tag = false
            };

            if (StartTypeGetData == StartTypes.Immediately)
                GetDataTimer.Interval = 1000;

            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);

            // In OnlySend mode the get timer never starts, and its Tag is set true so only the
            // send side keeps the server alive.
            if (StartTypeGetData != StartTypes.OnlySend)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)
                    return;
                deviceBusy = true;
                // The timer is stopped while work runs and restarted by the repeating modes, and by
                // OnlyDateTime until its minute matches, so a slow exchange cannot pile up ticks.
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    case StartTypes.Immediately:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Period:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.OnlyTime:
                        // OnlyTime compares hour and minute only, so it can send on any day whose
                        // clock reaches that minute.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // One-shot at an exact date and minute. The timer is restarted until that
                    // minute matches; after the send it stays stopped and Tag becomes true.
                    case StartTypes.OnlyDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }
                // This flag is not reset on the exception path. StopWorking clears it there.
                deviceBusy = false;
            }
            #region catch
            catch (Exception ex)
            {
                Managers.Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            #endregion


        }
        /// <summary>
        /// Works like SendDataTimerTick, using the get settings and GetDataFromERP. Any exception
        /// from the fetch or the order import stops the server.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)
                    return;
                deviceBusy = true;
                // The timer is stopped while the fetch runs. The repeating modes restart it, and
                // OnlyDateTime restarts it until its minute matches.
                GetDataTimer.Stop();
                switch (StartTypeGetData)
                {
                    case StartTypes.Immediately:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Period:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.OnlyTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.OnlyDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                }
                deviceBusy = false;
            }
            #region catch
            catch (Exception ex)
            {
                Managers.Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            #endregion
        }
        /// <summary>
        /// Checks once a second. For example, Send Immediately with Get OnlySend starts with the
        /// get Tag true, and the server stops within a second after the first send.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();
                return;
            }
            ThreadTimer.Start();
        }
        private void GetSpecialSymbols()
        {
            if (UsePrefixes)
            {
                // Any "<Default>" marker empties the whole prefix, whereas the suffix below only
                // loses the marker text.
                if (Prefix.Contains("<Default>"))
                {
                    Prefix = "";
                }

                if (Prefix.Contains("<CHR"))
                {
                    // Each "<CHRn>", with one to three digits, becomes the character with code n,
                    // so "<CHR13><CHR10>" gives CR LF.
                    System.Text.RegularExpressions.Regex reg = new System.Text.RegularExpressions.Regex(@"<CHR(?<code>\d{1,3})>");
                    System.Text.RegularExpressions.Match match = reg.Match(Prefix);
                    // Each pass replaces the first remaining marker, while NextMatch walks the
                    // matches of the original text. The markers are therefore resolved left to
                    // right, once each.
                    while (match.Success)
                    {
                        Prefix = reg.Replace(Prefix, ((char)Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
                        match = match.NextMatch();
                    }
                }
            }
            else
            {
                Prefix = "";
            }

            if (UseSuffixes)
            {
                if (Suffix.Contains("<Default>"))
                {
                    Suffix = Suffix.Replace("<Default>", "");
                }

                if (Suffix.Contains("<CHR"))
                {
                    System.Text.RegularExpressions.Regex reg = new System.Text.RegularExpressions.Regex(@"<CHR(?<code>\d{1,3})>");
                    System.Text.RegularExpressions.Match match = reg.Match(Suffix);
                    while (match.Success)
                    {
                        Suffix = reg.Replace(Suffix, ((char)Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
                        match = match.NextMatch();
                    }
                }
            }
            else
            {
                Suffix = "";
            }
        }
        /// <summary>
        /// Rebuilds the whole catalog by filling categories, brands, product classes, option
        /// groups, products and attributes in that order. It then serialises the catalog and posts
        /// it as a postxmlfeed request.
        /// </summary>
        private void SendDataToERP()
        {
            catalog = new Catalog();
            catalog.Categories.Fill();
            catalog.Brands.Fill();
            catalog.ProductClasses.Fill();
            catalog.OptionGroups.Fill();
            catalog.Products.Fill();
            catalog.Attributes.Fill();

            HTTPAddress = HTTPAddress.TrimEnd('/');
            httpAddress = HTTPAddress;
            Uri address = new Uri(HTTPAddress + "/modules/extra/vendors/api.php");

            string xml = catalog.ToString();
            // A copy of the feed overwrites ObviZaXML.xml in the common application data folder on
            // every send.
            System.IO.File.WriteAllText(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\ObviZaXML.xml", xml);

            using (System.Net.WebClient client = new System.Net.WebClient())
            {
                System.Collections.Specialized.NameValueCollection values = new System.Collections.Specialized.NameValueCollection();
                values["action"] = "postxmlfeed";
                values["version"] = "1.0";
                values["username"] = UserLogin;
                values["secret"] = UserPassword;
                values["xml"] = xml;

                byte[] response = client.UploadValues(address, "POST", values);
                string result = System.Text.Encoding.UTF8.GetString(response);
                // A response containing "fail" in any letter case is shown in a message box. Every
                // response is logged.
                if (result.ToLower().Contains("fail"))
                    System.Windows.Forms.MessageBox.Show(result);
                Managers.Logger.RegisterMessage(this, result);
            }
        }
        private void GetDataFromERP()
        {
            HTTPAddress = HTTPAddress.TrimEnd('/');
            httpAddress = HTTPAddress;
            Uri address = new Uri(HTTPAddress + "/modules/extra/vendors/api.php");

            using (System.Net.WebClient client = new System.Net.WebClient())
            {
                System.Collections.Specialized.NameValueCollection values = new System.Collections.Specialized.NameValueCollection();
                values["action"] = "getorders";
                values["username"] = UserLogin;
                values["secret"] = UserPassword;
                values["version"] = "1.0";
                // Only orders after the number stored by GetOrdersData are requested. Before the
                // first import the default "0" is sent.
                values["afterOrderId"] = GlobalData.GetApplicationProperty("ObvizaLastOrderNumber", "0");

                byte[] response = client.UploadValues(address, "POST", values);
                string result = System.Text.Encoding.UTF8.GetString(response);
                Managers.Logger.RegisterMessage(this, result);

                System.Xml.XmlDocument document = new System.Xml.XmlDocument();
                // With a null resolver, no external resources referenced by the response are
                // loaded. A response that is not XML throws on the InnerXml assignment.
                document.XmlResolver = null;
                document.InnerXml = result;

                Orders = new __Orders();
                // The response's root element is matched against this object's field names, so an
                // Orders root fills the Orders list created just above.
                ParseNode(this, document);
                GetOrdersData();
                ServerActiveState = ServerActiveState.Normal;
            }
        }
        /// <summary>
        /// Group codes grow by three characters per level, and each group's [7] collects its
        /// ancestors' names. Example: with "AAA" named Food, "AAAAAB" named Fruit and "AAAAABAAC"
        /// named Apples, Fruit gets "Food" and Apples gets "Food|Fruit". Codes of other lengths get
        /// no path.
        /// </summary>
        private void FIllCategoryBranch()
        {
            groupCode = new System.Collections.Generic.Dictionary<int, string[]>();
            System.Data.DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Name, Code FROM goodsgroups WHERE ID IN " + GroupFilter, new object[0]);

            foreach (System.Data.DataRow row in ds.Tables[0].Rows)
            {
                // Only slots [0], [6] and [7] are written afterwards. Slots [1] to [5] stay "0".
                string[] group = new string[] { "0", "0", "0", "0", "0", "0", "", "" };
                group[0] = row["Code"].ToString();
                group[6] = row["Name"].ToString();
                groupCode.Add(Convert.ToInt32(row["ID"]), group);
            }

            foreach (System.Collections.Generic.KeyValuePair<int, string[]> item in groupCode)
            {
                string code = item.Value[0];
                switch (code.Length)
                {
                    case 6:
                        foreach (System.Collections.Generic.KeyValuePair<int, string[]> parent in groupCode)
                        {
                            if (parent.Value[0] == code.Substring(0, 3))
                                item.Value[7] = item.Value[7] + parent.Value[6];
                        }
                        break;
                    case 9:
                    case 12:
                    case 15:
                    case 18:
                        foreach (System.Collections.Generic.KeyValuePair<int, string[]> parent in groupCode)
                        {
                            // A parent's own path is read here, so it must already be filled. A
                            // child visited before its parent gets only "|" and the parent's name.
                            if (parent.Value[0] == code.Substring(0, code.Length - 3))
                                item.Value[7] = item.Value[7] + parent.Value[7] + "|" + parent.Value[6];
                        }
                        break;
                }
            }
        }
        /// <summary>
        /// Joins query texts with UNION. A null or empty first text yields the second unchanged, so
        /// "A" then "B" gives "A UNION B".
        /// </summary>
        private static string AddQuery(string mainString, string stringToAdd)
        {
            if (string.IsNullOrEmpty(mainString))
                mainString = stringToAdd;
            else
                mainString = mainString + " UNION " + stringToAdd;
            return mainString;
        }

        #endregion
    }
}
