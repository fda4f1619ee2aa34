using System;
using System.IO;
using System.Linq;

namespace JalreTia.Managers
{
    /// <summary>
    /// The FTP client the plug-ins call (032, 019); it hands on to FluentFTP. Files go to and come
    /// from the remote's current folder under their own names; downloads land in the working
    /// folder.
    /// </summary>
    public class FtpClient
    {
        private readonly FluentFTP.FtpClient client;

        public FtpClient(string host, string user, string password, int timeout, int port)
        {
            client = new FluentFTP.FtpClient(host, user, password, port);
            client.Config.ConnectTimeout = timeout * 1000;
            client.Config.ReadTimeout = timeout * 1000;
            client.Config.DataConnectionConnectTimeout = timeout * 1000;
            client.Config.DataConnectionReadTimeout = timeout * 1000;
        }

        public void Login()
        {
            client.Connect();
        }

        public void Upload(string localFile)
        {
            client.UploadFile(localFile, Path.GetFileName(localFile));
        }

        public void Download(string remoteFile)
        {
            client.DownloadFile(Path.Combine(Directory.GetCurrentDirectory(), Path.GetFileName(remoteFile)), remoteFile);
        }

        public string[] GetFileList()
        {
            return client.GetNameListing().Select(Path.GetFileName).ToArray();
        }

        public void Close()
        {
            client.Disconnect();
        }
    }
}
