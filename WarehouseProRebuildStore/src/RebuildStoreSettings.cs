/*
 * Settings dialog that chooses a database back end (an Access file, MySQL or SQL Server), lists
 * the matching databases found on a server, lets the user check one or several of them and, in
 * single-database mode, a location, and then writes the choice into the assembly's .config file.
 * The caller sets the Active* properties and NewConfig before the form loads. The Load handler
 * reads them together with the file's appSettings, fills the controls, and calls ConnectionCheck;
 * on success it calls LoadDbsListView and, in single-database mode, LoadObjests and
 * SelectObjectBasedOnConfig. Shared fields such as dataBaseType, activeDatabase, multyDatbases and
 * selectedObjectid carry state between the event handlers, and SaveConfiguration collects the
 * choice through GetSelectedDatabases. dataBaseType is 0 for Access, 1 for SQL Server and 2 for
 * MySQL, which is not the order of the entries in the type combo box.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

using System.Reflection;
using System.Configuration;
using System.IO;
using System.Data.SqlClient;
using System.Data.OleDb;
using MySql.Data.MySqlClient;

using JalreTia.Managers;
using Telbebex.Common;

namespace WarehouseProRebuildStore
{
    public partial class RebuildStoreSettings : Form
    {
        #region Vars and Constructor
        /// <summary>
        /// Language code set by the caller. Load recognises "bg", "ro", "ru" and "en"; any other
        /// value leaves the designer captions and empty message texts.
        /// </summary>
        private string language;
        /// <summary>
        /// Server connection values used by LoadDbsListView, ConnectionCheck and LoadObjests. They
        /// come from the caller, from the config file in Load, or from the text boxes when the load
        /// button is clicked.
        /// </summary>
        private string serverAddress;
        private string serverUser;
        /// <summary>
        /// Held in plain text in memory; the config file holds it in the form produced by
        /// Crypto.EncryptText and is read back with Crypto.DecryptText.
        /// </summary>
        private string serverPassword;
        /// <summary>
        /// Back-end code: 0 is Access, 1 is SQL Server and 2 is MySQL, and Load also handles -2 by
        /// clearing the type combo. Every load, save and check method branches on this value.
        /// </summary>
        private int dataBaseType;
        /// <summary>
        /// The single active database: the .mdb path for Access, otherwise one database name.
        /// LoadObjests and the Access connection check read from it.
        /// </summary>
        private string activeDatabase;
        /// <summary>
        /// True when several databases may be checked. It switches the behaviour of
        /// dbList_ItemCheck and GetSelectedDatabases and decides whether the location controls are
        /// used.
        /// </summary>
        private bool multyDatbases;
        /// <summary>
        /// True when the caller supplies the server settings; in that case the server fields and
        /// the type combo are locked.
        /// </summary>
        private bool whprosettings;
        /// <summary>
        /// Backs NewConfig. When it is false, none of the four setup branches in Load run.
        /// </summary>
        private bool needconfig;
        /// <summary>
        /// Id of the chosen location. -2 is the value of the all-locations entry that LoadObjests
        /// puts first, and multi mode always saves -2.
        /// </summary>
        private int selectedObjectid;
        /// <summary>
        /// Names split from the saved Databases setting by LoadDatabasesConfig. LoadDbsListView
        /// reads its Length in multi mode, so it must be set before a multi-mode list load.
        /// </summary>
        private string[] selectedDatabases;
        /// <summary>
        /// Pipe-joined names of the checked databases, built by GetSelectedDatabases and written to
        /// the Databases setting for server back ends.
        /// </summary>
        string activeDatabases = "";
        #region text vars
        /// <summary>
        /// Localised message texts filled in by Load according to language; they stay empty for an
        /// unrecognised code.
        /// </summary>
        string saveMessageText = "";
        string testConnMessageText = "";
        string allobjectsText = "";
        string errormessageText = "";
        string selectDbMessageText = "";
        string selectLocationMessageText = "";
        #endregion
        /// <summary>
        /// The caller sets these before showing the form. Load reads the backing fields, so values
        /// assigned after the form has loaded do not rerun its setup.
        /// </summary>
        public String ActiveLanguage { get { return language; } set { language = value; } }
        public String ActiveServerAddress { get { return serverAddress; } set { serverAddress = value; } }
        public String ActiveServerUser { get { return serverUser; } set { serverUser = value; } }
        public String ActiveServerPassword { get { return serverPassword; } set { serverPassword = value; } }
        public int ActiveDatabaseType { get { return dataBaseType; } set { dataBaseType = value; } }
        public String ActiveDatabaseName { get { return activeDatabase; } set { activeDatabase = value; } }
        public bool ActiveMultyDatabases { get { return multyDatbases; } set { multyDatbases = value; } }
        public bool ActiveWhproSetting { get { return whprosettings; } set { whprosettings = value; } }
        /// <summary>
        /// Turns on the setup branches in Load; which branch runs depends on ActiveMultyDatabases
        /// and ActiveWhproSetting.
        /// </summary>
        public bool NewConfig { get { return needconfig; } set { needconfig = value; } }
        
        public RebuildStoreSettings()
        {
            // Creates the controls and wires the handlers, including RebuildStoreSettings_Load,
            // where the setup is done.
            InitializeComponent();
        }
        #endregion

        /// <summary>
        /// gets the selected databases from the database list
        /// </summary>
        private void GetSelectedDatabases()
        {
            // Copies the user's choice into activeDatabase for Access or into activeDatabases for
            // server back ends. It does not report failure, which is why SaveConfiguration repeats
            // the empty-selection test after calling it.
            string checkedDatabase;
            if (dataBaseType == 0)
            {
                // For Access the path text box is the selection; an empty box gives an empty
                // database path.
                activeDatabase = tbdbAccessPath.Text;
            }
            else
            {

                if (multyDatbases)
                {
                    // Reset before joining so that a second save does not append to the earlier
                    // list.
                    activeDatabases = "";
                    if (dbList.CheckedItems.Count == 0)
                    {
                        // With nothing checked, the user is told and activeDatabases stays empty.
                        MessageBox.Show(selectDbMessageText);
                        return;
                    }
                    else
                    {
                        foreach (object checkedDB in dbList.CheckedItems)
                        {
                            checkedDatabase = (string)checkedDB;
                            activeDatabases += checkedDatabase + "|";
                        }
                        // Drops the trailing separator: checking "A" and "B" builds "A|B|", which
                        // becomes "A|B".
                        activeDatabases = activeDatabases.Substring(0, activeDatabases.Length - 1);
                    }
                }
                else
                {
                    // In single mode the last checked item wins, although dbList_ItemCheck
                    // normally leaves at most one item checked. If none is checked,
                    // activeDatabases keeps its previous value.
                    foreach (object checkedDB in dbList.CheckedItems)
                    {
                        checkedDatabase = (string)checkedDB;
                        activeDatabases = checkedDatabase;
                    }
                }

            }
        }

        /// <summary>
        /// Loads Database selection list
        /// </summary>
        private void LoadDbsListView()
        {

            // Rebuilds dbList from the server for SQL Server (1) or MySQL (2); for Access the list
            // is only cleared. Because the list is cleared first and one item is added per row,
            // item index i matches row i, and the SetItemChecked(i, ...) calls below rely on this.
            dbList.Items.Clear();
            if (dataBaseType == 1)
            {
                SqlConnection srcServerConnection = new SqlConnection();
                SqlCommand srcCommand = new SqlCommand();
                DataTable dtSchemaTable = new DataTable();

                try
                {

                    // Connects to master with the current server fields, which must already be set
                    // by Load or btDBload_Click.
                    srcServerConnection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog=master;", this.serverAddress, this.serverUser, this.serverPassword);
                    srcServerConnection.Open();

                    // One batch. It drops and recreates the global temp table ##AllDbs, then walks
                    // every online non-system database with a cursor. For each database that has a
                    // System table with a row whose Version equals the fixed value, it inserts the
                    // database name and its ProductID. The final SELECT returns those rows with
                    // the name in column 0.
                    string checkIfSystemexists = "Declare @mySQL varchar(max) \r\nif (OBJECT_ID('tempdb..##AllDbs') is not null) " +
                                                "\r\nBegin " +
                                                "\r\n   Drop table ##AllDbs" +
                                                "\r\nEnd" +
                                                "\r\nCreate table ##AllDbs (Dbname varchar(max),Productid int) " +
                                                "\r\nDECLARE @DB_Name varchar(200) " +
                                                "\r\nDECLARE database_cursor CURSOR FOR " +
                                                "\r\nSELECT name as db FROM master.dbo.sysdatabases WHERE name NOT IN ('master','distribution','model','ReportServer','ReportServerTempDB','msdb','tempdb') \r\n and DATABASEPROPERTYEX(name,'Status') = 'ONLINE' " +
                                                "\r\nOPEN database_cursor " +
                                                "\r\nFETCH NEXT FROM database_cursor INTO @DB_Name " +
                                                "\r\nWHILE @@FETCH_STATUS = 0 " +
                                                "\r\nBEGIN       " +
                                                "\r\n     exec('if (select name from ['+@DB_Name +'].sys.tables where name = ''System'') is not null " +
                                                "\r\n      BEGIN " +
                                                "\r\n      if (select ProductID from ['+@DB_Name +'].dbo.[System] where [Version] = ''3.07'') is not null " +
                                                "\r\n      BEGIN " +
                                                "\r\n      Insert into   ##AllDbs (Dbname,Productid) " +
                                                "\r\n      select ''' + @DB_Name + ''', ProductID from  ['+@DB_Name +'].dbo.[System] where [Version] = ''3.07'' " +
                                                "\r\n      END " +
                                                "\r\n      END')" +

                                                "\r\n      FETCH NEXT FROM database_cursor INTO @DB_Name " +
                                                "\r\nEND " +
                                                "\r\nCLOSE database_cursor " +
                                                "\r\nDEALLOCATE database_cursor " +
                                                "\r\nSelect * from ##AllDbs";

                    srcCommand = new SqlCommand(checkIfSystemexists, srcServerConnection);


                    SqlDataReader dr = srcCommand.ExecuteReader();
                    // The result is loaded into a DataTable so the reader and the connection can
                    // be closed before the list is filled.
                    dtSchemaTable.Load(dr, LoadOption.OverwriteChanges);
                    dr.Close();
                    srcServerConnection.Close();
                    // For a caller-supplied single database, the list shows only activeDatabase,
                    // checked, whatever the server returned.
                    if (!multyDatbases && whprosettings)
                    {
                        dbList.Items.Clear();
                        dbList.Items.Add(activeDatabase);
                        // Raises dbList_ItemCheck, which unchecks the other items; here there are
                        // none.
                        dbList.SetItemChecked(0, true);

                    }
                    else
                    {

                        for (int i = 0; i < dtSchemaTable.Rows.Count; i++)
                        {
                            dbList.Items.Add(dtSchemaTable.Rows[i][0].ToString());
                            // In single mode the saved activeDatabase is checked. Through
                            // dbList_ItemCheck, each such check unchecks any item checked earlier.
                            if ((activeDatabase == dtSchemaTable.Rows[i][0].ToString()) && !multyDatbases)
                            {
                                dbList.SetItemChecked(i, true);
                            }
                            // Saved selections are checked again in multi mode whenever at least
                            // one name was stored.
                            if ((selectedDatabases.Length > 0) && multyDatbases)
                            {
                                foreach (string db in selectedDatabases)
                                {
                                    if (db == dtSchemaTable.Rows[i][0].ToString())
                                    {
                                        dbList.SetItemChecked(i, true);
                                    }

                                }
                            }
                        }

                    }
                }
                catch (Exception e)
                {
                    // Any failure, whether in the connection or the query, is only logged; the
                    // list keeps the items added before the failure.
                    Logger.RegisterMessage(this, "Error getting Datbase List from the server Message Details: " + e.Message);
                }

            }


            if (dataBaseType == 2)
            {

                // The MySQL branch lists the schemas first and then probes each one for a System
                // table, so only schemas that pass the probe reach dbList.
                MySqlConnection srcServerConnection = new MySqlConnection();
                MySqlCommand srcCommand = new MySqlCommand();
                DataTable dtSchemaTable = new DataTable();
                DataTable dbstoadd = new DataTable();
                // dbstoadd has a single column, DB, which holds the names of the schemas that pass
                // the probe.
                DataColumn dbColumn = new DataColumn("DB");
                dbColumn.DataType = typeof(string);
                dbstoadd.Columns.Add(dbColumn);

                try
                {

                    srcServerConnection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog=mysql;", this.serverAddress, this.serverUser, this.serverPassword);
                    srcServerConnection.Open();

                    // Leaves out the built-in schemas; column 0 of each row is the schema name.
                    string checkIfSystemexists = "SELECT schema_name FROM information_schema.schemata WHERE schema_name <> 'performance_schema' and schema_name <> 'mysql'  and schema_name <> 'mysql' and schema_name <> 'information_schema'";

                    srcCommand = new MySqlCommand(checkIfSystemexists, srcServerConnection);


                    MySqlDataReader dr = srcCommand.ExecuteReader();
                    dtSchemaTable.Load(dr, LoadOption.OverwriteChanges);
                    dr.Close();
                    srcServerConnection.Close();
                    // The connection is opened again for the per-schema probes that follow.
                    srcServerConnection.Open();

                    for (int i = 0; i < dtSchemaTable.Rows.Count; i++)
                    {
                        try
                        {
                            // Backticks inside the name are doubled, so a schema named a`b is
                            // quoted as `a``b`. A schema whose query fails throws, and the catch
                            // below moves on to the next schema.
                            checkIfSystemexists = "select ProductID from `" + dtSchemaTable.Rows[i][0].ToString().Replace("`", "``") + "`.System where Version = '3.07'";

                            srcCommand = new MySqlCommand(checkIfSystemexists, srcServerConnection);

                            MySqlDataReader drr = srcCommand.ExecuteReader();
                            while (drr.Read())
                            {
                                // Only rows whose ProductID converts to 1 add the schema, and
                                // several such rows add it several times. A value outside the
                                // Int16 range throws, and the schema is skipped.
                                if (Convert.ToInt16(drr[0]) == 1)
                                {
                                    DataRow rowitem = dbstoadd.NewRow();
                                    // DB is column 0, so both assignments write the same cell; the
                                    // name overwrites the index, and the row ends up holding the
                                    // schema name.
                                    rowitem[0] = i;
                                    rowitem["DB"] = dtSchemaTable.Rows[i][0].ToString();
                                    dbstoadd.Rows.Add(rowitem);
                                }

                            }
                            drr.Close();


                        }
                        catch (Exception)
                        {
                            // a database without a System table is skipped
                        }
                    }

                    srcServerConnection.Close();
                    // The same filling rules as in the SQL Server branch, applied to dbstoadd
                    // rows.
                    if (!multyDatbases && whprosettings)
                    {
                        dbList.Items.Clear();
                        dbList.Items.Add(activeDatabase);
                        dbList.SetItemChecked(0, true);

                    }
                    else
                    {
                        for (int i = 0; i < dbstoadd.Rows.Count; i++)
                        {
                            dbList.Items.Add(dbstoadd.Rows[i][0].ToString());
                            if ((activeDatabase == dbstoadd.Rows[i][0].ToString()) && !multyDatbases)
                            {
                                dbList.SetItemChecked(i, true);
                            }
                            if ((selectedDatabases.Length > 0) && multyDatbases)
                            {
                                foreach (string db in selectedDatabases)
                                {
                                    if (db == dbstoadd.Rows[i][0].ToString())
                                    {
                                        dbList.SetItemChecked(i, true);
                                    }

                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // As in the SQL Server branch, failures are only logged.
                    Logger.RegisterMessage(this, "Error getting Datbase List from the server Message Details: " + e.Message);
                }
            }
        }

        /// <summary>
        /// Saving Configuration
        /// </summary>
        private void SaveConfiguration()
        {

            // get current assembly
            Assembly assembly = Assembly.GetExecutingAssembly();
            // get assembly configuration path
            string ConfigurationFile = assembly.Location.Replace("dll", "config");


            // The config path is the assembly path with "dll" replaced by "config", for example
            // C:\App\Store.dll becomes C:\App\Store.config. Without that file nothing is saved and
            // an error is shown.
            if (File.Exists(ConfigurationFile))
            {
                // Single mode needs a location, for Access too. A missing choice only shows a
                // message and leaves the form open.
                if (!multyDatbases && cbObjects.SelectedIndex == -1)
                {
                    MessageBox.Show(selectLocationMessageText);
                }
                else
                {
                    // update app.config
                    ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
                    // Opens the mapped file as an exe configuration so its appSettings can be
                    // edited and saved back to the same path.
                    fileMap.ExeConfigFilename = ConfigurationFile;
                    Configuration configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None);
                    AppSettingsSection appSection = configuration.AppSettings;

                    // For Access a single space is stored in each server field. The code only
                    // overwrites keys that already exist in appSettings; it never adds them.
                    configuration.AppSettings.Settings["ServerAddress"].Value = dataBaseType == 0 ? " " : this.tbServerAddress.Text;
                    configuration.AppSettings.Settings["ServerUser"].Value = dataBaseType == 0 ? " " : this.tbServerUser.Text;
                    // The password is stored through Crypto.EncryptText, matching the
                    // Crypto.DecryptText calls in Load.
                    configuration.AppSettings.Settings["ServerPassword"].Value = dataBaseType == 0 ? " " : Crypto.EncryptText(this.tbServerPassword.Text);
                    // Must run before Databases is written, because it fills activeDatabase or
                    // activeDatabases from the controls.
                    this.GetSelectedDatabases();
                    // GetSelectedDatabases has already shown the message for an empty multi
                    // selection. Returning here before Save discards the server values set above,
                    // since they exist only in the configuration object.
                    if (dataBaseType != 0 && multyDatbases && dbList.CheckedItems.Count == 0)
                    {
                        return;
                    }
                    // Access saves the file path; server back ends save the pipe-joined list, for
                    // example "A|B".
                    configuration.AppSettings.Settings["Databases"].Value = dataBaseType == 0 ? activeDatabase : this.activeDatabases;

                    configuration.AppSettings.Settings["DatabaseType"].Value = dataBaseType.ToString();

                    configuration.AppSettings.Settings["Configured"].Value = "true";
                    // Multi mode saves -2, the same value as the all-locations entry; single mode
                    // saves the id chosen in cbObjects.
                    configuration.AppSettings.Settings["ObjectID"].Value = multyDatbases ? "-2" : selectedObjectid.ToString();
                    // Written with ConfigurationSaveMode.Full. The form closes only on this
                    // successful path.
                    configuration.Save(ConfigurationSaveMode.Full);

                    MessageBox.Show(saveMessageText);
                    Close();
                }
            }
            else
            {
                Logger.RegisterMessage(this, "Error the configuration file " + ConfigurationFile + " does not exists!");
                MessageBox.Show(errormessageText);
            }
        }

        /// <summary>
        /// Connectin Check
        /// </summary>
        /// <param name="server"></param>
        /// <param name="user"></param>
        /// <param name="password"></param>
        /// <param name="dbtype"></param>
        private int ConnectionCheck(string server, string user, string password, int dbtype)
        {
            // Returns 1 when the back end answers and 0 otherwise; a dbtype other than 0, 1 or 2,
            // such as -2, returns 0 without trying anything. Server failures are logged and shown
            // to the user, while Access failures are only logged.
            int con = 0;
            // Check for connection
            if (dbtype == 1) // MS SQL
            {

                SqlConnection srcServerConnection = new SqlConnection();
                SqlCommand srcCommand = new SqlCommand();

                try
                {
                    srcServerConnection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog=master;", server, user, password);
                    srcServerConnection.Open();
                    string checkForCon = "Use master";
                    srcCommand = new SqlCommand(checkForCon, srcServerConnection);
                    // A five-second command timeout limits how long the probe query can block the
                    // form; opening the connection uses the connection's own timeout.
                    srcCommand.CommandTimeout = 5;
                    srcCommand.ExecuteNonQuery();
                    srcServerConnection.Close();
                    con = 1;
                }
                catch (Exception e)
                {
                    Logger.RegisterMessage(this, "Error On Connecting to server MSSQL Message Details: " + e.Message);
                    MessageBox.Show(errormessageText);
                    con = 0;
                }

            }
            // Access ignores the server, user and password arguments and opens the file named in
            // the activeDatabase field, so that field must hold the path before the call.
            if (dbtype == 0) // MS ACCESS
            {

                string sAccessConnectionString = string.Format("Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Jet OLEDB:Database Password=<access-db-password>;Jet OLEDB:Database Locking Mode=0;Mode=Share Deny None;;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Create System Database=False;Jet OLEDB:Encrypt Database=False;Data Source={0};", activeDatabase);
                // Reading two keys from the Configuration table shows that the file opens and has
                // that table; the filled rows are not used afterwards.
                string sSQL = "SELECT [Key],[Value] FROM [Configuration] WHERE ([key] = 'configkey17' OR [key] = 'configkey23') AND [UserID] = -1 ";

                DataSet OleDbDataSet = new DataSet();
                OleDbConnection objAccessConnection = null;
                try
                {
                    objAccessConnection = new OleDbConnection(sAccessConnectionString);
                }
                catch (Exception e)
                {
                    Logger.RegisterMessage(this, "Error: Failed to create connection to access database: " + e.Message);
                    con = 0;
                }

                try
                {
                    OleDbCommand myAccessCommand = new OleDbCommand(sSQL, objAccessConnection);
                    OleDbDataAdapter myDataAdapter = new OleDbDataAdapter(myAccessCommand);
                    objAccessConnection.Open();
                    myDataAdapter.Fill(OleDbDataSet, "Config");
                    con = 1;
                }
                catch (Exception e)
                {
                    Logger.RegisterMessage(this, "Error: Failed to retrieve the Configuration from the Access DataBase." + e.Message);
                    con = 0;
                }
                finally
                {
                    // Runs whether or not Fill succeeded, so the file is released in both cases.
                    objAccessConnection.Close();
                }
            }

            if (dbtype == 2) // MYSQL
            {

                MySqlConnection srcServerConnection = new MySqlConnection();
                MySqlCommand srcCommand = new MySqlCommand();
                try
                {
                    srcServerConnection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog=mysql;", server, user, password);
                    srcServerConnection.Open();
                    // A one-row read from mysql.help_topic serves as the probe, run through
                    // ExecuteNonQuery with the same five-second timeout.
                    string checkForCon = "SELECT * FROM mysql.help_topic h where h.help_topic_id= 0";
                    srcCommand = new MySqlCommand(checkForCon, srcServerConnection);
                    srcCommand.CommandTimeout = 5;
                    srcCommand.ExecuteNonQuery();
                    srcServerConnection.Close();
                    con = 1;

                }

                catch (Exception e)
                {
                    Logger.RegisterMessage(this, "Error On Connecting to server MYSQL Message Details: " + e.Message);

                    con = 0;
                    MessageBox.Show(errormessageText);
                }

            }
            return con;
        }
        /// <summary>
        /// Loads Dbs form Config string from app.conif
        /// </summary>
        /// <param name="dbsting"></param>
        /// <returns>returns whether we are in multy database mode or not</returns>
        private int LoadDatabasesConfig(string dbsting)
        {
            // Splits the saved Databases setting on | and drops empty pieces. "A" gives one entry,
            // sets activeDatabase and returns 0. "A|B" gives two entries and returns 1. An empty
            // string gives none and also returns 1, leaving activeDatabase unchanged. Callers in
            // this form ignore the return value and use selectedDatabases.
            string[] splitter = new string[] { "|" };
            selectedDatabases = dbsting.Split(splitter, StringSplitOptions.RemoveEmptyEntries);
            if (selectedDatabases.Length == 1)
            {
                activeDatabase = selectedDatabases[0];
                return 0;
            }
            else
            {
                return 1;
            }
        }

        /// <summary>
        /// Load Event For Setting form
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void RebuildStoreSettings_Load(object sender, EventArgs e)
        {
            #region Load Text For Controls depending on language
            // Sets the captions and message texts for the chosen language. This must happen before
            // any branch below can show errormessageText.
            switch (language)
            {
                case "bg":
                    {
                        serverAddressLable.Text = "Сървър";
                        serverDatabasesLable.Text = "Бази данни";
                        serverPasswordLable.Text = "Парола";
                        serverUserLable.Text = "Потребител";
                        dbTypelable.Text = "Тип на базата данни";
                        btDBload.Text = "Зареди базите"; ;
                        lbLocation.Text = "Обект";
                        exitButton.Text = "Изход";
                        saveButton.Text = "Запис";
                        errormessageText = "Грешка!!! Детайлна информация е записана в дневника на приложението.";
                        allobjectsText = "Всички обекти";
                        Text = "Настройки";
                        dbAccessPathLable.Text = "Път до базата данни";
                        btLoadObjects.Text = "Зареди обекти";
                        selectDbMessageText = "Моля маркирайте поне една база от данни.";
                        selectLocationMessageText = "Моля изберете обект.";
                        saveMessageText = "Настройките са записани успешно";
                        testConnMessageText = "Няма връзка с базата данни. Проверете настройките!";
                        break;
                    }
                case "ro":
                    {
                        serverAddressLable.Text = "Server";
                        serverDatabasesLable.Text = "Baze de date";
                        serverPasswordLable.Text = "Parolă";
                        serverUserLable.Text = "Utilizator";
                        dbTypelable.Text = "Tipul de bază de date";
                        lbLocation.Text = "localizare";
                        btDBload.Text = "încărca baze"; ;
                        exitButton.Text = "Ieșire";
                        saveButton.Text = "înregistrare";
                        dbAccessPathLable.Text = "Cale de baze de date";
                        btLoadObjects.Text = "locatii de sarcină";
                        Text = "Setări";
                        errormessageText = "Error! Informații detaliate se înregistrează în jurnalul de aplicații.";
                        saveMessageText = "Setările salvate";
                        testConnMessageText = "Nu există conexiune la baza de date. Verificați setările!";
                        selectDbMessageText = "Vă rugăm să verificați cel puțin o bază de date.";
                        selectLocationMessageText = "Мă rugăm să selectați locația";
                        allobjectsText = "Toate locatiile";
                        break;
                    }
                case "ru":
                    {
                        serverAddressLable.Text = "Сервер";
                        serverDatabasesLable.Text = "Базы";
                        serverPasswordLable.Text = "Пароль";
                        serverUserLable.Text = "Пользователь";
                        dbTypelable.Text = "Тип базы данных";
                        lbLocation.Text = "Объекты";
                        btDBload.Text = "Загрузить базы"; ;
                        exitButton.Text = "Выход";
                        saveButton.Text = "Запись";
                        dbAccessPathLable.Text = "Путь к базе данных";
                        Text = "Настройки";
                        btLoadObjects.Text = "Загрузить объекты";
                        errormessageText = "Ошибка! Подробная информация регистрируется в журнале приложений.";
                        saveMessageText = "Настройки сохранены";
                        testConnMessageText = "Нет подключения к базе данных. Проверьте настройки!";
                        selectDbMessageText = "Пожалуйста, проверьте по крайней мере одну базу данных.";
                        selectLocationMessageText = "Пожалуйста, выберите объект.";
                        allobjectsText = "Все объекты";
                        break;
                    }
                case "en":
                    {
                        serverAddressLable.Text = "Server";
                        serverDatabasesLable.Text = "Databases";
                        serverPasswordLable.Text = "Password";
                        serverUserLable.Text = "User";
                        btDBload.Text = "Load Databases";
                        dbTypelable.Text = "Database type";
                        lbLocation.Text = "Location";
                        dbAccessPathLable.Text = "Database path";
                        exitButton.Text = "Exit";
                        saveButton.Text = "Save";
                        errormessageText = "Error!!! Detailed information is logged in the Application Log.";
                        Text = "Settings";
                        btLoadObjects.Text = "Load locations";
                        saveMessageText = "Settings saved";
                        testConnMessageText = "No connection to the Database. Check your settings!";
                        selectDbMessageText = "Please check at least one database.";
                        selectLocationMessageText = "Please select location";
                        allobjectsText = "All locations";
                        break;
                    }
            }
            #endregion
            // get current assembly
            Assembly assembly = Assembly.GetExecutingAssembly();
            // get assembly configuration path
            string ConfigurationFile = assembly.Location.Replace("dll", "config");

            // Uses the same config path rule as SaveConfiguration. If the file is missing, an
            // error is logged and shown, and the controls keep their designer state apart from the
            // language texts.
            if (File.Exists(ConfigurationFile))
            {

                // update app.config
                ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
                fileMap.ExeConfigFilename = ConfigurationFile;
                Configuration configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None);
                AppSettingsSection appSection = configuration.AppSettings;


                // New Config Setup
                if (needconfig && multyDatbases && !whprosettings)
                {
                    // New multi-database setup without caller settings. The location controls are
                    // hidden, the server values and the type come from the file, and the list is
                    // loaded only if ConnectionCheck succeeds. The four needconfig branches test
                    // different flag combinations, so at most one of them runs.
                    cbObjects.Visible = false;
                    cbObjects.Enabled = false;
                    btLoadObjects.Visible = false;
                    btLoadObjects.Enabled = false;
                    lbLocation.Visible = false;
                    tbServerAddress.Text = appSection.Settings["ServerAddress"].Value;
                    tbServerUser.Text = appSection.Settings["ServerUser"].Value;
                    // The password is decrypted for the text box and, a few lines below, again for
                    // the serverPassword field that the connection methods use.
                    tbServerPassword.Text = Crypto.DecryptText(appSection.Settings["ServerPassword"].Value);
                    // Fills selectedDatabases before LoadDbsListView, which reads it to re-check
                    // the saved names.
                    LoadDatabasesConfig(appSection.Settings["Databases"].Value);
                    serverAddress = appSection.Settings["ServerAddress"].Value;
                    serverUser = appSection.Settings["ServerUser"].Value;
                    serverPassword = Crypto.DecryptText(appSection.Settings["ServerPassword"].Value);
                    // For Access (type 0), ConnectionCheck uses activeDatabase, which
                    // LoadDatabasesConfig sets only when the file holds exactly one entry.
                    dataBaseType = Convert.ToInt16(appSection.Settings["DatabaseType"].Value);
                    if (ConnectionCheck(serverAddress, serverUser, serverPassword, dataBaseType) == 1)
                    {
                        LoadDbsListView();

                    }

                }
                // New single-database setup without caller settings. It works like the branch
                // above, but the location controls are shown and the saved ObjectID is read so
                // that the location can be reselected.
                if (needconfig && !multyDatbases && !whprosettings)
                {

                    cbObjects.Visible = true;
                    cbObjects.Enabled = true;
                    btLoadObjects.Visible = true;
                    btLoadObjects.Enabled = true;
                    lbLocation.Visible = true;
                    tbServerAddress.Text = appSection.Settings["ServerAddress"].Value;
                    tbServerUser.Text = appSection.Settings["ServerUser"].Value;
                    tbServerPassword.Text = Crypto.DecryptText(appSection.Settings["ServerPassword"].Value);
                    LoadDatabasesConfig(appSection.Settings["Databases"].Value);
                    serverAddress = appSection.Settings["ServerAddress"].Value;
                    serverUser = appSection.Settings["ServerUser"].Value;
                    serverPassword = Crypto.DecryptText(appSection.Settings["ServerPassword"].Value);
                    dataBaseType = Convert.ToInt16(appSection.Settings["DatabaseType"].Value);
                    // Convert.ToInt16 limits stored ids to the Int16 range; a stored -2 later
                    // selects the all-locations entry.
                    selectedObjectid = Convert.ToInt16(appSection.Settings["ObjectID"].Value);

                    if (ConnectionCheck(serverAddress, serverUser, serverPassword, dataBaseType) == 1)
                    {

                        // The order matters. The list is loaded before objects are read from
                        // activeDatabase, and the objects must be in the combo before
                        // SelectObjectBasedOnConfig can match selectedObjectid.
                        LoadDbsListView();
                        LoadObjests(activeDatabase);
                        SelectObjectBasedOnConfig();
                    }


                }
                // Caller-supplied single database. The server fields, the type and the list are
                // locked, and the caller's values are written to the file and saved at once, with
                // Configured set to true, before any connection check.
                if (needconfig && !multyDatbases && whprosettings)
                {
                    tbServerAddress.Enabled = false;
                    tbServerUser.Enabled = false;
                    tbServerPassword.Enabled = false;
                    cbDbtype.Enabled = false;
                    dbList.Enabled = false;
                    cbObjects.Visible = true;
                    cbObjects.Enabled = true;
                    btLoadObjects.Visible = true;
                    btLoadObjects.Enabled = true;
                    lbLocation.Visible = true;
                    tbServerAddress.Text = serverAddress;
                    tbServerUser.Text = serverUser;
                    tbServerPassword.Text = serverPassword;
                    selectedObjectid = Convert.ToInt16(appSection.Settings["ObjectID"].Value);
                    // appSection is configuration.AppSettings, so these edits and the Configured
                    // flag are all written by the Save below.
                    appSection.Settings["ServerAddress"].Value = serverAddress;
                    appSection.Settings["ServerUser"].Value = serverUser;
                    appSection.Settings["ServerPassword"].Value = Crypto.EncryptText(serverPassword);
                    appSection.Settings["DatabaseType"].Value = dataBaseType.ToString();
                    appSection.Settings["Databases"].Value = activeDatabase;
                    configuration.AppSettings.Settings["Configured"].Value = "true";
                    configuration.Save(ConfigurationSaveMode.Full);
                    if (ConnectionCheck(serverAddress, serverUser, serverPassword, dataBaseType) == 1)
                    {
                        LoadDbsListView();
                        LoadObjests(activeDatabase);
                        SelectObjectBasedOnConfig();
                    }
                }
                // Caller-supplied multi-database setup. The server fields and the type are locked,
                // but dbList stays enabled so the user can choose the databases; nothing is
                // written to the file here.
                if (needconfig && multyDatbases && whprosettings)
                {
                    tbServerAddress.Enabled = false;
                    tbServerUser.Enabled = false;
                    tbServerPassword.Enabled = false;
                    cbDbtype.Enabled = false;
                    dbList.Enabled = true;
                    tbdbAccessPath.Enabled = false;
                    cbObjects.Visible = false;
                    cbObjects.Enabled = false;
                    btLoadObjects.Visible = false;
                    btLoadObjects.Enabled = false;
                    lbLocation.Visible = false;
                    tbServerAddress.Text = serverAddress;
                    tbServerUser.Text = serverUser;
                    tbServerPassword.Text = serverPassword;

                    // Reads the saved Databases setting so the saved names can be checked again; a
                    // single saved entry also replaces the caller's activeDatabase.
                    LoadDatabasesConfig(appSection.Settings["Databases"].Value);
                    if (ConnectionCheck(serverAddress, serverUser, serverPassword, dataBaseType) == 1)
                    {
                        LoadDbsListView();
                    }
                }
                // End New Cont Setup

                // If not configured
                if (appSection.Settings["Configured"].Value == "false")
                {

                    // An unconfigured file gets default server values, a default path and no
                    // back-end type. These defaults overwrite any text the branches above put into
                    // the boxes.
                    tbServerAddress.Text = "localhost";
                    tbServerUser.Text = "sa";
                    tbServerPassword.Text = "<default-sa-password>";
                    // If no Configuration - leave it default for documents folder
                    tbdbAccessPath.Text = @"C:\ProgramData\Telbebex\Warehouse Pro\";
                    // With index -1 no type case in comboBox1_SelectedIndexChanged applies, so the
                    // controls are set only once the user picks a type.
                    cbDbtype.SelectedIndex = -1;
                }

                // If configured
                if (appSection.Settings["Configured"].Value == "true")
                {

                    // Maps dataBaseType to the combo order, which lists Access, MySQL, SQL Server:
                    // 0 goes to 0, 1 to 2, 2 to 1, and -2 to no selection. Setting SelectedIndex
                    // raises comboBox1_SelectedIndexChanged when the index changes. That handler
                    // sets dataBaseType again and enables or disables controls after the branches
                    // above have run. Any other stored value leaves the combo untouched.
                    switch (dataBaseType)
                    {
                        case 0:
                            {
                                cbDbtype.SelectedIndex = 0;
                                break;
                            }
                        case 1:
                            {
                                cbDbtype.SelectedIndex = 2;
                                break;
                            }
                        case 2:
                            {
                                cbDbtype.SelectedIndex = 1;
                                break;
                            }
                        case -2:
                            {

                                cbDbtype.SelectedIndex = -1;
                                break;
                            }
                    }
                }
            }
            else
            {
                // Without the file nothing is read or loaded, and the type combo stays empty.
                Logger.RegisterMessage(this, "Configuration file missing: " + ConfigurationFile);
                MessageBox.Show(errormessageText);
            }
        }
        /// <summary>
        /// Load Databases Button Click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btDBload_Click(object sender, EventArgs e)
        {
            // Takes the server fields from the text boxes, so the list reflects what the user
            // typed rather than the saved values.
            serverAddress = tbServerAddress.Text;
            serverUser = tbServerUser.Text;
            serverPassword = tbServerPassword.Text;
            LoadDbsListView();

        }

        /// <summary>
        /// Exit Button Click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void exitButton_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// save Button Click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void saveButton_Click(object sender, EventArgs e)
        {
            // SaveConfiguration closes the form only after a successful save; otherwise the dialog
            // stays open.
            SaveConfiguration();
        }

        /// <summary>
        /// Combo db Type
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void comboBox1_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Translates the combo index to dataBaseType (index 0 Access to 0, index 1 MySQL to 2,
            // index 2 SQL Server to 1) and sets which controls can be used. Index -1 matches no
            // case and changes nothing.
            switch (cbDbtype.SelectedIndex)
            {
                case 0:
                    {// MSAccess
                        dataBaseType = 0;

                        dbList.Enabled = false;
                        tbServerAddress.Enabled = false;
                        tbServerPassword.Enabled = false;
                        tbServerUser.Enabled = false;
                        btDBload.Enabled = false;
                        // With caller-supplied settings, the type and the path are fixed;
                        // otherwise both stay editable.
                        cbDbtype.Enabled = whprosettings ? false : true;
                        tbdbAccessPath.Visible = true;
                        dbAccessPathLable.Visible = true;
                        btAccessPath.Enabled = whprosettings ? false : true;
                        btAccessPath.Visible = whprosettings ? false : true;
                        // The set path is shown; with caller-supplied settings it is fixed,
                        // otherwise the user may browse for another.
                        tbdbAccessPath.Text = activeDatabase;
                        tbdbAccessPath.Enabled = whprosettings ? false : true;

                        break;
                    }
                case 1:
                    {// MySQL
                        dataBaseType = 2;

                        // The condition is false only for a caller-supplied single database.
                        // whprosettings true with multyDatbases true gives true, whprosettings
                        // false gives true either way, and whprosettings true with multyDatbases
                        // false gives false.
                        dbList.Enabled = (whprosettings && multyDatbases) || (!whprosettings && multyDatbases || (!whprosettings && !multyDatbases)) ? true : false;
                        tbServerAddress.Enabled = whprosettings ? false : true;
                        tbServerPassword.Enabled = whprosettings ? false : true;
                        tbServerUser.Enabled = whprosettings ? false : true;
                        btDBload.Enabled = (whprosettings && multyDatbases) || (!whprosettings && multyDatbases || (!whprosettings && !multyDatbases)) ? true : false;
                        tbdbAccessPath.Visible = false;
                        dbAccessPathLable.Visible = false;
                        btAccessPath.Enabled = false;
                        btAccessPath.Visible = false;
                        // The Access path text is cleared; activeDatabase itself keeps its value.
                        tbdbAccessPath.Text = "";
                        tbdbAccessPath.Enabled = false;
                        break;
                    }
                case 2:
                    {   // MSSsql
                        dataBaseType = 1;

                        // Same enablement rule as in the MySQL case; only the type code differs.
                        dbList.Enabled = (whprosettings && multyDatbases) || (!whprosettings && multyDatbases || (!whprosettings && !multyDatbases)) ? true : false;
                        tbServerAddress.Enabled = whprosettings ? false : true;
                        tbServerPassword.Enabled = whprosettings ? false : true;
                        tbServerUser.Enabled = whprosettings ? false : true;
                        btDBload.Enabled = (whprosettings && multyDatbases) || (!whprosettings && multyDatbases || (!whprosettings && !multyDatbases)) ? true : false;
                        tbdbAccessPath.Visible = false;
                        dbAccessPathLable.Visible = false;
                        btAccessPath.Enabled = false;
                        btAccessPath.Visible = false;
                        tbdbAccessPath.Text = "";
                        tbdbAccessPath.Enabled = false;
                        break;
                    }
            }

        }
        /// <summary>
        /// Loads the locartions from database
        /// </summary>
        /// <param name="checkeddatabase">Database to load from</param>
        private void LoadObjests(string checkeddatabase)
        {
            #region Load for MS SQL
            // Fills cbObjects with an all-locations entry (value -2) followed by the objects of
            // checkeddatabase. SQL Server and MySQL read only rows with deleted = 0, while Access
            // reads every row of Objects.
            if (dataBaseType == 1)
            {
                SqlConnection srcServerConnection = new SqlConnection();
                SqlCommand srcCommand = new SqlCommand();
                DataTable dtSchemaTable = new DataTable();
                // A null database name loads nothing and leaves the combo as it was.
                if (checkeddatabase != null)
                {
                    try
                    {
                        // Connects directly to the given catalog with the current server fields.
                        srcServerConnection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog={3};", serverAddress, serverUser, serverPassword, checkeddatabase);
                        srcServerConnection.Open();

                        string sql = "select id,name from objects where deleted = 0 ";
                        srcCommand = new SqlCommand(sql, srcServerConnection);

                        SqlDataReader dr = srcCommand.ExecuteReader();
                        dtSchemaTable.Load(dr, LoadOption.OverwriteChanges);
                        dr.Close();
                        srcServerConnection.Close();

                        // The combo is cleared only after the query has succeeded, so a failed
                        // load keeps the previous items.
                        cbObjects.Items.Clear();
                        cbObjects.Items.Add(new appData(allobjectsText, -2));
                        for (int i = 0; i <= dtSchemaTable.Rows.Count - 1; i++)
                        {

                            // Column 1 is the name shown and column 0 the id. An id that cannot
                            // convert to Int32 throws and ends the loop, keeping the items added
                            // so far.
                            cbObjects.Items.Add(new appData(dtSchemaTable.Rows[i][1].ToString(), Convert.ToInt32(dtSchemaTable.Rows[i][0])));

                        }
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(errormessageText);
                        Logger.RegisterMessage(this, "Error loading obejcts in combo MSSQL: " + e.Message);
                    }



                }
            }
            #endregion
            #region Load for MYSQL
            // Same steps as the SQL Server branch, using the MySQL client.
            if (dataBaseType == 2)
            {
                MySqlConnection srcServerConnection = new MySqlConnection();
                MySqlCommand srcCommand = new MySqlCommand();
                DataTable dtSchemaTable = new DataTable();
                if (checkeddatabase != null)
                {
                    try
                    {
                        srcServerConnection.ConnectionString = string.Format("Server={0};User id={1};password={2};initial catalog={3};", serverAddress, serverUser, serverPassword, checkeddatabase);
                        srcServerConnection.Open();

                        string sql = "select id,name from objects where deleted = 0 ";
                        srcCommand = new MySqlCommand(sql, srcServerConnection);

                        MySqlDataReader dr = srcCommand.ExecuteReader();
                        dtSchemaTable.Load(dr, LoadOption.OverwriteChanges);
                        dr.Close();
                        srcServerConnection.Close();

                        cbObjects.Items.Clear();
                        cbObjects.Items.Add(new appData(allobjectsText, -2));
                        for (int i = 0; i <= dtSchemaTable.Rows.Count - 1; i++)
                        {

                            cbObjects.Items.Add(new appData(dtSchemaTable.Rows[i][1].ToString(), Convert.ToInt32(dtSchemaTable.Rows[i][0])));

                        }
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(errormessageText);
                        Logger.RegisterMessage(this, "Error loading obejcts in combo MYSQL: " + e.Message);
                    }



                }
            }
            #endregion
            #region Load for MS Access
            if (dataBaseType == 0)
            {

                // Access clears the combo and adds the all-locations entry before connecting, so
                // after a failure only that entry remains.
                cbObjects.SelectedIndex = -1;
                cbObjects.Items.Clear();
                cbObjects.Items.Add(new appData(allobjectsText, -2));

                // The given path is the data source; the other options match those in
                // ConnectionCheck.
                string sAccessConnectionString = string.Format("Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Jet OLEDB:Database Password=<access-db-password>;Jet OLEDB:Database Locking Mode=0;Mode=Share Deny None;;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Create System Database=False;Jet OLEDB:Encrypt Database=False;Data Source={0};", checkeddatabase);
                string sSQL = "SELECT [id],[name] FROM [Objects]";

                DataSet OleDbDataSet = new DataSet();
                OleDbConnection objAccessConnection = null;
                try
                {
                    objAccessConnection = new OleDbConnection(sAccessConnectionString);
                }
                catch (Exception e)
                {
                    MessageBox.Show(errormessageText);
                    Logger.RegisterMessage(this, "Error: Failed to create connection to access database: " + e.Message);
                    return;
                }

                try
                {
                    OleDbCommand myAccessCommand = new OleDbCommand(sSQL, objAccessConnection);
                    OleDbDataAdapter myDataAdapter = new OleDbDataAdapter(myAccessCommand);
                    objAccessConnection.Open();
                    myDataAdapter.Fill(OleDbDataSet, "Objects");

                }
                catch (Exception e)
                {
                    MessageBox.Show(errormessageText);
                    Logger.RegisterMessage(this, "Error: Failed to retrieve the Objects from the Access DataBase." + e.Message);
                    return;
                }
                finally
                {
                    // Closes the file whether or not Fill succeeded; on failure the catch has
                    // already chosen to return.
                    objAccessConnection.Close();
                }

                // Rows are copied from the DataSet after the connection is closed.
                DataRowCollection drc = OleDbDataSet.Tables["Objects"].Rows;
                foreach (DataRow dr in drc)
                {
                    cbObjects.Items.Add(new appData(dr[1].ToString(), Convert.ToInt32(dr[0])));
                }
            }
            #endregion

        }
        /// <summary>
        /// On DB check change checks the active db
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void dbList_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            // In multi mode any number of items may be checked. In single mode every other item is
            // unchecked. ItemCheck is raised before the clicked item changes state, so when the
            // handler returns only that item is checked, and unchecking it leaves nothing checked.
            // The SetItemChecked calls in LoadDbsListView go through this handler too.
            if (multyDatbases)
            { }
            else
            {
                for (int ItemIndex = 0; ItemIndex < dbList.Items.Count; ++ItemIndex)
                {
                    if (e.Index == ItemIndex)
                    { }
                    else
                    {
                        dbList.SetItemChecked(ItemIndex, false);
                    }

                }
            }
        }


        /// <summary>
        /// Datbase Access button click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btAccessPath_Click(object sender, EventArgs e)
        {
            // Opens a single-file picker for .mdb files that starts in a known data folder. The
            // second folder is tested last, so it wins when both exist.
            getAccessDB.Multiselect = false;
            string initPath = "";
            if (File.Exists(@"C:\ProgramData\Telbebex\Warehouse Pro\App.config"))
            {
                initPath = @"C:\ProgramData\Telbebex\Warehouse Pro\";

            }
            if (File.Exists(@"C:\Documents and Settings\All Users\Application Data\Telbebex\Warehouse Pro\App.config"))
            {
                initPath = @"C:\Documents and Settings\All Users\Application Data\Telbebex\Warehouse Pro\";

            }
            if (initPath == null)
            {
                initPath = @"C:\";
            }

            getAccessDB.InitialDirectory = initPath;
            getAccessDB.Filter = "Telbebex Warehouse Pro database files (*.mdb)|*.mdb";
            DialogResult result = getAccessDB.ShowDialog();

            // Only OK copies the path into the text box and activeDatabase; cancelling keeps both.
            if (result == DialogResult.OK)
            {
                tbdbAccessPath.Text = getAccessDB.FileName.ToString();
                activeDatabase = tbdbAccessPath.Text;
            }
        }
        /// <summary>
        /// Selection of active object based on config file
        /// </summary>
        private void SelectObjectBasedOnConfig()
        {
            // Selects the first combo entry whose id equals selectedObjectid; for example, -2
            // picks index 0, the all-locations entry. With no match the selection stays unchanged.
            // It must run after LoadObjests has filled the combo.
            for (int ItemIndex = 0; ItemIndex < cbObjects.Items.Count; ++ItemIndex)
            {

                appData st = (appData)cbObjects.Items[ItemIndex];
                int id = st.Value;
                if (selectedObjectid == id)
                {
                    // Raises cbObjects_SelectedIndexChanged, which writes the same id back to
                    // selectedObjectid.
                    cbObjects.SelectedIndex = ItemIndex;
                    return;
                }
            }
        }

        /// <summary>
        /// Combo item that pairs a display name with an integer id; ToString returns the name,
        /// which is what the combo box shows.
        /// </summary>
        public class appData
        {
            private int _value;
            private string _name;

            public int Value { get { return _value; } set { _value = value; } }
            public string Name { get { return _name; } set { _name = value; } }
            public appData(string name, int value)
            {
                _name = name;
                _value = value;
            }
            public override string ToString()
            {
                return _name;
            }
        }

        private void cbObjects_SelectedIndexChanged(object sender, EventArgs e)
        {
            // SelectedItem is null when the selection is cleared, as LoadObjests does for Access,
            // and then selectedObjectid keeps its old value.
            appData st = (appData)cbObjects.SelectedItem;
            if (st != null)
            {
                selectedObjectid = st.Value;
            }

        }

        private void btLoadObjects_Click(object sender, EventArgs e)
        {
            // In multi mode the button does nothing. Otherwise objects are read from
            // activeDatabase, which for Access is the picked path and for servers the checked
            // database name; both branches make the same call.
            if (multyDatbases)
            {
            }
            else
            {
                if (dataBaseType == 0)
                {
                    LoadObjests(activeDatabase);
                }
                else
                {
                    LoadObjests(activeDatabase);
                }
            }
        }

        private void dbList_SelectedIndexChanged(object sender, EventArgs e)
        {
            // In single mode, selecting a checked item makes it the active database and reloads
            // the locations from it; selecting an unchecked item changes nothing.
            if (multyDatbases)
            {
            }
            else
            {
                if (dbList.SelectedIndex >= 0 && dbList.GetItemChecked(dbList.SelectedIndex))
                {
                    activeDatabase = dbList.Items[dbList.SelectedIndex].ToString();
                    LoadObjests(activeDatabase);
                }
            }
        }



    }
}
