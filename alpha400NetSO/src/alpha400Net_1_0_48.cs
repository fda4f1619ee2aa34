/*
 * Service object 1.0.048, derived from 1.0.47, registered as "Alpha-400 Service Object", with a
 * resource-built device name.
 */
using System;
using System.Windows.Forms;
using Lanvarel.alpha400Net;

namespace alpha400NetSO
{
[ServiceObject("Alpha-400 Service Object", "1.0.048")]
[HardwareIdAttribute(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
	public class alpha400Net_1_0_48 : alpha400Net_1_0_47
	{
		public override void Test()
		{
			MessageBox.Show("1.0.48");
		}

		/// <summary>
		/// Passes SerialNum and FwVersion to the resource format as arguments 0 and 1.
		/// </summary>
		public override string DeviceName
		{
			get
			{
				return String.Format(alpha400NetSO.Resources.IDS_ENVD_DEVICE_NAME, SerialNum, FwVersion);
			}
		}

	}
}
