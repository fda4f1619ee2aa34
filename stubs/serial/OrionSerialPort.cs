// Stands in for System.IO.Ports.SerialPort in OrionECROnline, which answers its register from
// the port's DataReceived event: Mono 6.8's SerialPort never raises that event on Linux. Compiled
// into 026's project in its own namespace, so its `new SerialPort()` binds here. Under Mono, while
// the port is open, a background thread raises the event (through the port's own internal
// OnDataReceived) whenever bytes wait, as the Windows serial driver's event thread does; on .NET
// it is the plain SerialPort.
using System;
using System.IO.Ports;
using System.Reflection;
using System.Threading;

namespace OrionECROnline
{
    internal class SerialPort : System.IO.Ports.SerialPort
    {
        private static readonly MethodInfo onDataReceived = Type.GetType("Mono.Runtime") is null ? null :
            typeof(System.IO.Ports.SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(SerialDataReceivedEventArgs) }, null);

        private volatile Thread _poll;

        public new void Open()
        {
            base.Open();
            if (onDataReceived is null) return;

            object[] args = { Activator.CreateInstance(typeof(SerialDataReceivedEventArgs), BindingFlags.Instance | BindingFlags.NonPublic, null, new object[] { SerialData.Chars }, null) };
            Thread poll = null;
            poll = new Thread(() =>
            {
                while (_poll == poll && IsOpen)
                {
                    try
                    {
                        if (BytesToRead > 0) onDataReceived.Invoke(this, args);
                    }
                    catch (Exception) { } // the port was closed under the handler
                    Thread.Sleep(15);
                }
            }) { IsBackground = true, Name = "SerialPort DataReceived" };
            _poll = poll;
            poll.Start();
        }

        /// <summary>Close and Dispose both end here: the poll stops.</summary>
        protected override void Dispose(bool disposing)
        {
            _poll = null;
            base.Dispose(disposing);
        }
    }
}
