/*
 * Runs other registered servers one after another on a schedule. Starting it creates IN and OUT
 * exchange folders and initialises the shared WHPro connection. It then creates three Windows
 * Forms timers: a send timer, a get timer and a one-second watcher. The send and get handlers
 * share one busy flag, so only one does work at a time, and each sets its timer's Tag to true once
 * its schedule has nothing more to run. The watcher stops the whole server when both Tags are
 * true.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using Timer = System.Windows.Forms.Timer;

namespace UCServerManager
{
    /// <summary>
    /// Each configured client stands for another server: SendDataToERP matches the client's
    /// ECRSerialNumber against a server's ServerName. That is why Initialize relabels the
    /// serial-number field as the server name.
    /// </summary>
    public class UCServerManager : DeviceServer
    {
        /// <summary>
        /// ToString returns this value, so it is also the key under which Initialize edits this
        /// server's translation tables.
        /// </summary>
        public const string SERVER_TYPE_NAME = "UC Server Manager";

        /// <summary>
        /// On the send and get timers, Tag is a done flag. It is false while the schedule can still
        /// fire and true once the timer is disabled or has run its last one-off job.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        /// <summary>
        /// Polls once a second and stops the server when both SendDataTimer.Tag and
        /// GetDataTimer.Tag are true.
        /// </summary>
        private Timer ThreadTimer;
        /// <summary>
        /// Shared by both tick handlers so a send and a get never run together. Windows Forms
        /// timers tick on the UI thread, so the only way in while work runs is re-entry through
        /// Application.DoEvents in SendDataToERP.
        /// </summary>
        private bool deviceBusy;
        private string ArchiveDirectory;
        /// <summary>
        /// StartWorking sets these to the OUT and IN subfolders of GlobalExchangeFolder and creates
        /// them if they are absent.
        /// </summary>
        private string folderToWrite;
        private string folderToWatch;
        private string sequenceNumber;

        private List<Client> actualClients;

        #region Server constructor
        public UCServerManager()
        {
            ArchiveDirectory = "ARCHIVE";

            #region Visibility Control
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _MultiDevice = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _ECRSerialNumber = true;
            _StartTypeSendData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _OnlyTimeToSendData = true;
            #endregion

            #region Server properties

            MultiDevice = true;
            WarehouseRequired = false;
            SupportedInterfaces = new List<Interfaces> { Interfaces.RS232_Interface };
            // GetName().ToString() gives the full assembly display name, with version, culture and
            // public key token, not just the version number.
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
            #endregion
        }
        #endregion

        public override void Initialize()
        {
            // Runs before the edits below, so they act on the tables as base.Initialize leaves
            // them.
            base.Initialize();
            #region Translations

            // Each key is removed before it is added again, so Add does not meet an existing
            // entry. The pairs replace device wording with server wording, because this server's
            // entries stand for other servers.
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("DeviceSerialNumber");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("DeviceSerialNumber");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("DeviceSerialNumber");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("DeviceSerialNumber");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("DeviceSerialNumber", "Имя сервера");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("DeviceSerialNumber", "Име на сървъра");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("DeviceSerialNumber", "Server name");
            // The ro table receives the English text.
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("DeviceSerialNumber", "Server name");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("Devices");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("Devices");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("Devices");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("Devices");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("Devices", "Серверы");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("Devices", "Сървъри");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("Devices", "Servers");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("Devices", "Servers");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("DeviceCollection");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("DeviceCollection");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("DeviceCollection");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("DeviceCollection");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("DeviceCollection", "Список серверов");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("DeviceCollection", "Списък на сървърите");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("DeviceCollection", "Servers list");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("DeviceCollection", "Servers list");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("DeviceProperties");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("DeviceProperties");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("DeviceProperties");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("DeviceProperties");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("DeviceProperties", "Свойства сервера");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("DeviceProperties", "Параметри на сървъра");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("DeviceProperties", "Server properties");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("DeviceProperties", "Server properties");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("DeviceInfo");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("DeviceInfo");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("DeviceInfo");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("DeviceInfo");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("DeviceInfo", "Информация о сервере");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("DeviceInfo", "Информация за сървъра");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("DeviceInfo", "Server information");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("DeviceInfo", "Server information");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("DevicePropertiesEditor");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("DevicePropertiesEditor");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("DevicePropertiesEditor");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("DevicePropertiesEditor");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("DevicePropertiesEditor", "Изменение параметров");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("DevicePropertiesEditor", "Промяна на параметри");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("DevicePropertiesEditor", "Paramaters editor");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("DevicePropertiesEditor", "Paramaters editor");

            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StartTypeSendData");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("StartTypeSendData");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("StartTypeSendData");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("StartTypeSendData");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StartTypeSendData", "Запуск");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("StartTypeSendData", "Стартиране");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("StartTypeSendData", "Start schedule");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("StartTypeSendData", "Start schedule"); 
            #endregion
        }

        #region Override base functions
        public override void StartWorking()
        {
            // Called before the Started check, so it runs even when the server is already started.
            base.StartWorking();
            try
            {
                // Start exchange thread
                if (!Started)
                {
                    // Only Shared_WH_Folder_Interface sets GlobalExchangeFolder to an Exchange
                    // folder under the application working folder. For any other interface, the
                    // value already held is used as the root for IN and OUT.
                    if (Interface == Interfaces.Shared_WH_Folder_Interface)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    // For example, a GlobalExchangeFolder of C:\App\Exchange gives
                    // C:\App\Exchange\OUT and C:\App\Exchange\IN.
                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";

                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    GlobalData.WHProInit(true);
                    // If WHPro is still null, the method returns with Started false and no timers
                    // created, so a later StartWorking call tries again.
                    if (GlobalData.WHPro is null) return;
                    Started = true;

                    // Created before the other two timers. Because it ticks on the UI thread, its
                    // first tick comes only after this method returns, by which time both Tags it
                    // reads exist.
                    ThreadTimer = new Timer() { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();
                    InitializeGetTimer();
                    Thread.Sleep(100);
                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception e)
            {
                // Any start-up failure is logged and passed to StopWorking, which only acts if
                // Started had already been set.
                Logger.RegisterMessage(this, e);
                StopWorking();
            }

            GC.Collect();
        }

        public override void StopWorking()
        {
            try
            {
                // Because of this guard, a second call or a call after a failed start does nothing
                // except the final GC.Collect.
                if (Started)
                {
                    Started = false;
                    // Reset here because an exception inside a tick handler reaches StopWorking
                    // without clearing the flag.
                    deviceBusy = false;
                    base.StopWorking();

                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    // The fields are nulled, so a new StartWorking must rebuild all three timers.
                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;

                    Started = false;

                    Logger.RegisterMessage(this, "Stopped");

                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
            }

            GC.Collect();
        }
        #endregion

        #region Private methods
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        private void InitializeSendTimer()
        {
            // Interval mode turns SendDataInterval minutes into milliseconds; for example, 15
            // gives 900000. Time and DateAndTime poll every 60000 ms, giving the minute-level
            // comparison one chance per minute. Manual is overridden to 1000 so its one-off run
            // happens a second after start.
            SendDataTimer = new Timer()
            {
                Interval = StartTypeSendData == StartTypes.Interval ? SendDataInterval * 60000 : 60000,
                Tag = false,
            };
            if (StartTypeSendData == StartTypes.Manual) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            // Disable never starts the timer and marks it done at once, so it does not hold the
            // server running.
            if (StartTypeSendData != StartTypes.Disable) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            // Same scheme as the send timer, driven by StartTypeGetData and GetDataInterval.
            GetDataTimer = new Timer()
            {
                Interval = StartTypeGetData == StartTypes.Interval ? GetDataInterval * 60000 : 60000,
                Tag = false,
            };
            if (StartTypeGetData == StartTypes.Manual) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.Disable) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }
        #endregion

        #region Events

        /// <summary>
        /// The timer is stopped while work runs, and each case decides whether to restart it, so a
        /// long SendDataToERP cannot pile up ticks. Manual and a matched DateAndTime leave the
        /// timer stopped and set Tag to true, which lets ThreadTimerTick shut the server down.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Returns without stopping the timer when the get handler, or an earlier send tick
                // re-entered through DoEvents, is still working. The timer keeps running and tries
                // again on its next tick.
                if (deviceBusy) return;
                deviceBusy = true;
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    case StartTypes.Manual:
                        {
                            SendDataToERP();

                            SendDataTimer.Tag = true;
                        }
                        break;

                    case StartTypes.Interval:
                        {
                            SendDataToERP();

                            SendDataTimer.Start();
                        }
                        break;

                    case StartTypes.Time:
                        {
                            // Matches when the current hour and minute equal TimeToSendData's; for
                            // example, 14:30:42 matches a TimeToSendData of 14:30. The run needs a
                            // tick to fall inside that minute, and since the timer always
                            // restarts, the same minute matches again on later days.
                            if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendDataToERP();

                            SendDataTimer.Start();
                        }
                        break;

                    case StartTypes.DateAndTime:
                        {
                            // Also compares the date, so the match can happen only once, after
                            // which the timer stays stopped. Both sides use the same format
                            // string, so the result does not depend on the culture's date
                            // separator.
                            if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                            {
                                SendDataToERP();

                                SendDataTimer.Tag = true;
                            }
                            else SendDataTimer.Start();
                        }
                        break;
                    default:
                        break;
                }

                // Reached only without an exception. On failure, StopWorking clears the flag
                // instead.
                deviceBusy = false;
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
                // A failure in any schedule stops the whole server, not just this timer.
                StopWorking();
            }
        }

        /// <summary>
        /// Mirrors SendDataTimerTick, using StartTypeGetData, TimeToGetData and GetDataFromERP.
        /// Because it shares deviceBusy with the send handler, a get tick during a send is skipped,
        /// not queued.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {

                if (deviceBusy) return;
                deviceBusy = true;
                GetDataTimer.Stop();

                switch (StartTypeGetData)
                {
                    case StartTypes.Manual:
                        {
                            GetDataFromERP();

                            GetDataTimer.Tag = true;
                        }
                        break;

                    case StartTypes.Interval:
                        {
                            GetDataFromERP();

                            GetDataTimer.Start();
                        }
                        break;

                    case StartTypes.Time:
                        {
                            if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetDataFromERP();

                            GetDataTimer.Start();
                        }
                        break;

                    case StartTypes.DateAndTime:
                        {
                            if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                            {
                                GetDataFromERP();

                                GetDataTimer.Tag = true;
                            }
                            else GetDataTimer.Start();
                        }
                        break;
                    default:
                        break;
                }

                deviceBusy = false;
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
                StopWorking();
            }
        }

        private void ThreadTimerTick(object sender, EventArgs e)
        {
            // Stopped while checking so the check cannot overlap with another tick. If either
            // schedule is Interval or Time, its Tag stays false and the server runs until it is
            // stopped from elsewhere.
            ThreadTimer.Stop();

            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }

        /// <summary>
        /// Handles clients in list order, one at a time. A stopped server is started through the
        /// server manager, and the loop then waits until that server reports it has stopped before
        /// moving on. Servers that are already running are left alone.
        /// </summary>
        private void SendDataToERP()
        {
            for (int i = 0; i < Clients.Count; i++)
            {
                try
                {
                    DeviceServer srv =GlobalData.ServerCollection.Find(item=>item.ServerName==Clients[i].ECRSerialNumber);
                    if(srv != null)
                    {
                        if (!srv.Started)
                        {
                            GlobalData.ServerManager.StartServer(srv.ServerId);
                            Logger.RegisterMessage(this, srv.ServerName + " started", true);
                            // Application.DoEvents keeps the UI and Windows Forms timers ticking
                            // while this waits. This server's tick handlers return early because
                            // deviceBusy is still true. ThreadTimer cannot stop it either, because
                            // the send Tag is set only after this method returns.
                            while (srv.Started)
                            {
                                Application.DoEvents();
                            }
                            Logger.RegisterMessage(this, srv.ServerName + " stopped", true);
                        }
                    }
                    else
                    {
                        // A missing server only sets ServerMessage, and the loop goes on with the
                        // next client.
                        ServerMessage = $"{Clients[i].ECRSerialNumber} not found";
                    }


                }
                catch (Exception exc)
                {
                    // Errors are caught per client, logging only the message, so one failing
                    // server does not stop the rest.
                    Logger.RegisterMessage(this, exc.Message);
                }
            }

            // Set once, after every client has been handled.
            ServerActiveState = ServerActiveState.NoActiveProcess;
        }

        private void GetDataFromERP()
        {
            // No transfer happens here; the method only resets ServerActiveState, so the get
            // schedule only decides when the get timer counts as done.
            ServerActiveState = ServerActiveState.NoActiveProcess;
        }

        #endregion

        #region Service functions

        public override string ToString()
        {
            // Also the translation key used throughout Initialize.
            return SERVER_TYPE_NAME;
        }
        #endregion
    }
}
