// Stand-in for Tamir SharpSSH's SharpSsh.Sftp (not served by any registry): the members the
// plug-ins call, handing on to SSH.NET's SftpClient.
using System.Collections;
using System.IO;
using Renci.SshNet;

namespace SharpSsh
{
    public class Sftp
    {
        private readonly string host, user, pass;
        private SftpClient client;

        public Sftp(string host, string user, string pass)
        {
            this.host = host; this.user = user; this.pass = pass;
        }

        public bool Connected { get { return client != null && client.IsConnected; } }

        public void Connect(int port)
        {
            client = new SftpClient(host, port, user, pass);
            client.Connect();
        }

        public void Close() { if (client != null) client.Disconnect(); }

        public ArrayList GetFileList(string dir)
        {
            var list = new ArrayList();
            foreach (var f in client.ListDirectory(dir)) list.Add(f.Name);
            return list;
        }

        public void Get(string[] remoteFiles, string localDir)
        {
            foreach (var r in remoteFiles)
                using (var s = File.Create(Path.Combine(localDir, Path.GetFileName(r))))
                    client.DownloadFile(r, s);
        }

        public void Put(string localFile, string remoteDir)
        {
            using (var s = File.OpenRead(localFile))
                client.UploadFile(s, remoteDir.TrimEnd('/') + "/" + Path.GetFileName(localFile));
        }

        public void Put(string[] localFiles)
        {
            foreach (var f in localFiles)
                using (var s = File.OpenRead(f))
                    client.UploadFile(s, Path.GetFileName(f));
        }

        public void Mkdir(string dir) { client.CreateDirectory(dir); }
    }
}
