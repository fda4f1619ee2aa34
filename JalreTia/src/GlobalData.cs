/*
 * Holds application-wide state in static fields behind one shared instance: configuration,
 * device-server types found in plug-in DLLs, warehouse lists, serial ports, encodings and
 * translation resources. Instance(args) is the full startup path: it opens the mapped config file,
 * creates the managers, applies the saved culture, scans the DeviceDrivers folder for server
 * types, and starts the warehouse link if any server requires it. COMInstance is a shorter path
 * that uses a fixed config file name and always starts the warehouse link. Config must be opened
 * by one of these before any setting is read or written.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Globalization;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using System.IO;
using System.Linq;
using System.IO.Ports;
using JalreTia.Managers;
using Telbebex.Nomenclatures;
using Telbebex.WarehousePro;
using JalreTia.Operations;

namespace JalreTia
{
    /// <summary>
    /// Contains global data used by the Telbebex UtilityCenter
    /// </summary>
    public class GlobalData : IDisposable
    {
        /// <summary>
        /// Set before Dispose(bool) runs, so the finalizer and Dispose never both run it;
        /// exceptions from either path are swallowed.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Created lazily by Instance or COMInstance; _Instance only returns it, so it gives null
        /// before either has run.
        /// </summary>
        private static GlobalData m_DATA;
        public static string CurrentSection;
        public static SectionManager SectionManager;
        public static Configuration Config;
        public static List<Client> CurrentClientCollection;
        public static Dictionary<string, Type> ServerDictionary;
        public static List<DeviceServer> ServerCollection;
        public static ServerManager ServerManager;
        public static DictionaryResource TranslateManager;
        public static WarehousePro WHPro;
        public static WarehouseProOperation WHOperation;
        public static List<string> WHPartners;
        public static List<string> WHObjects;
        public static List<string> WHGroups;
        public static List<string> SerialList;
        public static List<string> ParallelList;
        public static List<string> USBList;
        public static string AppWorkingFolder;
        public string _connection;
        public static Dictionary<string, int> EncodingDictionary;
        /// <summary>
        /// Replaced on every call to Instance or SetArgs.
        /// </summary>
        public static StartupParameters Parameters;
        /// <summary>
        /// Stays empty until the asynchronous version download completes and its handler parses the
        /// page.
        /// </summary>
        public static string NewVersionInfo = "";
        public static string Version = "";
        public static string BuildDate = "";
        public static ListView ListViewOption;
        public static ListView ListViewOption1;
        public static ListView ListViewOption2;
        public static Dictionary<string, DictionaryResource> GlobalTranslateManager;


        ~GlobalData()
        {
            if (!disposed)
            {
                try
                {
                    disposed = true;
                    Dispose(false);
                }
                catch
                {
                }
            }
        }

        public void Dispose()
        {
            if (disposed)
                return;

            try
            {
                disposed = true;
                Dispose(true);
                GC.SuppressFinalize(this);
            }
            catch
            {
            }

        }

        private void Dispose(bool disposing)
        {
            DisposeFields(this);
        }

        private static void DisposeFields(object obj)
        {
            foreach (FieldInfo field in obj.GetType().GetFields(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance))
            {
            }
        }

        private static void InitializeSettings()
        {
            // Reads the Culture setting; when it is missing, the current culture's name is written
            // into the config and saved, so the first run stores a default. An unknown culture
            // name makes CultureInfo throw.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo(GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name));
        }

        /// <summary>
        /// A missing key is first added with the default and saved, so the second lookup always
        /// finds it. The default is cast to string, so a non-string value throws
        /// InvalidCastException.
        /// </summary>
        public static string GetApplicationProperty(string propertyName, object defaultValue)
        {
            if (Config.AppSettings.Settings[propertyName] == null)
                UpdateProperty(propertyName, (string)defaultValue);

            return Config.AppSettings.Settings[propertyName].Value;
        }

        /// <summary>
        /// Every call saves the whole config file, with KeepSettings run between the change and the
        /// save.
        /// </summary>
        public static void UpdateProperty(string propertyName, string propertyValue)
        {
            if (Config.AppSettings.Settings[propertyName] == null)
                Config.AppSettings.Settings.Add(propertyName, propertyValue);
            else
                Config.AppSettings.Settings[propertyName].Value = propertyValue;
            KeepSettings();
            Config.Save(ConfigurationSaveMode.Minimal);
        }

        /// <summary>
        /// Mono's Minimal save writes only the settings changed since the last save and drops the
        /// others from the file: each is set again before a save, so that all of them stay.
        /// </summary>
        internal static void KeepSettings()
        {
            foreach (KeyValueConfigurationElement setting in Config.AppSettings.Settings)
                setting.Value = setting.Value;
        }

        public GlobalData()
        {
            _connection = "";
            InitEncodings();
        }

        /// <summary>
        /// Each call rebuilds all the static state; only the instance object survives a repeat
        /// call. Example config name: executable path "C:\App\Tool.exe" with startup path "C:\App"
        /// becomes "\Tool.exe", then "\Tool.config", then "Tool.config" after Substring(1).
        /// </summary>
        public static GlobalData Instance(string[] args)
        {
            if(m_DATA == null)
            {
                m_DATA = new GlobalData();
            }
            Parameters = new StartupParameters(args);
            // CommonAppDataPath ends in a folder named after the product version; removing the
            // version text leaves a path shared by all versions that still ends in a separator, so
            // the file name can be appended directly.
            AppWorkingFolder = Application.CommonAppDataPath.Replace(Application.ProductVersion, "");
            ExeConfigurationFileMap CFG = new ExeConfigurationFileMap(); 
            string config_name = Application.ExecutablePath.Replace(Application.StartupPath, "").Replace(".EXE", ".config").Replace(".exe", ".config").Substring(1);
            CFG.ExeConfigFilename = AppWorkingFolder + config_name;
            try
            {
                Config = ConfigurationManager.OpenMappedExeConfiguration(CFG, ConfigurationUserLevel.None);
            }
            catch (Exception ex)
            {
                // A config file that cannot be opened is deleted and opened again empty, so all
                // stored settings are lost; a second failure propagates to the caller.
                File.Delete(CFG.ExeConfigFilename);
                Config = ConfigurationManager.OpenMappedExeConfiguration(CFG, ConfigurationUserLevel.None);
            }
            ListViewOption = new ListView();
            ListViewOption1 = new ListView();
            ListViewOption2 = new ListView();
            SectionManager = new SectionManager();
            ServerDictionary = new Dictionary<string, Type>();
            TranslateManager = new DictionaryResource();
            GlobalTranslateManager = new Dictionary<string, DictionaryResource>();
            GetSerialPorts();
            InitializeSettings();
            // The logger starts only after the saved culture has been applied.
            Logger.Instance();
            try
            {
                // Makes relative paths resolve against the executable's folder; the drivers folder
                // is created if absent, so an empty scan is normal on first run.
                Directory.SetCurrentDirectory(Application.StartupPath);
                string deviceDir = Directory.GetCurrentDirectory() + @"\DeviceDrivers";
                if (!Directory.Exists(deviceDir))
                {
                    Directory.CreateDirectory(deviceDir);
                }
                string[] dllFiles = Directory.GetFiles(deviceDir, "*" + ".dll");
                bool needWH = false;
                foreach (string oneFile in dllFiles)
                {
                    try
                    {
                        // Contains is matched against the full path, so any path holding one of
                        // these names is skipped.
                        if (oneFile.Contains("DeviceManager.dll"))
                            continue;
                        if (oneFile.Contains("CrcModule.dll"))
                            continue;
                        if (oneFile.Contains("xlsgen.dll"))
                            continue;
                        
                        Assembly oneAss = Assembly.LoadFrom(oneFile);
                        object[] isServerAssembly = oneAss.GetCustomAttributes(typeof(AssemblyDescriptionAttribute), false);
                        if (isServerAssembly.Length == 0)
                            continue;
                        // Only assemblies whose first description attribute is exactly "UC Module"
                        // are scanned for types.
                        if (((AssemblyDescriptionAttribute)isServerAssembly[0]).Description != "UC Module")
                            continue;
                        foreach (Type oneClass in oneAss.GetTypes())
                        {
                            try
                            {
                                // A type counts as a server when it has a public field with this
                                // name. Its value keys an empty translation resource; a duplicate
                                // key throws and is swallowed, so the first one stays.
                                if (oneClass.GetField("SERVER_TYPE_NAME") != null)
                                {
                                    try
                                    {
                                        GlobalTranslateManager.Add(oneClass.GetField("SERVER_TYPE_NAME").GetValue(oneClass).ToString(), new DictionaryResource());
                                    }
                                    catch (Exception)
                                    {
                                    }
                                    Type[] paramTypes = new Type[0];
                                    // A public parameterless constructor is needed; without one
                                    // conInfo is null, Invoke throws, and the catch below logs the
                                    // message and skips the type.
                                    ConstructorInfo conInfo = oneClass.GetConstructor(paramTypes);

                                    object conObj = conInfo.Invoke(null);
                                    // One server that needs the warehouse is enough to start it
                                    // after the scan.
                                    needWH |= ((DeviceServer)conObj).WarehouseRequired;

                                    bool insert = true;
                                    bool isDealer = ((DeviceServer)conObj).LicenseRequired;
                                    if (insert)
                                    {
                                        // Keyed by the instance's ToString text; a duplicate
                                        // throws, is logged, and the later type is dropped.
                                        ServerDictionary.Add(conObj.ToString(), oneClass);
                                    }
                                }
                            }
                            catch(Exception ex)
                            {
                                Logger.RegisterMessage(m_DATA, ex.Message);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(m_DATA, ex.Message);
                        // The file path is logged after the error message so the failing DLL can
                        // be found.
                        Logger.RegisterMessage(m_DATA, new Exception(oneFile));
                    }
                }
                // Copies the entries into a new Dictionary in the key order of a SortedDictionary,
                // which uses the default string comparer.
                ServerDictionary = new Dictionary<string, Type>(new SortedDictionary<string, Type>(ServerDictionary));
                // Built only after the server dictionary is final; if the scan throws above, it is
                // not created here.
                ServerManager = new ServerManager();
                if (needWH)
                    WHProInit(true);
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(m_DATA, ex);
            }
            // Runs even when the scan failed; it only starts a background download.
            CheckNewVersion();
            return m_DATA;
        }

        /// <summary>
        /// Uses the fixed "UtilityCenter.config" name and skips startup parameters, the port list
        /// and the driver scan; the warehouse link is always started with warnings shown.
        /// </summary>
        public static GlobalData COMInstance()
        {
            if (m_DATA == null)
            {
                m_DATA = new GlobalData();
            }
            AppWorkingFolder = Application.CommonAppDataPath.Replace(Application.ProductVersion, "");
            ExeConfigurationFileMap CFG = new ExeConfigurationFileMap();
            CFG.ExeConfigFilename = AppWorkingFolder + "UtilityCenter.config";
            try
            {
                Config = ConfigurationManager.OpenMappedExeConfiguration(CFG, ConfigurationUserLevel.None);
            }
            catch (Exception ex)
            {
                File.Delete(CFG.ExeConfigFilename);
                Config = ConfigurationManager.OpenMappedExeConfiguration(CFG, ConfigurationUserLevel.None);
            }
            InitializeSettings();
            Logger.Instance();
            // A translation resource that already exists is kept.
            if (TranslateManager == null)
                TranslateManager = new DictionaryResource();
            WHProInit(true);
            return m_DATA;
        }

        /// <summary>
        /// Set only at the end of a successful Normal initialization.
        /// </summary>
        private static bool _whproInitComplete;
        public static void WHProInit(bool showWarning)
        {
            // Returns early only when a previous run finished and the object still exists; every
            // failure path clears WHPro or the flag, so a later call retries.
            if (_whproInitComplete && WHPro != null)
                return;
              
            try
            {
                WHPro = null;
                WHPro = new WarehousePro();
                WhProInitResult result = WHPro.Init();
                switch (result)
                {
                    // Login failure shows the result name whatever showWarning says and discards
                    // the object.
                    case WhProInitResult.LoginFailed:
                        MessageBox.Show(result.ToString());
                        WHPro = null;
                        break;
                    case WhProInitResult.Normal:
                        // A nomenclature load failure is only reported; the lists below are still
                        // built from whatever was loaded.
                        if (!WHPro.LoadNomenclatures(true))
                            MessageBox.Show("Nomenclature error!");
                        // Each list starts with a single-space entry, so position 0 is blank and
                        // real names start at 1.
                        WHPartners = new List<string>();
                        WHPartners.Add(" ");
                        foreach (DataRow oneRow in ((Nomenclature)WHPro.partners).NomenclatureDataSet.Tables["partners"].Rows)
                        {
                            // Partners with an empty company name are left out; object names are
                            // not filtered, and a DBNull Name fails the string cast and lands in
                            // the outer catch.
                            if (!string.IsNullOrEmpty(oneRow["Company"].ToString()))
                                WHPartners.Add(oneRow["Company"].ToString());
                        }
                        WHObjects = new List<string>();
                        WHObjects.Add(" ");
                        foreach (DataRow oneRow in ((Nomenclature)WHPro.objects).NomenclatureDataSet.Tables["objects"].Rows)
                        {
                            WHObjects.Add((string)oneRow["Name"]);
                        }
                        WHGroups = new List<string>();
                        WHGroups.Add(" ");
                        DataSet goodsGroups = WHPro.dbApp.ExecuteDataset("SELECT goodsgroups.Name FROM goodsgroups", "goodsgroups");

                        if (goodsGroups.Tables[0].Rows.Count > 0)
                        {
                            foreach (DataRow groupRow in goodsGroups.Tables[0].Rows)
                            {
                                WHGroups.Add(groupRow["Name"].ToString());
                            }
                        }
                        // Login runs only after all three lists are built.
                        WHPro.UserLogin();
                        _whproInitComplete = true;
                        break;
                    default:
                        // showWarning affects only this branch; other results leave WHPro null
                        // without setting the flag.
                        if(showWarning)
                            MessageBox.Show(
                                TranslateManager.Localize("WHProNotInstalled") + "\r\n" + result.ToString(),
                                TranslateManager.Localize("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error,
                                MessageBoxDefaultButton.Button1);
                        WHPro = null;
                        break;
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged, and the flag is cleared so the next call tries again.
                Logger.RegisterMessage("GlobalClass", ex);
                _whproInitComplete = false;
            }
        }

        public static void GetSerialPorts()
        {
            // Example: "COM3", "COM10", "/dev/ttyS0" become "3", "10" and "", and the empty entry
            // is then dropped. Replace removes every "COM" occurrence in a name.
            var portNameArray = SerialPort.GetPortNames();
            for (int i = 0; i < portNameArray.Length; i++)
                portNameArray[i] = portNameArray[i].Contains("COM") ? portNameArray[i].Replace("COM", "") : "";
            SerialList = new List<string>(portNameArray).FindAll(item => item.Length != 0);
        }

        public static GlobalData _Instance()
        {
            return m_DATA;
        }

        private static void InitEncodings()
        {
            EncodingDictionary = new Dictionary<string, int>();
            // The empty key maps to 0 as the first entry. Other keys read like "Unicode (UTF-8)
            // (utf-8, 65001)": encoding name, short name and code page.
            EncodingDictionary.Add("", 0);
            // The text is the encoding's own name, as RefreshServerData writes it into the section
            // (Mono's EncodingInfo.DisplayName gives a resource key instead).
            foreach (EncodingInfo info in Encoding.GetEncodings())
            {
                EncodingDictionary.Add(info.GetEncoding().EncodingName + " (" + info.Name + ", " + info.CodePage.ToString() + ")", info.CodePage);
            }
        }

        /// <summary>
        /// Gives "" for null. Example: "+7 (495) 123-45" becomes "749512345". \d matches any
        /// Unicode decimal digit, not only ASCII.
        /// </summary>
        public static string DigitsOnly(object data)
        {
            if (data == null)
                return "";
            string tmp = "";
            string _data = data.ToString();
            try
            {
                Regex rgx = new Regex("[^\\d]");
                tmp = rgx.Replace(_data, "");
            }
            catch (ArgumentException)
            {
            }
            return tmp;
        }

        public static void SetArgs(string[] args)
        {
            Parameters = new StartupParameters(args);            
        }

        /// <summary>
        /// Always returns false at once; any result arrives later through the completion handler.
        /// </summary>
        public static bool CheckNewVersion()
        {
            string url = "http://vendor.example/RU/%D0%9F%D1%80%D0%BE%D0%B3%D1%80%D0%B0%D0%BC%D0%BC%D0%B0-%D0%B0%D0%B2%D1%82%D0%BE%D0%BC%D0%B0%D1%82%D0%B8%D0%B7%D0%B0%D1%86%D0%B8%D1%8F-Utility-Center";
            try
            {
                using (WebClient client = new WebClient())
                {
                    var postData = new System.Collections.Specialized.NameValueCollection();
                    Uri realUrl = new Uri(url);

                    client.Encoding = System.Text.Encoding.UTF8;
                    // The handler is attached before the download starts, so a fast completion is
                    // not missed.
                    client.DownloadStringCompleted += new DownloadStringCompletedEventHandler(WebClientOnDownloadStringCompleted);
                    client.DownloadStringAsync(realUrl);
                }
                
            }
            catch (Exception ex)
            {
            }
            return false;
        }

        private static void WebClientOnDownloadStringCompleted(object sender, DownloadStringCompletedEventArgs downloadStringCompletedEventArgs)
        {
            try
            { 
                // Result throws when the download failed or was cancelled; the catch then leaves
                // Version, BuildDate and NewVersionInfo unchanged.
                string result = downloadStringCompletedEventArgs.Result;
                // Each value starts a fixed distance past its marker text. Example: a version
                // marker at index 1000 gives start 1034, and 8 characters are read; the date is
                // read as 10 characters the same way. A page too short for these reads makes
                // Substring throw into the catch.
                int ver = result.IndexOf("Версия:") + 34;
                int date = result.IndexOf("Дата:") + 32;
                string version = result.Substring(ver, 8);
                string buildDate = result.Substring(date, 10);
                Version = version;
                BuildDate = buildDate;
                // Combined as version, a slash, then build date.
                NewVersionInfo = version + "/" + buildDate;
            }
            catch
            {
                
            }
        }
    }
}
