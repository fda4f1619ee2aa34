/*
 * Declares the 1.0.041 service object for the HID device named in HardwareId; it inherits
 * everything from alpha400Net_1_0_35 and overrides only Test, which shows a message box.
 */
namespace alpha400NetSO
{
    using System;
    using System.Windows;
    using System.Windows.Forms;
    
    using Lanvarel.alpha400Net;
    
    [ServiceObject("Alpha-400K Service Object", "1.0.041")]
	[HardwareId(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
    public class alpha400Net_1_0_41 : alpha400Net_1_0_35
    {
        public alpha400Net_1_0_41()
			: base()
		{
		}

        public override void Test()
        {
			MessageBox.Show("1.0.031");
        }
    }    
}
