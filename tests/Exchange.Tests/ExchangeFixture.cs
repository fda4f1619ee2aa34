using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using JalreTia;
using Shared;
using Xunit;

namespace Exchange.Tests
{
    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does (the tests run from bin/, so the plug-ins
    /// load from bin/DeviceDrivers), and the stand-in servers the exchanges talk to, each on a free
    /// 127.0.0.1 port, stopped again at the end. The start, PumpUntil and the servers are in
    /// tests/Shared/Host.cs.
    /// </summary>
    public class ExchangeFixture : HostStart, IDisposable
    {
        public readonly string Work = Path.Combine(Path.GetTempPath(), "ucexchange" + Guid.NewGuid().ToString("N").Substring(0, 8));
        private readonly List<Process> processes = new List<Process>();
        private readonly Dictionary<string, int> ports = new Dictionary<string, int>();

        public ExchangeFixture()
        {
            Directory.CreateDirectory(Work);
        }

        private Data.Good[] gettiGoods;
        /// <summary>
        /// The goods of the getti tests: made before the first getti job, because the plug-in reads the
        /// goods' ID field once per process.
        /// </summary>
        public Data.Good[] GettiGoods { get { return gettiGoods ?? (gettiGoods = Data.Goods()); } }

        /// <summary>The web-service stand-in (stubs/ExchangeServices); its folder is Work/web.</summary>
        public int Web { get { return Start("web", p => Run("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExchangeServices.exe") + " " + p + " " + Path.Combine(Work, "web"))); } }
        /// <summary>Debian's aiosmtpd, keeping mail in the maildir Work/mail.</summary>
        public int Smtp { get { return Start("smtp", p => Run("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" + p + " -c aiosmtpd.handlers.Mailbox " + Path.Combine(Work, "mail"))); } }
        /// <summary>Debian's sshd with sftp for the user ucsftp (password ucsecret).</summary>
        public int Sftp { get { return Start("sftp", p => Run("bash", Stub("servers/sftp.sh") + " " + p + " " + Path.Combine(Work, "sftp") + " ucsftp ucsecret")); } }
        /// <summary>Debian's pyftpdlib with explicit TLS for the user ucftp (password ucsecret), home Work/ftps/home.</summary>
        public int Ftps { get { return Start("ftps", p => Run("/usr/bin/python3", Stub("servers/ftps.py") + " " + p + " " + Path.Combine(Work, "ftps", "home") + " ucftp ucsecret")); } }

        private static string Stub(string name)
        {
            return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "stubs", name));
        }

        private int Start(string name, Action<int> start)
        {
            lock (ports)
            {
                if (ports.ContainsKey(name)) return ports[name];
                var l = new TcpListener(IPAddress.Loopback, 0);
                l.Start();
                int port = ((IPEndPoint)l.LocalEndpoint).Port;
                l.Stop();
                if (name == "ftps") port = 30000 + port % 20000; // its passive ports follow it
                start(port);
                DateTime end = DateTime.Now.AddSeconds(30);
                while (DateTime.Now < end)
                {
                    try { using (new TcpClient("127.0.0.1", port)) break; }
                    catch (SocketException) { Thread.Sleep(200); }
                }
                ports[name] = port;
                return port;
            }
        }

        private void Run(string file, string args)
        {
            var p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            p.OutputDataReceived += (s, e) => { };
            p.ErrorDataReceived += (s, e) => { };
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            processes.Add(p);
        }

        /// <summary>Creates a server of the type from a new server section, as ServerManager does.</summary>
        public static DeviceServer NewServer(string type, Action<ServerSectionConfig> settings)
        {
            return HostStart.NewServer(type, id => "T" + id.Substring(1, 8), settings);
        }

        /// <summary>
        /// Starts the server behind the licence check, as the program does once it passes, and runs
        /// the message loop until its timers have done their one run and it has stopped itself.
        /// </summary>
        public static void RunOnce(DeviceServer server, int seconds = 60)
        {
            server.StartWorking();
            Assert.True(server.Started, "the server did not start");
            PumpUntil(() => !server.Started, seconds);
            if (server.Started) server.StopWorking();
        }

        /// <summary>Calls a private job method of the plug-in (its timers call the same).</summary>
        public static object Call(object server, string method, params object[] args)
        {
            try
            {
                return server.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(server, args);
            }
            catch (TargetInvocationException ex) { throw ex.InnerException; }
        }

        public void Dispose()
        {
            foreach (var p in processes)
                try { if (!p.HasExited) p.Kill(); } catch { }
            try { Directory.Delete(Work, true); } catch { }
        }
    }

    [CollectionDefinition("Exchange")]
    public class ExchangeCollection : ICollectionFixture<ExchangeFixture> { }
}
