using System;
using System.Globalization;
using System.Threading;
using JalreTia;

namespace Shared
{
    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does: GlobalData.Instance reads the .config beside the
    /// working folder and registers the plug-ins of bin/DeviceDrivers (the tests run from bin/). The C#
    /// test projects' fixtures start from it (linked into each of them), and it holds what they share.
    /// </summary>
    public class HostStart
    {
        public HostStart()
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            if (GlobalData.ServerManager == null)
            {
                GlobalData.Instance(new string[0]);
                GlobalData.UpdateProperty("Culture", "en-US");
            }
        }

        /// <summary>
        /// Runs the message loop until the condition holds or the time is up, as the plug-ins' timers need.
        /// </summary>
        public static bool PumpUntil(Func<bool> condition, int seconds)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (!condition() && DateTime.Now < end)
            {
                System.Windows.Forms.Application.DoEvents();
                Thread.Sleep(20);
            }
            return condition();
        }

        /// <summary>
        /// A server section as the settings window writes it (its name made from its id), its clients, and
        /// its server as ServerManager builds it.
        /// </summary>
        public static DeviceServer NewServer(string type, Func<string, string> name, Action<ServerSectionConfig> settings, params Client[] clients)
        {
            string id = "S" + Guid.NewGuid().ToString("N");
            GlobalData.SectionManager.CreateSection(id, name(id));
            ServerSectionConfig ssc = (ServerSectionConfig)GlobalData.SectionManager.SectionHandle(id);
            ssc.ServerType = type;
            settings(ssc);
            GlobalData.SectionManager.UpdateInfo(id);
            foreach (Client c in clients)
            {
                c.ServerId = id;
                GlobalData.SectionManager.CreateSection(c);
            }
            return GlobalData.ServerManager.AddServer(id);
        }
    }
}
