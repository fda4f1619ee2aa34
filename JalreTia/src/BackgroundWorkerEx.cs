using System;
using System.ComponentModel;

namespace JalreTia
{
    /// <summary>
    /// The handler of the servers' state, message and stop events.
    /// </summary>
    public delegate void Handle(object sender, EventArgs e);

    /// <summary>
    /// The worker that runs a server's loop.
    /// </summary>
    public class BackgroundWorkerEx : BackgroundWorker
    {
    }
}
