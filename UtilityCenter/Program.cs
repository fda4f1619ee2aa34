using System;
using System.Windows.Forms;
using JalreTia;

namespace UtilityCenter
{
    static class Program
    {
        /// <summary>
        /// Opens the program's .config, loads the plug-ins from DeviceDrivers and starts the servers
        /// marked AutoStart (GlobalData.Instance), then runs the main window; the servers are
        /// stopped when the window closes.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            GlobalData.Instance(args);
            Application.Run(new MainForm());
            GlobalData.ServerManager.StopServers();
        }
    }
}
