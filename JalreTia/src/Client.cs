using System;

namespace JalreTia
{
    /// <summary>
    /// A client of a server (a register, a scale, a named server...), edited in the Clients
    /// collection and kept in the .config as a ClientConf section named by RecordId.
    /// </summary>
    public class Client
    {
        public string ECRSerialNumber { get; set; }
        public string Liter { get; set; }
        public string Partner { get; set; }
        public string Object { get; set; }
        public string ServerId { get; set; }
        public string RecordId { get; set; }
        public string ExchangeFolderInbox { get; set; }
        public string ExchangeFolderOutbox { get; set; }
        public int Driver { get; set; }

        /// <summary>
        /// A new client belongs to the current server; its RecordId starts with a letter, so that it
        /// is a valid section name.
        /// </summary>
        public Client()
        {
            RecordId = "R" + Guid.NewGuid().ToString("N");
            ServerId = GlobalData.CurrentSection;
            ECRSerialNumber = "";
            Liter = "";
            Partner = "";
            Object = "";
            ExchangeFolderInbox = "";
            ExchangeFolderOutbox = "";
        }

        public Client(ClientConf cc)
        {
            RecordId = cc.RecordId;
            ServerId = cc.ServerId;
            ECRSerialNumber = cc.ECRSerialNumber;
            Liter = cc.Liter;
            Partner = cc.Partner;
            Object = cc.Object;
            ExchangeFolderInbox = cc.ExchangeFolderInbox;
            ExchangeFolderOutbox = cc.ExchangeFolderOutBox;
            Driver = cc.Driver;
        }

        /// <summary>
        /// The client list box and SectionManager.RefreshConfig match clients by this text.
        /// </summary>
        public override string ToString()
        {
            return ECRSerialNumber;
        }
    }
}
