/*
 * Manages the server lifecycle. Initialize relabels two options and hides the login fields for
 * HTTP. StartWorking prepares folders, opens the database and starts three WinForms timers. The
 * send and get timers call SendDataToERP or GetDataFromERP by start type and set their Tag to true
 * once finished. The thread timer stops the server once both tags are true. deviceBusy keeps the
 * tick handlers from overlapping.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Collections.Generic;

using JalreTia;

namespace gettiExport
{
	public partial class gettiExport: DeviceServer
	{
		#region - Basic Methods -
		public override void Initialize() {
            base.Initialize();

            // Each label is removed before Add, so Add always starts with no existing entry for
            // that key.
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("StringOption0");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StringOption0", "Технический код");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("StringOption0", "Технически код");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("StringOption0", "Technical code");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("StringOption0", "Technical code");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption0");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption0", "Control file");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption0", "Control file");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption0", "Control file");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption0", "Control file");

            // With the HTTP interface, UserLogin and UserPassword are hidden from the property
            // grid.
            if (base.Interface == JalreTia.Interfaces.HTTP)
            {
                JalreTia.PropertyGridExt.PropertyAttributes pSer = new JalreTia.PropertyGridExt.PropertyAttributes("UserLogin");
                pSer.Order = 0;
                pSer.IsBrowsable = false;
                pSer.IsReadOnly = false;

                JalreTia.PropertyGridExt.PropertyAttributes pSer1 = new JalreTia.PropertyGridExt.PropertyAttributes("UserPassword");
                pSer1.Order = 0;
                pSer1.IsBrowsable = false;
                pSer1.IsReadOnly = false;

                AttributesList.Add(pSer);
                AttributesList.Add(pSer1);
            }

        }

        public override void StartWorking()
        {
            base.StartWorking();

            try
            {
                // A second start while already started does nothing.
                if (!Started)
                {
                    // Only FTP forces the exchange folder to AppWorkingFolder + "Exchange". Other
                    // interfaces keep the configured folder.
                    if (base.Interface == JalreTia.Interfaces.FTP)
                    {
                        base.GlobalExchangeFolder = GlobalData.AppWorkingFolder + @"Exchange";
                        if (!System.IO.Directory.Exists(GlobalExchangeFolder))
                            System.IO.Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    // The sent and OUT folders always sit under AppWorkingFolder\Exchange,
                    // whatever the interface. Writing and watching share the exchange folder.
                    sentFilesFolder = GlobalData.AppWorkingFolder + @"Exchange\Sent";
                    folderToWrite = base.GlobalExchangeFolder;
                    folderToWatch = base.GlobalExchangeFolder;
                    tempExchangeOutFolder = GlobalData.AppWorkingFolder + @"Exchange\OUT";
                    try
                    {
                        if (!Directory.Exists(folderToWrite) && !String.IsNullOrEmpty(folderToWrite))
                            Directory.CreateDirectory(folderToWrite);
                        if (!Directory.Exists(folderToWatch) && !String.IsNullOrEmpty(folderToWatch))
                            Directory.CreateDirectory(folderToWatch);
                        if (!Directory.Exists(tempExchangeOutFolder) && !String.IsNullOrEmpty(tempExchangeOutFolder))
                            Directory.CreateDirectory(tempExchangeOutFolder);
                        if (!Directory.Exists(sentFilesFolder) && !String.IsNullOrEmpty(sentFilesFolder))
                            Directory.CreateDirectory(sentFilesFolder);
                    }
                    catch (Exception ex)
                    {
                        JalreTia.Managers.Logger.RegisterMessage(this, ex.Message);
                    }

                    GlobalData.WHProInit(true);

                    // If the database could not be opened, the method returns with Started still
                    // false. The folders exist, but no timers are created.
                    if (GlobalData.WHPro == null)
                        return;

                    // Необходимо е да установите, че дейността е стартирана в променлива
                    // от тип bool - Started, като я поставите на стойност true.
                    Started = true;

                    #region - Timer -
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    InitializeConnection();
                    InitializeGetTimer();
                    // Adds a short delay between creating the get timer and the send timer.
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();

                    #endregion

                    JalreTia.Managers.Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                // Any startup failure is logged and StopWorking is called, which does nothing
                // unless Started was already set.
                JalreTia.Managers.Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        public override void StopWorking()
        {
			try 
			{
			     if (Started)
			     {
                     // // Необходимо е да установите, че дейността е спряна в променлива
                     // от тип bool - Started, като я поставите на стойност false.
                     Started = false;
                     // Clears the busy flag so a later start is not blocked by a run that was cut
                     // off.
                     deviceBusy = false;
			        
			        base.StopWorking();
			        
			        if ((sshCp != null) && (sshCp.Connected))
			        	sshCp.Close();
			        
                     ThreadTimer.Stop();
                     SendDataTimer.Stop();
                     GetDataTimer.Stop();
                     ThreadTimer = null;
                     SendDataTimer = null;
                     GetDataTimer = null;

                     Started = false;
			        
			        JalreTia.Managers.Logger.RegisterMessage(this, "Stopped");
			     }
			} 
			catch (Exception ex) 
			{
				JalreTia.Managers.Logger.RegisterMessage(this, ex);
			}
            GC.Collect();
		}

		public override void Init() {
            base.Init();

        }
		
		private void InitializeConnection() {
			GlobalData.WHProInit(true);
		}
		
		private void InitializeSendTimer() {
			SendDataTimer = new Timer();
			// Interval mode uses minutes × 60000 ms (5 gives 300000 ms). Daily and Once check once
			// a minute, and Automatic fires after 1 s. Manual_Only never starts and sets Tag to
			// true at once, so it counts as finished.
			SendDataTimer.Interval = this.StartTypeSendData == StartTypes.Interval ? this.SendDataInterval * 60000 : 60000;
			SendDataTimer.Tag = false;
			if (this.StartTypeSendData == StartTypes.Automatic)
				SendDataTimer.Interval = 1000;
			SendDataTimer.Tick += new EventHandler(SendDataTimerTick);
			if (this.StartTypeSendData != StartTypes.Manual_Only)
				SendDataTimer.Start();
			else
				SendDataTimer.Tag = true;
		}

		private void InitializeGetTimer() {
			GetDataTimer = new Timer();
			GetDataTimer.Interval = this.StartTypeGetData == StartTypes.Interval ? this.GetDataInterval * 60000 : 60000;
			GetDataTimer.Tag = false;
			if (this.StartTypeGetData == StartTypes.Automatic)
				GetDataTimer.Interval = 1000;
			GetDataTimer.Tick += new EventHandler(GetDataTimerTick);
			if (this.StartTypeGetData != StartTypes.Manual_Only)
				GetDataTimer.Start();
			else
				GetDataTimer.Tag = true;
		}
		
		private void SendDataTimerTick(Object sender, EventArgs e) {
			try 
			{
				// SendDataToERP calls Application.DoEvents, so the other timer's tick can run in
				// the middle of it. This guard makes that tick return without doing anything.
				if (deviceBusy) return;
				
				deviceBusy = true;
				// The timer is stopped during the run and restarted only by the modes that repeat.
				SendDataTimer.Stop();
				switch (StartTypeSendData) {
					case StartTypes.Automatic:
						{
							// Automatic runs once and sets Tag to true without restarting, which
							// lets the thread timer shut the server down.
							SendDataToERP();
							SendDataTimer.Tag = true;
							break;
						}
					case StartTypes.Interval:
						{
							SendDataToERP();
							SendDataTimer.Start();
							break;
						}
					case StartTypes.Daily:
						{
							// Daily runs when the clock's HH:mm equals the configured one, checked
							// on each one-minute tick, and the timer then keeps running.
							if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
								SendDataToERP();
							SendDataTimer.Start();
							break;
						}
					case StartTypes.Once:
						{
							// Once fires only when the full date and minute match. Until then the
							// timer is restarted so it checks again on the next tick.
							if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm")) {
								// Once also compares the date, so it fires a single time and then
								// counts as finished.
								SendDataToERP();
								SendDataTimer.Tag = true;
							}
							else
								SendDataTimer.Start();
							break;
						}
				}
				// Reached only without an exception. After an exception, StopWorking clears the
				// flag instead.
				deviceBusy = false;
			}
			catch (Exception ex)
			{
				JalreTia.Managers.Logger.RegisterMessage(this, ex);
				// A failing run stops the whole server, not just this timer.
				StopWorking();
			}
		}

		private void GetDataTimerTick(Object sender, EventArgs e) {
			try 
			{
				// Same guard as the send tick, against re-entry through DoEvents.
				if (deviceBusy) return;
				
				deviceBusy = true;
				GetDataTimer.Stop();
				switch (StartTypeGetData) {
					case StartTypes.Automatic:
						{
							GetDataFromERP();
							GetDataTimer.Tag = true;
							break;
						}
					case StartTypes.Interval:
						{
							GetDataFromERP();
							GetDataTimer.Start();
							break;
						}
					case StartTypes.Daily:
						{
							if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
								GetDataFromERP();
							GetDataTimer.Start();
							break;
						}
					case StartTypes.Once:
						{
							if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm")) {
								GetDataFromERP();
								GetDataTimer.Tag = true;
							}
							else
								GetDataTimer.Start();
							break;
						}
				}
				deviceBusy = false;
			}
			catch (Exception ex)
			{
				JalreTia.Managers.Logger.RegisterMessage(this, ex);
				StopWorking();
			}
		}
		
		/// <summary>
		/// Checks once a second whether both timers have set their Tag to true. Send in Automatic
		/// with get in Manual_Only stops the server after the first send. Otherwise the timer
		/// restarts.
		/// </summary>
		private void ThreadTimerTick(Object sender, EventArgs e) {
			ThreadTimer.Stop();
			if (((bool)SendDataTimer.Tag == true) && ((bool)GetDataTimer.Tag == true)) {
				// Shutdown DeviceServer
				StopWorking();
			}
			else
				ThreadTimer.Start();
		}
		#endregion - Basic methods -
	}
}
