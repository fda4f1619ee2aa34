/*
 * Turns the server sections of the configuration into DeviceServer objects kept in the shared list
 * GlobalData.ServerCollection, and starts, stops and reloads them by ServerId. A section is used
 * when it has a serverName property and a serverType that GlobalData.ServerDictionary maps to a
 * type. That type is created through its parameterless constructor and filled by
 * RefreshServerData, which copies the section's settings and then calls the server's own
 * Initialize. Constructing the class already loads the servers and starts those marked AutoStart,
 * so GlobalData.Config, GlobalData.SectionManager and GlobalData.ServerDictionary must be set up
 * first. Starting a server that requires a license first runs CheckLicense, which may open
 * dialogs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Reflection;
using System.Text;
using System.Windows.Forms;

using JalreTia.Properties;

namespace JalreTia
{
    public class ServerManager
    {
        /// <summary>
        /// Status codes compared with the result of LicenseForm.GetLicenseStatus in CheckLicense;
        /// any other value matches no case and counts as allowed.
        /// </summary>
        private const int LicenseNotRegistered = -1;
        private const int LicenseNotCertified = -2;
        private const int LicenseDemo = 0;
        private const int LicenseLicensed = 1;

        private SectionManager sm;

        public ServerManager()
        {
            // Replaces the shared list, so servers held by an earlier list are no longer in
            // GlobalData.ServerCollection and are not stopped by this instance.
            GlobalData.ServerCollection = new List<DeviceServer>();
            sm = GlobalData.SectionManager;

            LoadServers();
        }
        // функция за зареждане на устройствата от конфигурационния файл
        public void Initialize()
        {
            // Appends without clearing. LoadServers and ReloadServers clear the list first; a
            // second call without that would add each server again.
            foreach (ConfigurationSection cSection in sm.Sections())
            {
                // Sections without a serverName property, and those whose serverType is empty or
                // not registered, are skipped without notice.
                if (cSection.ElementInformation.Properties["serverName"] != null &&
                    cSection.ElementInformation.Properties["serverType"].Value.ToString() != "" &&
                    GlobalData.ServerDictionary.TryGetValue(cSection.ElementInformation.Properties["serverType"].Value.ToString(), out Type serverType))
                {

                    // The registered type needs a public parameterless constructor, the object it
                    // builds must be a DeviceServer, and the section must be a
                    // ServerSectionConfig, or the casts below throw.
                    ConstructorInfo con = serverType.GetConstructor(Type.EmptyTypes);

                    DeviceServer server = (DeviceServer)con.Invoke(null);

                    ServerSectionConfig ssc = (ServerSectionConfig)cSection;
                    RefreshServerData(ssc, server);

                    GlobalData.ServerCollection.Add(server);
                }
            }
        }

        // инициализиране на един сървър
        public void InitializeServer(string serverId)
        {
            // Re-reads the section from GlobalData.Config and copies it into the first server with
            // that id; when no server has the id, nothing changes.
            ServerSectionConfig ssc = (ServerSectionConfig)GlobalData.Config.GetSection(serverId);
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                if (server.ServerId == serverId)
                {
                    RefreshServerData(ssc, server);
                    break;
                }
            }
        }

        public void RestartServers()
        {
            // Only servers whose Started flag is set are restarted; StartServer re-reads each
            // one's settings before starting it again.
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                if (server.Started == true)
                {
                    StopServer(server.ServerId);
                    StartServer(server.ServerId);
                }
            }
        }
        // функция за зареждане на устройствата от конфигурационния файл
        public void LoadServers()
        {
            // Used at construction: nothing is stopped first, and only AutoStart servers are
            // started.
            GlobalData.ServerCollection.Clear();
            Initialize();
            StartServers(false);

        }

        // функция за зареждане на устройствата от конфигурационния файл
        public void ReloadServers()
        {
            // The old instances are stopped before the list is cleared; afterwards every server is
            // started, whether or not AutoStart is set.
            StopServers();
            GlobalData.ServerCollection.Clear();
            Initialize();
            StartServers(true);
        }

        // функция за зареждане на устройствата от конфигурационния файл
        public void ReloadServer(string serverId)
        {
            // Stops the server, re-reads its section and starts it again; StartServer re-reads the
            // settings once more and applies the license check where one is required.
            StopServer(serverId);
            InitializeServer(serverId);
            StartServer(serverId);
        }

        // добавяне на устройство от конфигурационния файл към колекцията
        public DeviceServer AddServer(string serverId)
        {
            // Returns null when serverId is null or empty, when no section has that name, or when
            // its serverType is empty or not registered. Otherwise the new server is appended to
            // GlobalData.ServerCollection and returned. Callers such as GetServer look for an
            // existing server with the id before calling it.
            DeviceServer added = null;

            if (string.IsNullOrEmpty(serverId))
            {
                return null;
            }

            ServerSectionConfig ssc = (ServerSectionConfig)GlobalData.Config.GetSection(serverId);
            if (ssc == null)
            {
                return null;
            }

            if (ssc.ElementInformation.Properties["serverType"].Value.ToString() != "" &&
                GlobalData.ServerDictionary.TryGetValue(ssc.ElementInformation.Properties["serverType"].Value.ToString(), out Type serverType))
            {

                ConstructorInfo con = serverType.GetConstructor(Type.EmptyTypes);

                DeviceServer server = (DeviceServer)con.Invoke(null);

                RefreshServerData(ssc, server);

                GlobalData.ServerCollection.Add(server);
                added = server;
            }

            return added;

        }

        // премахване на устройство от колекцията с устройства
        public void RemoveServer(string serverId)
        {
            // Only the first server with the id is removed, while StopServer stops every server
            // with that id. The break is needed: continuing a foreach over a List after Remove
            // throws InvalidOperationException.
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {

                if (server.ServerId == serverId)
                {
                    StopServer(serverId);
                    GlobalData.ServerCollection.Remove(server);
                    break;
                }
            }

        }

        /// <summary>
        /// Copies every setting from the section into the server, fills in a missing encoding,
        /// converts the numeric text settings with fallbacks, and calls ds.Initialize last, so
        /// Initialize sees the complete settings. It runs for new servers and again before each
        /// start.
        /// </summary>
        public void RefreshServerData(ServerSectionConfig ssc, DeviceServer ds)
        {
            ds.AutoStart = ssc.AutoStart;
            ds.Clients = ssc.Clients;
            ds.DataBits = ssc.DataBits;
            ds.Enabled = ssc.Enabled;
            ds.Interface = ssc.Interface;
            ds.IPAddress = ssc.IPAddress;
            ds.IPPort = ssc.IPPort;
            ds.MACAddress = ssc.MACAddress;
            ds.Parity = ssc.Parity;
            ds.ServerName = ssc.ServerName;
            ds.ServerId = ssc.ServerId;
            ds.ServerType = ssc.ServerType;
            // Started is also taken from the section, so this call can change whether
            // IsServerStarted and RestartServers treat the server as running.
            ds.Started = ssc.Started;
            ds.StopBit = ssc.StopBit;
            ds.RequestInterval = ssc.RequestInterval;

            ds.UsePrefixes = ssc.UsePrefixes;
            ds.UseSuffixes = ssc.UseSuffixes;
            ds.UseTerminatorKey = ssc.UseTerminatorKey;
            ds.Prefix = ssc.Prefix;
            ds.Suffix = ssc.Suffix;
            ds.TerminatorKey = ssc.TerminatorKey;
            ds.UseExtraSymbols = ssc.UseExtraSymbols;

            ds.UseEnter = ssc.UseEnter;
            ds.TimeToSendData = ssc.TimeToSendData;
            ds.TimeToGetData = ssc.TimeToGetData;
            ds.StartTypeGetData = ssc.StartTypeGetData;
            ds.StartTypeSendData = ssc.StartTypeSendData;
            ds.SymbolFilterType = ssc.SymbolFilterType;

            ds.GlobalExchangeFolder = ssc.GlobalExchangeFolder;

            ds.GlobalExchangeFolderIn = ssc.GlobalExchangeFolderIn;
            ds.GlobalExchangeFolderOut = ssc.GlobalExchangeFolderOut;
            ds.FTPServerAddress = ssc.FTPServerAddress;
            ds.FTPServerPort = ssc.FTPServerPort;
            ds.UserLogin = ssc.UserLogin;
            ds.UserPassword = ssc.UserPassword;
            ds.Password0 = ssc.Password0;
            ds.Password1 = ssc.Password1;
            ds.Password2 = ssc.Password2;
            ds.Password3 = ssc.Password3;
            ds.Password4 = ssc.Password4;
            ds.Password5 = ssc.Password5;
            ds.Password6 = ssc.Password6;
            ds.Password7 = ssc.Password7;
            ds.Password8 = ssc.Password8;
            ds.Password9 = ssc.Password9;
            ds.GoodsIDField = ssc.GoodsIDField;

            ds.GoodsIDField1 = ssc.GoodsIDField1;
            ds.GoodsGroup = ssc.GoodsGroup;
            ds.StartDate = ssc.StartDate;
            ds.EndDate = ssc.EndDate;
            ds.GoodsGroupCodes = ssc.GoodsGroupCodes;
            ds.GoodsGroupList = ssc.GoodsGroupList;
            ds.DocumentTypesList = ssc.DocumentTypesList;

            ds.HTTPAddress = ssc.HTTPAddress;
            ds.HTTPPort = ssc.HTTPPort;

            ds.DecimalPlaces = ssc.DecimalPlaces;
            ds.PartnersGroupsList = ssc.PartnersGroupsList;
            ds.PartnerIDField = ssc.PartnerIDField;

            ds.MeasureUnit = ssc.MeasureUnit;

            ds.KIDField = ssc.KIDField;
            ds.UsePredictorKey = ssc.UsePredictorKey;
            ds.PredictorKey = ssc.PredictorKey;
            ds.PredictorKeyCount = ssc.PredictorKeyCount;
            ds.TerminatorKeyCount = ssc.TerminatorKeyCount;
            ds.UseInternalID = ssc.UseInternalID;
            ds.ServerObject = ssc.ServerObject;
            ds.ServerObject1 = ssc.ServerObject1;
            ds.ImageFolder = ssc.ImageFolder;
            ds.TextFolder = ssc.TextFolder;
            ds.UsePricesWithVAT = ssc.UsePricesWithVAT;
            ds.MIPrice = ssc.MIPrice;
            ds.AlternativeUnload = ssc.AlternativeUnload;
            ds.DriverID = ssc.DriverID;
            ds.InstallationPath = ssc.InstallationPath;

            ds.Company = ssc.Company;
            ds.ProducerKey = ssc.ProducerKey;
            ds.MagoApplication = ssc.MagoApplication;
            ds.Usability = ssc.Usability;

            ds.DocumentType = ssc.DocumentType;
            ds.FileType = ssc.FileType;
            ds.ReplacementString = ssc.ReplacementString;
            ds.ReplacingString = ssc.ReplacingString;
            ds.ServerPartner = ssc.ServerPartner;

            ds.Option1 = ssc.Option1;
            ds.Option2 = ssc.Option2;
            ds.Option3 = ssc.Option3;

            ds.StringOption0 = ssc.StringOption0;
            ds.StringOption1 = ssc.StringOption1;
            ds.StringOption2 = ssc.StringOption2;
            ds.StringOption3 = ssc.StringOption3;
            ds.StringOption4 = ssc.StringOption4;
            ds.StringOption5 = ssc.StringOption5;
            ds.StringOption6 = ssc.StringOption6;
            ds.StringOption7 = ssc.StringOption7;
            ds.StringOption8 = ssc.StringOption8;
            ds.StringOption9 = ssc.StringOption9;

            ds.MailTo = ssc.MailTo;
            ds.MailFrom = ssc.MailFrom;

            ds.IDString = ssc.IDString;

            ds.OptionList = ssc.OptionList;
            ds.OptionList1 = ssc.OptionList1;
            ds.OptionList2 = ssc.OptionList2;

            ds.BoolOption0 = ssc.BoolOption0;
            ds.BoolOption1 = ssc.BoolOption1;
            ds.BoolOption2 = ssc.BoolOption2;
            ds.BoolOption3 = ssc.BoolOption3;
            ds.BoolOption4 = ssc.BoolOption4;
            ds.BoolOption5 = ssc.BoolOption5;
            ds.BoolOption6 = ssc.BoolOption6;
            ds.BoolOption7 = ssc.BoolOption7;
            ds.BoolOption8 = ssc.BoolOption8;
            ds.BoolOption9 = ssc.BoolOption9;

            ds.StringOption00 = ssc.StringOption00;
            ds.StringOption01 = ssc.StringOption01;
            ds.StringOption02 = ssc.StringOption02;
            ds.StringOption03 = ssc.StringOption03;
            ds.StringOption04 = ssc.StringOption04;
            ds.StringOption05 = ssc.StringOption05;
            ds.StringOption06 = ssc.StringOption06;
            ds.StringOption07 = ssc.StringOption07;
            ds.StringOption08 = ssc.StringOption08;
            ds.StringOption09 = ssc.StringOption09;

            ds.SelectedFile = ssc.SelectedFile;

            ds.MifareAuthorizationKey = ssc.MifareAuthorizationKey;
            ds.MifareBlockNumber = ssc.MifareBlockNumber;

            ds.ObjectsGroupsList = ssc.ObjectsGroupsList;

            // An empty encoding is filled with a description of code page 1251 in the form
            // "EncodingName (HeaderName, 1251)". It is written into the section object as well, so
            // later reads of ssc.ServerEncoding see it.
            if (string.IsNullOrEmpty(ssc.ServerEncoding))
            {
                Encoding cp1251 = Encoding.GetEncoding(1251);
                ssc.ServerEncoding = cp1251.EncodingName + " (" + cp1251.HeaderName + ", " + cp1251.CodePage.ToString() + ")";
            }
            ds.ServerEncoding = ssc.ServerEncoding;

            // Each numeric setting is converted on its own. Any exception, such as FormatException
            // for "abc" or OverflowException for a value beyond Int32, gives that setting's fixed
            // fallback: 1, 0, 9600, 1, 30 and 30 in order. A null value converts to 0 without an
            // exception.
            try
            {
                ds.StringStartIndex = Convert.ToInt32(ssc.StringStartIndex);
            }
            catch
            {
                ds.StringStartIndex = 1;
            }

            try
            {
                ds.StringLengthOut = Convert.ToInt32(ssc.StringLengthOut);
            }
            catch
            {
                ds.StringLengthOut = 0;
            }

            try
            {
                // The first three characters of the baud rate text are dropped before parsing, so
                // a text such as "ABC19200" gives 19200. Text of exactly three characters leaves
                // an empty string, and shorter text makes Substring throw; both fall back to 9600.
                ds.BaudRate = Convert.ToInt32(ssc.BaudRate.ToString().Substring(3));
            }
            catch
            {
                ds.BaudRate = 9600;
            }

            try
            {
                ds.PortNumber = Convert.ToInt32(ssc.PortNumber);
            }
            catch
            {
                ds.PortNumber = 1;
            }

            try
            {
                ds.SendDataInterval = Convert.ToInt32(ssc.SendDataInterval);
            }
            catch
            {
                ds.SendDataInterval = 30;
            }

            try
            {
                ds.GetDataInterval = Convert.ToInt32(ssc.GetDataInterval);
            }
            catch
            {
                ds.GetDataInterval = 30;
            }

            ds.Initialize();
        }

        public void UpdateConfig(string serverId)
        {
            // Copies the current server's settings back into the section named serverId. Nothing
            // is saved here, so a caller must save the configuration to keep the change. The
            // server comes from GetCurrentServer, chosen by GlobalData.CurrentSection, which may
            // create and add it.
            ServerSectionConfig ssc = (ServerSectionConfig)GlobalData.Config.GetSection(serverId);

            DeviceServer ds = GetCurrentServer();
            RefreshConfigData(ssc, ds);
        }

        // приема се, че промените по формата са с големи приоритет от настройките във файла
        // затова, те се обновяват само при необходимост /когато се запаметяват настройките/
        public void RefreshConfigData(ServerSectionConfig ssc, DeviceServer ds)
        {
            // Only these two settings flow back from the server to the section; every other value
            // on the server stays out of the configuration.
            ssc.DriverID = ds.DriverID;
            ssc.Interface = ds.Interface;
        }

        // зареждане с настройките от конфигурационния файл и автоматичен старт 
        public void StartServers(bool allServers)
        {
            // With allServers false only AutoStart servers start; with true, every server in the
            // list does. StartServer adds nothing to the list for a server it finds, so the
            // collection being enumerated stays unchanged.
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                if (server.AutoStart || allServers)
                {
                    StartServer(server.ServerId);
                }
            }
        }

        /// <summary>
        /// Handles every server in the list with the id, not just the first. A running one is
        /// stopped, the license is checked where LicenseRequired is set, the settings are re-read,
        /// and the server starts only if the check passed. When no server has the id, AddServer
        /// builds one from its section and, if that succeeds, the new entry is started.
        /// </summary>
        public void StartServer(string serverId)
        {
            bool serverFound = false;

            bool serverStarted = true;

            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                if (server.ServerId == serverId)
                {
                    if (server.Started)
                    {
                        StopServer(serverId);
                    }
                    if (server.LicenseRequired)
                    {
                        serverStarted = CheckLicense(server);
                    }

                    // Settings are re-read from the configuration before every start, so values
                    // saved to the section take effect here.
                    InitializeServer(serverId);

                    serverFound = true;
                    if (serverStarted)
                    {
                        server.StartWorking();
                    }
                }
            }

            if (serverFound)
            {
                return;
            }

            DeviceServer addedServer = AddServer(serverId);
            InitializeServer(serverId);
            if (addedServer != null && GlobalData.ServerCollection.Count > 0)
            {
                // The last entry is the server AddServer just appended, because AddServer adds at
                // the end of the list.
                DeviceServer server = GlobalData.ServerCollection[GlobalData.ServerCollection.Count - 1];
                if (serverStarted)
                {
                    server.StartWorking();
                }
            }
        }

        // функция която проверява за лиценз
        private bool CheckLicense(DeviceServer deviceServer)
        {
            // Returns false only when a registration dialog is cancelled, or when a demo license
            // meets a server with NoDemo set. In the demo and licensed cases the offer to register
            // does not change the result: whatever the user answers, the value stays true.
            bool result = true;

            bool certificationNeeded = deviceServer.ExtendedLicenseRequired;

            int registrationResult = LicenseForm.GetLicenseStatus();

            switch (registrationResult)
            {
                case LicenseNotRegistered:
                    LicenseForm lf = new LicenseForm();

                    if (lf.ShowDialog() == System.Windows.Forms.DialogResult.Cancel)
                    {
                        result = false;
                    }
                    break;
                case LicenseNotCertified:
                    // The form built with true is the one shown for the not-certified status;
                    // cancelling it blocks the start, like the plain form above.
                    LicenseForm lf1 = new LicenseForm(true);

                    if (lf1.ShowDialog() == System.Windows.Forms.DialogResult.Cancel)
                    {
                        result = false;
                    }
                    break;
                case LicenseDemo:
                    if (deviceServer.NoDemo)
                    {
                        result = false;
                        MessageBox.Show(string.Format(GlobalData.TranslateManager.Localize("MB_NOTRIALVERSION"), deviceServer.ToString()), GlobalData.TranslateManager.Localize("MBC_INFORMATION"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else
                    {
                        if (certificationNeeded)
                        {
                            if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_TRIALVERSIONExtended"), GlobalData.TranslateManager.Localize("MBC_INFORMATION"), MessageBoxButtons.YesNo,
                                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                            {
                                LicenseForm lf2 = new LicenseForm();
                                lf2.ShowDialog();
                            }
                        }
                        else
                        {
                            if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_TRIALVERSION"), GlobalData.TranslateManager.Localize("MBC_INFORMATION"), MessageBoxButtons.YesNo,
                                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                            {
                                LicenseForm lf3 = new LicenseForm();
                                lf3.ShowDialog();
                            }
                        }
                    }
                    break;
                case LicenseLicensed:
                    // A licensed installation still gets the extended-license offer when the
                    // server needs certification; answering No leaves the start allowed.
                    if (certificationNeeded)
                    {
                        if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_TRIALVERSIONExtended"), GlobalData.TranslateManager.Localize("MBC_INFORMATION"), MessageBoxButtons.YesNo,
                                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                        {
                            LicenseForm lf4 = new LicenseForm();
                            lf4.ShowDialog();
                        }
                    }

                    break;
            }

            return result;
        }

        // функция за спиране на всички устройства
        public void StopServers()
        {
            // Calls StopWorking on every server, whether started or not.
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                server.StopWorking();
            }
        }

        // функция за спиране на дадено устройство
        public void StopServer(string serverId)
        {
            // Stops every server with the id, not only the first.
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                if (server.ServerId == serverId)
                {
                    server.StopWorking();
                }
            }
        }

        // функция, която връща дали дадено устройство е пуснато или не
        public bool IsServerStarted(string serverId)
        {
            // Reports the Started flag of the first matching server, and false when no server has
            // the id.
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                if (server.ServerId == serverId)
                {
                    return server.Started;
                }
            }

            return false;
        }

        // функция за достъп до дадено устройство от колекцията с устройства
        public DeviceServer GetServer(string serverId)
        {
            // Looks the server up by id first. If none is found, AddServer builds one from its
            // section and appends it, so a lookup can grow GlobalData.ServerCollection. Returns
            // null when AddServer cannot build one.
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                if (server.ServerId == serverId)
                {
                    return server;
                }
            }

            return AddServer(serverId);
        }

        // функция за достъп до текущото устройство
        public DeviceServer GetCurrentServer()
        {
            // Each call runs the server's Initialize again without re-reading the section, so
            // values already set on the object are kept. The result is null when
            // GlobalData.CurrentSection names no usable server section.
            DeviceServer server = GetServer(GlobalData.CurrentSection);

            if (server != null)
            {
                server.Initialize();
            }

            return server;
        }

        // функция за закачане на евент към работния процес
        private void ConfigureDeviceServer(BackgroundWorker deviceServer)
        {
            deviceServer.ProgressChanged += new ProgressChangedEventHandler(DeviceServerProgressChanged);
            deviceServer.RunWorkerCompleted += new RunWorkerCompletedEventHandler(DeviceServerRunWorkerCompleted);
        }

        private void DeviceServerProgressChanged(object sender, ProgressChangedEventArgs e)
        {
        }

        private void DeviceServerRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
        }
    }
}
