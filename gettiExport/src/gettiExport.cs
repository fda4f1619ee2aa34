using System;
using System.Collections.Generic;
using System.Text;
using System.Reflection;
using System.Windows.Forms;

using System.Xml;


namespace gettiExport

{
    public partial class gettiExport: JalreTia.DeviceServer
    {
        // Name for current component implementation
        // Important! All Device Servers must have such constant.
        // Device Manager uses it to create specified Device Servers
        public const string SERVER_TYPE_NAME = "getti Export";

        // Can use custom Encoding
        private Encoding defaultEncoding;

        // For getti
        private string folderToWrite;
        /// <summary>
        /// Holds the same path as folderToWrite; the exchange folder serves both for outgoing XML
        /// and for files pulled from the SFTP "out" directory.
        /// </summary>
        private string folderToWatch;
        private string sequenceNumber;
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Shared guard for the send and get ticks: while one handler runs, the other returns at
        /// once so the two never overlap.
        /// </summary>
        private bool deviceBusy;
        private string ArchiveDirectory = "ARCHIVE"; // По задание эта константа трябва да е ARCHIVE
        /// <summary>
        /// Можете да използвате този обект за изпращане към/ получаване от SFTP сървър.
        /// </summary>
        private SharpSsh.Sftp sshCp;
        /// <summary>
        /// Set by zip_SaveProgress while a save is in progress and cleared on Saving_Completed;
        /// WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking = false;
        /// <summary>
        /// One writer shared by WriteToXML, WriteCheckSumFile and the recursive WriteObjToXML, so
        /// only one document can be written at a time.
        /// </summary>
        private System.Xml.XmlWriter xmlWriter;
        private string tempExchangeOutFolder;
        /// <summary>
        /// WriteToXML finds this field by the name "Purchases" through reflection, so renaming it
        /// breaks XML output.
        /// </summary>
        public _Purchases Purchases;
        /// <summary>
        /// Stays null when no control file is due; WriteToXML writes the checksum file only when it
        /// is non-null and BoolOption0 is set.
        /// </summary>
        public _checksum checksum;
        public string sentFilesFolder;

        /// <summary>
        /// Static cache of the goods ID-field lookup, filled on first use and never refreshed, so
        /// goods added later map to "0".
        /// </summary>
        public static System.Data.DataSet dsIDField = null;
        public gettiExport()
            : base()
        {
            // Each flag turns on one setting of the base device server; removing a flag hides that
            // setting from configuration.
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _Interface = true;
            _MultiDevice = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTypeSendData = true;
            _TimeToSendData = true;
            _GetDataInterval = true;
            _SendDataInterval = true;
            _GlobalExchangeFolder = true;
            _FTPServerAddress = true;
            _FTPServerPort = true;
            _HTTPAddress = true;
            _UserLogin = true;
            _UserPassword = true;
            _PartnerIDField = true;
            _GoodsIDField = true;
            _GoodsGroupList = true;
            _OnlyTimeToSendData = true;
            _StringOption0 = true;
            _BoolOption0 = true;

            LicenseRequired = true;
            ExtendedLicenseRequired = true;

            // Can be only single
            MultiDevice = false;

            // Can work with specified interfaces
            SupportedInterfaces = new List<JalreTia.Interfaces>() { 
				JalreTia.Interfaces.COM ,
				JalreTia.Interfaces.FTP,
				JalreTia.Interfaces.HTTP
			};

            // Can use custom Encoding
            defaultEncoding = Encoding.GetEncoding("utf-8");

            // Set Assembly Version property
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}
