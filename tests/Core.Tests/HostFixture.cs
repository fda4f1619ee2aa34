using System;
using System.Globalization;
using System.Threading;
using JalreTia;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does: GlobalData.Instance reads the .config beside the
    /// working folder and registers the plug-ins of bin/DeviceDrivers (the tests run from bin/).
    /// </summary>
    public class HostFixture
    {
        public HostFixture()
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            GlobalData.Instance(new string[0]);
            GlobalData.UpdateProperty("Culture", "en-US");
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
    }

    [CollectionDefinition("Host")]
    public class HostCollection : ICollectionFixture<HostFixture>
    {
    }
}
