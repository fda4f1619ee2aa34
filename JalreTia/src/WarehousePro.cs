/*
 * Starts a back-end session and provides shared helpers that work on it. Init finds connection
 * settings in one of two places: an App.config under a registry-recorded install path, or a
 * fallback .exe.config in the user's application data folder. It then fixes the thread culture,
 * opens the databases through LoadBase, loads the configuration and users, logs in and constructs
 * the nomenclature objects without filling them. LoadNomenclatures or a LoadGoods overload must
 * run afterwards, and CreateBarcodeDictionary needs goods already loaded. The other methods choose
 * the displayed sale price, check operation rights and work out document numbers from the config,
 * goods, objects and activeUser that Init prepares.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Globalization;
using System.Windows.Forms;
using System.Data;
using Telbebex.Common;
using Telbebex.Common.CommonModule;
using Telbebex.Common.Help;
using JalreTia.Managers;
using Telbebex.Nomenclatures;
using Telbebex.Operations;
using Telbebex.Setup;
using Telbebex.Data;

namespace JalreTia
{
    /// <summary>
    /// Holds the connections, configuration, active user and nomenclature lists for one session;
    /// other code reaches a shared instance through GlobalData.WHPro.
    /// </summary>
    public class WarehousePro
    {
        /// <summary>
        /// Product code that DatabaseValidation looks for in the ProductID column of the system
        /// table; without a matching row the database is reported as a different product.
        /// </summary>
        const Int16 productID = 16;
        /// <summary>
        /// Version the database must report; DatabaseValidation compares strings, so "3.07" and
        /// "3.070" count as different.
        /// </summary>
        private string productVersion = "3.07";
        /// <summary>
        /// Filled by DatabaseValidation with the version read from the database; stays empty until
        /// that runs.
        /// </summary>
        private string currentProductVersion = "";

        #region Properties

        /// <summary>
        /// Created in Init, either from App.config in the install path or filled by hand from the
        /// fallback settings; other methods read the object ID, active user and numbering options
        /// from it.
        /// </summary>
        public Configuration config;

        /// <summary>
        /// Main connection used by every query in this class; assigned by LoadBase.
        /// </summary>
        public Database dbApp;

        /// <summary>
        /// Replication connection; LoadBase makes it the same object as dbApp unless a separate
        /// replication server remains configured.
        /// </summary>
        public Database dbRepl;

        /// <summary>
        /// UserLogin sets its ID to 1 and ChangeUser(int) replaces it; each time its ID is copied
        /// into config.ActiveUserID.
        /// </summary>
        public TUser activeUser;

		/// <summary>
		/// Maps each non-blank barcode or catalog code to a good ID; null until
		/// CreateBarcodeDictionary runs.
		/// </summary>
		public Dictionary<string, int> barcodesDictionary;

        /// <summary>
        /// Constructed by Init but empty until a LoadGoods overload runs; its DisplayPriceOut
        /// decides which price GetPriceOut returns.
        /// </summary>
        public Goods goods;

        public Partners partners;

        public Objects objects;

        public Users users;

        public Groups groups;

        public VATGroup vatgroups;

        public Order order;

        public Sale sale;

        public Refund refund;

        public Delivery delivery;

        public Transfer transfer;

        public WriteOff writeoff;

        public Waste waste;

        public Revision revision;

        public Payments payments;

        public ProductionStandard production;

        /// <summary>
        /// Company from the default registration row; stays null when no row has isdefault = -1.
        /// </summary>
        public string RegistrationFirm;

        /// <summary>
        /// File path for Access databases and database name for all other types, set at the end of
        /// Init.
        /// </summary>
        public string DatabaseName;

        #endregion Properties

        #region Methods

        /// <summary>
        /// Returns LoginFailed only when UserLogin fails. It returns Error for a missing config
        /// file, a failed connection or any exception, and Normal once every step has run.
        /// </summary>
        public WhProInitResult Init()
        {
            try
            {
                string sInstallPath = "";
                Microsoft.Win32.RegistryKey keyWhPro = null;
                // The native registry view is tried first; on a 64-bit system a 32-bit install may
                // be visible only under the Wow6432Node path below.
                keyWhPro = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Telbebex\Warehouse Pro");
                if (keyWhPro == null) //64-bit system
                {
                    keyWhPro = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Telbebex\Warehouse Pro");
                }
                if (keyWhPro == null) //WhPro not installed - try to use the POS Config
                {
                    Environment.SpecialFolder folder = Environment.SpecialFolder.ApplicationData;
                    // The fallback settings come from an application config file in the current
                    // user's roaming application data folder, not from an install directory.
                    string strPath = Environment.GetFolderPath(folder) + "\\Obrarix\\IncoPOS\\";
                    string sCfgFile = Path.Combine(strPath, "IncoPOS.exe.config");
                    if (File.Exists(sCfgFile))
                    {
                        this.config = new Telbebex.Setup.Configuration();
                        // The fallback always assumes a NETBASE connection, whatever type an
                        // installed configuration would name.
                        this.config.DatabaseType = TDBAccessType.NETBASE;
                        System.Configuration.ExeConfigurationFileMap fileMap =
                            new System.Configuration.ExeConfigurationFileMap();
                        fileMap.ExeConfigFilename = sCfgFile;
                        try
                        {
                            // Open the configuration file and retrieve 
                            // the connectionStrings section.
                            System.Configuration.Configuration config =
                                System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(fileMap,
                                    System.Configuration.ConfigurationUserLevel.None);
                            System.Configuration.AppSettingsSection settings = config.AppSettings;                            

                            // Get Database connection
                            string serverName = settings.Settings["DbServer"].Value;
                            string databaseName = settings.Settings["DbDatabase"].Value;
                            string usern = settings.Settings["DbUser"].Value;
                            string passw = settings.Settings["DbPassword"].Value;
                            // The stored password is encrypted, so it is decrypted before going
                            // into the configuration; any exception while reading these four
                            // settings ends Init with Error.
                            passw = Encryption.DecryptConfigurationValue(passw);
                            this.config.DatabaseName = databaseName;
                            this.config.ServerName = serverName;
                            this.config.UserPassword = passw;
                            this.config.UserName = usern;

                        }
                        catch (Exception exp)
                        {
                            Logger.RegisterMessage(this, exp.Message);
                            return WhProInitResult.Error;
                        }
                    }
                    else
                    {
                        Logger.RegisterMessage(this, "No Config File!");
                        return WhProInitResult.Error;
                    }
                }
                else //WhPro installed, proceed with the normal load
                {
                    try
                    {
                        // A missing Install Path value defaults to C:\, so App.config is then
                        // looked for directly under C:\.
                        sInstallPath = keyWhPro.GetValue("Install Path", @"C:\").ToString();
                        this.config = new Telbebex.Setup.Configuration(Path.Combine(sInstallPath, "App.config"));
                    }
                    catch (Exception)
                    {
                        // Any failure to build the configuration from App.config falls through to
                        // the same user-level fallback used when the registry key is missing.
                        Environment.SpecialFolder folder = Environment.SpecialFolder.ApplicationData;
                        string strPath = Environment.GetFolderPath(folder) + "\\Obrarix\\IncoPOS\\";
                        string sCfgFile = Path.Combine(strPath, "IncoPOS.exe.config");
                        if (File.Exists(sCfgFile))
                        {
                            this.config = new Telbebex.Setup.Configuration();
                            this.config.DatabaseType = TDBAccessType.NETBASE;
                            System.Configuration.ExeConfigurationFileMap fileMap =
                                new System.Configuration.ExeConfigurationFileMap();
                            fileMap.ExeConfigFilename = sCfgFile;
                            try
                            {
                                System.Configuration.Configuration config =
                                    System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(fileMap,
                                        System.Configuration.ConfigurationUserLevel.None);
                                System.Configuration.AppSettingsSection settings = config.AppSettings;                                

                                // Get Database connection
                                string serverName = settings.Settings["DbServer"].Value;
                                string databaseName = settings.Settings["DbDatabase"].Value;
                                string usern = settings.Settings["DbUser"].Value;
                                string passw = settings.Settings["DbPassword"].Value;
                                passw = Encryption.DecryptConfigurationValue(passw);
                                this.config.DatabaseName = databaseName;
                                this.config.ServerName = serverName;
                                this.config.UserPassword = passw;
                                this.config.UserName = usern;
                            
                            }
                            catch (Exception exp2)
                            {
                                Logger.RegisterMessage(this, exp2.Message);
                                return WhProInitResult.Error;
                            }
                        }
                        else
                        {
                            Logger.RegisterMessage(this, "No Config File!");
                            return WhProInitResult.Error;
                        }
                    }
                }

                // From here on, number and date formatting on this thread uses a dot decimal
                // separator, dd.MM.yyyy dates and HH:mm:ss times, so 1234.5 formats as "1234.5"
                // whatever the machine's regional settings.
                CultureInfo ci = new CultureInfo("en-US");
                ci.NumberFormat.NumberDecimalSeparator = ".";
                ci.NumberFormat.CurrencyDecimalSeparator = ".";
                ci.NumberFormat.NegativeSign = @"-";
                ci.DateTimeFormat.DateSeparator = @".";
                ci.DateTimeFormat.ShortDatePattern = @"dd.MM.yyyy";
                ci.DateTimeFormat.LongDatePattern = @"dd.MM.yyyy";
                ci.DateTimeFormat.TimeSeparator = @":";
                ci.DateTimeFormat.ShortTimePattern = @"HH:mm:ss";
                ci.DateTimeFormat.LongTimePattern = @"HH:mm:ss";
                System.Threading.Thread.CurrentThread.CurrentCulture = ci;

                #region Database

                // LoadBase must run before config.Load and the users list, because both read
                // through dbApp.
                if (!this.LoadBase())
                {
                    return WhProInitResult.Error;
                }

                #endregion

                this.config.Load(this.dbApp);

                // Users are loaded before login so that ChangeUser(int) can look them up later;
                // UserLogin itself always succeeds.
                this.users = new Telbebex.Nomenclatures.Users(this.dbApp, this.dbApp, ref config);
                this.users.Load(false, false);
                if (!UserLogin())
                {
                    return WhProInitResult.LoginFailed;
                }

                // These objects are only constructed here; their data is read later by
                // LoadNomenclatures or LoadGoods.
                this.goods = new Goods(this.dbApp, this.dbApp, ref config);
                this.partners = new Partners(this.dbApp, this.dbApp, ref config);
                this.objects = new Objects(this.dbApp, this.dbApp, ref config);
                this.groups = new Groups(this.dbApp, this.dbApp, "goodsgroups", "goods");
                vatgroups = new VATGroup(this.dbApp, this.dbApp, ref config);
                DataSet regDS = this.dbApp.ExecuteDataset("SELECT company FROM registration WHERE isdefault = -1");
                if (regDS.Tables[0].Rows.Count > 0)
                {
                    // If several rows are marked default, only the company of the first returned
                    // row is kept.
                    this.RegistrationFirm = regDS.Tables[0].Rows[0][0].ToString(); 
                }
                this.DatabaseName = (dbApp.DatabaseType == Database.DatabaseTypes.ACCESS) ? dbApp.DatabasePath : dbApp.DatabaseName;

                return WhProInitResult.Normal;
            }
            catch (Exception exp)
            {
                Logger.RegisterMessage(this, exp);
                return WhProInitResult.Error;
            }
        }

        /// <summary>
        /// Loads goods for the configured object with all items shown, then partners, objects,
        /// groups and VAT groups in that order. The barcode dictionary is built last because it
        /// reads the goods table just loaded. If any step throws, the message is logged and false
        /// is returned, so earlier lists can stay loaded while later ones are not.
        /// </summary>
        public bool LoadNomenclatures(Boolean createDictionary)
        {
            try
            {
                Int32 objectID = this.config.GetObjectID();
                if (objectID == 0)
                {
                    objectID = 1;
                }
                this.LoadGoods();
                this.partners.Load();
                this.objects.Load();
                this.groups.Load();
                this.vatgroups.Load();
                if (createDictionary)
                {
                    this.CreateBarcodeDictionary();
                }
                return true;
            }
            catch (Exception exp)
            {
                Logger.RegisterMessage(this, exp.Message);
                return false;
            }
        }

        /// <summary>
        /// Rebuilds the lookup on every call. For each good it checks the three barcode columns and
        /// then the three catalog columns, skipping blank or whitespace-only values. A code that is
        /// already present keeps its first good: if goods 7 and 9 both carry "123" and 7 comes
        /// first, "123" maps to 7.
        /// </summary>
        public void CreateBarcodeDictionary()
        {
            this.barcodesDictionary = new Dictionary<string, int>(1000);
            DataTable goodsTable = goods.NomenclatureDataSet.Tables["goods"];
            int goodID;
            string barcode;
            foreach (System.Data.DataRow row in goods.NomenclatureDataSet.Tables["goods"].Rows)
            {
                goodID = (int)row["ID"];
                barcode = "";
                try
                {
                    barcode = row["Barcode1"].ToString();
                    if ((barcode.Trim() != "") && !this.barcodesDictionary.ContainsKey(barcode))
                    {
                        this.barcodesDictionary.Add(barcode, goodID);
                    }
                    barcode = row["Barcode2"].ToString();
                    if ((barcode.Trim() != "") && !this.barcodesDictionary.ContainsKey(barcode))
                    {
                        this.barcodesDictionary.Add(barcode, goodID);
                    }
                    barcode = row["Barcode3"].ToString();
                    if ((barcode.Trim() != "") && !this.barcodesDictionary.ContainsKey(barcode))
                    {
                        this.barcodesDictionary.Add(barcode, goodID);
                    }
                    barcode = row["Catalog1"].ToString();
                    if ((barcode.Trim() != "") && !this.barcodesDictionary.ContainsKey(barcode))
                    {
                        this.barcodesDictionary.Add(barcode, goodID);
                    }
                    barcode = row["Catalog2"].ToString();
                    if ((barcode.Trim() != "") && !this.barcodesDictionary.ContainsKey(barcode))
                    {
                        this.barcodesDictionary.Add(barcode, goodID);
                    }
                    barcode = row["Catalog3"].ToString();
                    if ((barcode.Trim() != "") && !this.barcodesDictionary.ContainsKey(barcode))
                    {
                        this.barcodesDictionary.Add(barcode, goodID);
                    }
                }
                catch (Exception)
                {
                    // An exception on one row is logged with the good ID and the code being read,
                    // shown in a message box, and the loop moves on to the next row; codes from
                    // that row added before the failure stay in the dictionary.
                    Logger.RegisterMessage(this, goodID.ToString() + ":" + barcode);
                    MessageBox.Show(barcode, "Barcode Error");
                }
                
            }
        }

        /// <summary>
        /// Loads goods for the configured object and passes showAll to goods.Load. An unset object
        /// ID of 0 becomes 1 and is written back to the config, so later calls see 1. Any exception
        /// is swallowed and reported only as false.
        /// </summary>
        public bool LoadGoods(bool showAll)
        {
            try
            {
                Int32 objectID = this.config.GetObjectID();
                if (objectID == 0)
                {
                    objectID = 1;
                }
                this.config.SetObjectID(objectID);
				this.goods.Load(objectID, showAll);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Same as LoadGoods(bool) with showAll fixed to true.
        /// </summary>
        public bool LoadGoods()
        {
            try
            {
                Int32 objectID = this.config.GetObjectID();
                if (objectID == 0)
                {
                    objectID = 1;
                }
                this.config.SetObjectID(objectID);
                this.goods.Load(objectID, true);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Loads goods for the given object instead of the configured one and stores it as the new
        /// configured object; 0 again becomes 1.
        /// </summary>
        public bool LoadGoods(Int32 objectID)
        {
            try
            {
                if (objectID == 0)
                {
                    objectID = 1;
                }
                this.config.SetObjectID(objectID);
                this.goods.Load(objectID, true);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Performs no credential check: it sets the active user ID to 1, copies it to the config
        /// and reports success, so Init always gets past login.
        /// </summary>
        public bool UserLogin()
        {
            this.activeUser.ID = 1;
            this.config.ActiveUserID = this.activeUser.ID;
            return true;
        }

        /// <summary>
        /// Reloads goods for the configured object. On failure it shows a message that the goods
        /// could not be loaded for the selected user, writes the user captured on entry back to
        /// activeUser and config.ActiveUserID, and returns false.
        /// </summary>
        public bool ChangeUser()
        {
            TUser past = this.activeUser;
            if (this.LoadGoods())
            {
                return true;
            }
            else
            {
                MessageBox.Show("Грешка при зареждането на стоките за избрания потребител!", "Смяна на потребителя", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                this.activeUser = past;
                this.config.ActiveUserID = this.activeUser.ID;
                return false;
            }
        }

        /// <summary>
        /// Switches the active user only when users.Find returns LocatedAndSuccessed, taking the
        /// found record from users.User; any other result leaves the user unchanged and returns
        /// false.
        /// </summary>
        public bool ChangeUser(int userID)
        {
            if (users.Find(userID) == INomenclature.SearchResultsType.LocatedAndSuccessed)
            {
                this.activeUser = this.users.User;
                this.config.ActiveUserID = this.activeUser.ID;
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Builds dbApp and dbRepl from the config according to the database type. Returns true
        /// only when every required connection test passes; any exception gives false.
        /// </summary>
        private bool LoadBase()
        {
            try
            {
                // A replication server equal to the main server is cleared, so no second
                // connection to the same server is opened.
                if (this.config.ServerName == this.config.ReplicationServerName)
                {
                    this.config.ReplicationServerName = string.Empty;
                }
                switch (this.config.DatabaseType)
                {
                    // Access is file based, so the replication connection is simply the main one.
                    case TDBAccessType.ACCESS: //0 - access
                        this.dbApp = new Database(this.config.DatabasePath);
                        this.dbRepl = this.dbApp;
                        break;
                    case TDBAccessType.SQL: //1 - sql
                    case TDBAccessType.MSDE:
                        this.dbApp = new Database(this.config.ServerName, this.config.UserName, this.config.UserPassword,
                            this.config.DatabaseName, Database.DatabaseTypes.SQL);
                        if (this.config.ReplicationServerName.Trim() == string.Empty)
                        {
                            this.dbRepl = this.dbApp;
                        }
                        else
                        {
                            this.dbRepl = new Database(this.config.ReplicationServerName, this.config.UserName, this.config.UserPassword,
                                this.config.DatabaseName, Database.DatabaseTypes.SQL);
                        }
                        break;
                    case TDBAccessType.NETBASE: //2 - netbase
                        this.dbApp = new Database(this.config.ServerName, this.config.UserName, this.config.UserPassword,
                            this.config.DatabaseName, Database.DatabaseTypes.NETBASE);
                        if (this.config.ReplicationServerName.Trim() == string.Empty)
                        {
                            this.dbRepl = this.dbApp;
                        }
                        else
                        {
                            this.dbRepl = new Database(this.config.ReplicationServerName, this.config.UserName, this.config.UserPassword,
                                this.config.DatabaseName, Database.DatabaseTypes.NETBASE);
                        }
                        break;
                    case TDBAccessType.ORACLE: //4 - oracle
                        // For Oracle, a non-empty database name replaces the user name, so both
                        // connections log in under the database name.
                        if (this.config.UserName != this.config.DatabaseName && this.config.DatabaseName != string.Empty)
                        {
                            this.config.UserName = this.config.DatabaseName;
                        }
                        this.dbApp = new Database(this.config.ServerName, this.config.UserName, this.config.UserPassword,
                            this.config.DatabaseName, Database.DatabaseTypes.ORACLE, this.config.OracleSID);
                        if (this.config.ReplicationServerName.Trim() == string.Empty)
                        {
                            this.dbRepl = this.dbApp;
                        }
                        else
                        {
                            this.dbRepl = new Database(this.config.ReplicationServerName, this.config.UserName, this.config.UserPassword,
                                this.config.DatabaseName, Database.DatabaseTypes.ORACLE, this.config.OracleSID);
                        }
                        break;
                    default:
                        break;
                }
                // The replication test runs only after the main test succeeds, and only for
                // non-Access types that still have a replication server; otherwise dbRepl is dbApp
                // and needs no second test.
                bool isConnected = this.dbApp.TestConnection();

                // Test the Replication Database Connection, if it is needed
                if (isConnected 
                    && this.config.DatabaseType != TDBAccessType.ACCESS 
                    && this.config.ReplicationServerName.Trim() != string.Empty)
                {
                    isConnected = this.dbRepl.TestConnection();
                }

                if (!isConnected)
                {
                    return false;
                }
                else
                {
                    // These options are actual for the Direct Connection to the Server (through TCP/IP networking).

                    this.dbApp.UseThreading = this.config.UseThreading;
                    // Threading and transaction options are applied only once the connections are
                    // known to work.
                    this.dbApp.UseTransactions = this.config.UseTransactions;
                    string databaseName = (this.config.DatabaseType == TDBAccessType.ACCESS ? this.config.DatabasePath : this.config.DatabaseName);

                    return true;
                }                
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Checks the connected database against productID and productVersion. It returns
        /// DifferentProduct when the system table has no row with that product ID, and
        /// DifferentVersion when the Version read differs from productVersion. Either query
        /// throwing, including a null scalar whose ToString fails, gives Unknown; otherwise the
        /// result is Correct.
        /// </summary>
        private ValidateDB DatabaseValidation()
        {
            string strSqlCommand;
            Object obj;
            string strTableName = "system";
            try
            {
                strSqlCommand = "SELECT COUNT(ProductID) FROM [" + strTableName + "]" + " WHERE ProductID=" + WarehousePro.productID;
                obj = this.dbApp.ExecuteScalar(strSqlCommand);
                if (obj.ToString() == "0")
                {
                    return ValidateDB.DifferentProduct;
                }
                // This query has no WHERE clause, so the Version of whichever row the database
                // returns first is the one compared.
                strSqlCommand = "SELECT Version FROM [" + strTableName + "]";
                obj = this.dbApp.ExecuteScalar(strSqlCommand);
                currentProductVersion = obj.ToString();
                if (currentProductVersion != productVersion)
                {
                    return ValidateDB.DifferentVersion;
                }
            }
            catch
            {
                return ValidateDB.Unknown;
            }
            return ValidateDB.Correct;
        }

        /// <summary>
        /// Uses the object's price group directly, with no partner taken into account.
        /// </summary>
        public void SetDisplayPriceOut(ref TObject obj)
        {
            this.goods.DisplayPriceOut = obj.PriceGroup;
        }

        public void SetDisplayPriceOut(ref TPartner partner, ref TObject obj)
        {
            // The partner's group wins, except that a partner on Price2 takes the object's group
            // when the object uses a different one. For example, partner Price2 with object Price4
            // gives Price4, while partner Price1 with object Price4 gives Price1.
            GoodPriceGroup newValue = partner.PriceGroup; // Цена за договорен клиент, независимо дали обекта ГП помага!
            if (
                partner.PriceGroup == GoodPriceGroup.Price2 // Цена за свободен клиент
                && obj.PriceGroup != GoodPriceGroup.Price2 // Ако е избрана различна цена от основна за обекта!
                ) 
            {
                newValue = obj.PriceGroup;
            }
            this.goods.DisplayPriceOut = newValue;
        }

        public void SetDisplayPriceOut()
        {
            // The selected object and partner are read from the shared instance in
            // GlobalData.WHPro, and the two-argument overload is applied on that instance rather
            // than on this one.
            TObject selectedObject = GlobalData.WHPro.objects.Object; // Обект / Каса
            TPartner selectedPartner = GlobalData.WHPro.partners.Partner; // Корпоративен клиент

            GlobalData.WHPro.SetDisplayPriceOut(ref selectedPartner, ref selectedObject);
        }

        public double GetPriceOut(TGood currentItem) 
        {
            // Maps goods.DisplayPriceOut to the matching PriceOut field of the item; any group
            // outside Price1 to Price10 falls back to PriceOut2.
            switch (this.goods.DisplayPriceOut)
            {
                case GoodPriceGroup.Price2: // Дребидребии - Свободен клиент
                    return currentItem.PriceOut2;
                case GoodPriceGroup.Price1: // На едро - Договорен клиент
                    return currentItem.PriceOut1;
                case GoodPriceGroup.Price3:
                    return currentItem.PriceOut3;
                case GoodPriceGroup.Price4:
                    return currentItem.PriceOut4;
                case GoodPriceGroup.Price5:
                    return currentItem.PriceOut5;
                case GoodPriceGroup.Price6:
                    return currentItem.PriceOut6;
                case GoodPriceGroup.Price7:
                    return currentItem.PriceOut7;
                case GoodPriceGroup.Price8:
                    return currentItem.PriceOut8;
                case GoodPriceGroup.Price9:
                    return currentItem.PriceOut9;
                case GoodPriceGroup.Price10:
                    return currentItem.PriceOut10;
                default:
                    return currentItem.PriceOut2;
            }
        }

        public bool CheckUserRights(OperationTypes operationType)
        {
            string controlName;
            // Only sales, deliveries and transfers are recognised; every other operation type
            // returns false at once.
            switch (operationType)
            {
                case OperationTypes.Sale:
                    controlName = "mnuOperSales";
                    break;
                case OperationTypes.Delivery:
                    controlName = "mnuOperDeliveries";
                    break;
                case OperationTypes.Transfer:
                    controlName = "mnuOperTransfer";
                    break;
                default:
                    return false;
            }
            // A row for this user naming either the operation's menu control or the whole
            // mnuOperations menu means the operation is denied, so the method returns true only
            // when no such row is found.
            string sqlGetRights =
                string.Format("SELECT ID FROM userssecurity WHERE UserID={0} AND ControlName IN ('{1}','mnuOperations')",
                this.activeUser.ID, controlName);
            object obj = null;
            try
            {
                obj = this.dbApp.ExecuteScalar(sqlGetRights);
            }
            catch { }
            return (obj == null);
        }

        /// <summary>
        /// Data Base retrieve last number, validated and eventually incremented
        /// </summary>
        /// <returns></returns>
        public int GetSupposedNextAcct(MIOperation operationType)
        {
            // Starts from the highest existing number for this operation type plus one, counted
            // per object when DocsByObjects is set; if no such document exists, MAX yields NULL
            // and the number becomes 1.
            int folderThreshold = 1000000;
            string sql = "SELECT MAX(Acct) + 1 FROM operations WHERE OperType = " + ((int)operationType).ToString();
            if (this.config.DocsByObjects)
            {
                sql += " AND ObjectID = " + this.objects.Object.ID.ToString();
            }

            object maxAcct = this.dbApp.ExecuteScalar(sql);
            int acct = (maxAcct == null || maxAcct is DBNull) ? 1 : (int)maxAcct;

            // With per-object numbering, a number still below 1,000,000 is moved into the first
            // million-wide block that has no documents of this type in any object. For example, if
            // 1,000,000 to 1,999,999 is used and 2,000,000 to 2,999,999 is empty, acct becomes
            // 2,000,001.
            if (this.config.DocsByObjects && acct < folderThreshold)
            {
                int freeStartNumber = this.GetFreeStartNumber(operationType);

                // 0 means all nine blocks already hold documents, so the number from MAX is kept.
                if (freeStartNumber != 0)
                {
                    acct = freeStartNumber;
                    try
                    {
                        // The chosen number is recorded in nextacct with an OR prefix; a failing
                        // insert is ignored and the number is still returned.
                        this.dbApp.ExecuteNonQuery("INSERT INTO nextacct (NextAcct) VALUES ('OR" + acct.ToString() + "')");
                    }
                    catch (Exception)
                    {
                    }
                }

            }
            return acct;
        }

        /// <summary>
        /// Checks the blocks starting at 1,000,000 through 9,000,000 and returns the start of the
        /// first empty block plus one. For example, it returns 3,000,001 when only the first two
        /// blocks hold documents, and 0 when all nine do.
        /// </summary>
        private int GetFreeStartNumber(MIOperation operationType)
        {

            int folderThreshold = 1000000;

            for (int i = 1; i < 10; i++)
            {
                if (!this.IsNumberUsed(i * folderThreshold, operationType))
                {
                    return i * folderThreshold + 1;
                }
            }
            
            return 0;
        }

        /// <summary>
        /// Reports whether any operation of this type, across all objects, has an Acct from number
        /// to number + 999,999 inclusive; for example, 2,000,000 checks 2,000,000 through
        /// 2,999,999.
        /// </summary>
        public bool IsNumberUsed(int number, MIOperation operationType)
        {
            DataSet ds = this.dbApp.ExecuteDataset("SELECT ID FROM operations" + 
                " WHERE OperType = " + ((int)operationType).ToString() +
                " AND Acct BETWEEN " + number.ToString() + " AND " + (number + 999999).ToString(), 
                "operations");
            
            return (ds.Tables[0].Rows.Count > 0);
        } 
        #endregion Methods
    }
}
