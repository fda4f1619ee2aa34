/*
 * Service object 1.0.044: inherits all behaviour from 1.0.43 and overrides only Test to show its
 * own version.
 */
using System;
using System.Windows;


using System.Windows.Forms;

using Lanvarel.alpha400Net;
using Lanvarel.alpha400Net.EcrDevice;
using Lanvarel.alpha400Net.Editors;

namespace alpha400NetSO
{
[HardwareId(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
[ServiceObject("Alpha-400K Service Object", "1.0.044")]
public class alpha400Net_1_0_44 : alpha400Net_1_0_43
{
	public override void Test()
	{
		MessageBox.Show("1.0.44");
	}
}
}
