// Stand-in for the WinSCP .NET assembly (WinSCPnet, not served by any registry): the members
// 019 BeldaTix calls, handing on to FluentFTP. ExecutablePath is kept but no WinSCP.exe is run.
using System;
using System.Collections.Generic;
using System.IO;
using FluentFTP;

namespace WinSCP
{
    public enum Protocol { Sftp, Scp, Ftp, Webdav, S3 }
    public enum FtpMode { Passive, Active }
    public enum FtpSecure { None, Implicit, ExplicitTls, ExplicitSsl = ExplicitTls }
    public enum TransferMode { Binary, Ascii, Automatic }

    public sealed class SessionOptions
    {
        public Protocol Protocol { get; set; }
        public string HostName { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public int PortNumber { get; set; }
        public FtpMode FtpMode { get; set; }
        public FtpSecure FtpSecure { get; set; }
    }

    public sealed class TransferOptions
    {
        public TransferMode TransferMode { get; set; }
    }

    public sealed class TransferEventArgs
    {
        public string FileName { get; internal set; }
    }

    public sealed class TransferOperationResult
    {
        public List<TransferEventArgs> Transfers { get; } = new List<TransferEventArgs>();
        internal Exception Failure;
        public bool IsSuccess { get { return Failure == null; } }
        public void Check() { if (Failure != null) throw Failure; }
    }

    public sealed class Session : IDisposable
    {
        private FtpClient client;
        public string ExecutablePath { get; set; }
        public bool DisableVersionCheck { get; set; }
        public bool Opened { get { return client != null && client.IsConnected; } }

        /// <summary>
        /// Protocol is ignored: every session is FTP or FTPS via FluentFTP, where WinSCP opens the
        /// protocol set.
        /// </summary>
        public void Open(SessionOptions options)
        {
            client = new FtpClient(options.HostName, options.UserName, options.Password, options.PortNumber);
            client.Config.DataConnectionType = options.FtpMode == FtpMode.Passive ? FtpDataConnectionType.PASV : FtpDataConnectionType.PORT;
            if (options.FtpSecure != FtpSecure.None)
            {
                client.Config.EncryptionMode = options.FtpSecure == FtpSecure.Implicit ? FtpEncryptionMode.Implicit : FtpEncryptionMode.Explicit;
                // Any TLS certificate passes here, where WinSCP rejects an untrusted one unless
                // given its fingerprint or told to accept any.
                client.Config.ValidateAnyCertificate = true;
            }
            client.Connect();
        }

        /// <summary>
        /// options is ignored here, unlike WinSCP.
        /// </summary>
        public TransferOperationResult PutFiles(string localPath, string remotePath, bool remove, TransferOptions options)
        {
            var result = new TransferOperationResult();
            try
            {
                if (client.UploadFile(localPath, remotePath, FtpRemoteExists.Overwrite, true) == FtpStatus.Failed)
                    throw new IOException("Upload of " + localPath + " failed");
                result.Transfers.Add(new TransferEventArgs { FileName = localPath });
                if (remove) File.Delete(localPath);
            }
            catch (Exception ex) { result.Failure = ex; }
            return result;
        }

        public void Dispose() { if (client != null) client.Dispose(); client = null; }
    }
}
