/*
 * Shows the device servers of GlobalData.ServerCollection in a list and the selected one's section
 * settings in a property grid, with menu and tray commands that add, delete, start, stop and
 * configure them. Selecting a row runs ShowSelected, which makes that server the current section,
 * attaches a ServerSettings wrapper and puts the section into the grid. Each grid edit runs
 * SaveSettings, which reloads or initializes the server, writes the config, rebuilds the list and
 * reselects the row. Server events can arrive on other threads and are marshalled to the UI thread
 * to redraw one row. Captions come through T from the selected server, so Translate runs again
 * after each selection and language change.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using JalreTia;

namespace UtilityCenter
{
    /// <summary>
    /// The main window: the servers of UtilityCenter.config with their state, the settings of the
    /// selected one in a property grid, and the commands that add, delete, start and stop servers.
    /// </summary>
    public class MainForm : Form
    {
        private readonly MenuStrip menu = new MenuStrip();
        private readonly ToolStripMenuItem mnuActions = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuNew = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuDelete = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuStart = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuStop = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuStartAll = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuStopAll = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuRestartAll = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuSettings = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuLogs = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuGetInfo = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuExit = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuLanguage = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuLicensing = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuLicenseForm = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuRemoveLicense = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuHelp = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuNewVersion = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuAbout = new ToolStripMenuItem();
        /// <summary>
        /// The tray icon builds its own context menu, which the constructor fills with the Manage,
        /// Hide and Exit items.
        /// </summary>
        private readonly NotifyIcon tray = new NotifyIcon() { Icon = SystemIcons.Application, Text = Application.ProductName, ContextMenuStrip = new ContextMenuStrip() };
        private readonly ToolStripMenuItem mnuManage = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuHide = new ToolStripMenuItem();
        private readonly ToolStripMenuItem mnuTrayExit = new ToolStripMenuItem();
        private readonly ListView lvServers = new ListView();
        private readonly Label lblServers = new Label();
        private readonly Label lblProperties = new Label();
        private readonly PropertyGrid pgSettings = new PropertyGrid();
        /// <summary>
        /// Servers whose events are already subscribed. RefreshList rebuilds every row on each
        /// call, so without this set each refresh would add another handler and ServerChanged would
        /// run several times per event.
        /// </summary>
        private readonly HashSet<DeviceServer> watched = new HashSet<DeviceServer>();
        /// <summary>
        /// The ServerSettings wrapper for the section now in the grid. It is detached before a new
        /// one is attached, so at most one is attached at a time.
        /// </summary>
        private ServerSettings shownSettings;

        /// <summary>
        /// The order fixes both the SubItems indexes used by FillRow and the fallback captions in
        /// Translate. Each name must be a DeviceServer property name, or the descriptor lookup
        /// returns null and reading DisplayName throws.
        /// </summary>
        private static readonly string[] Columns = { "ServerName", "ServerType", "ServerId", "Interface", "AutoStart", "Started", "ServerActiveState", "ServerMessage" };
        /// <summary>
        /// Culture names: the menu shows each one's NativeName, and SetLanguage stores the chosen
        /// one under "Culture".
        /// </summary>
        private static readonly string[] Languages = { "ru-RU", "en-US", "bg-BG", "ro-RO" };

        public MainForm()
        {
            Text = Application.ProductName;
            Size = new Size(1000, 600);

            mnuActions.DropDownItems.AddRange(new ToolStripItem[] { mnuNew, mnuDelete, new ToolStripSeparator(), mnuStart, mnuStop,
                mnuStartAll, mnuStopAll, mnuRestartAll, new ToolStripSeparator(), mnuSettings, mnuLogs, mnuGetInfo, new ToolStripSeparator(), mnuExit });
            // One New item per registered server type. The clicked item's text is the dictionary
            // key passed to NewServer, so these items are never translated.
            foreach (string typeName in GlobalData.ServerDictionary.Keys)
                mnuNew.DropDownItems.Add(new ToolStripMenuItem(typeName, null, (s, e) => NewServer(((ToolStripItem)s).Text)));
            // Each iteration has its own foreach variable, so every language item passes its own
            // culture name to SetLanguage.
            foreach (string language in Languages)
                mnuLanguage.DropDownItems.Add(new ToolStripMenuItem(new CultureInfo(language).NativeName, null, (s, e) => SetLanguage(language)));
            mnuLicensing.DropDownItems.AddRange(new ToolStripItem[] { mnuLicenseForm, mnuRemoveLicense });
            mnuHelp.DropDownItems.AddRange(new ToolStripItem[] { mnuNewVersion, mnuAbout });
            tray.ContextMenuStrip.Items.AddRange(new ToolStripItem[] { mnuManage, mnuHide, mnuTrayExit });
            tray.Visible = true;
            menu.Items.AddRange(new ToolStripItem[] { mnuActions, mnuLanguage, mnuLicensing, mnuHelp });

            mnuDelete.Click += (s, e) => DeleteSelected();
            // Start and Stop act only when a row is selected, but the list is redrawn either way.
            mnuStart.Click += (s, e) => { if (SelectedId != null) GlobalData.ServerManager.StartServer(SelectedId); RefreshList(); };
            mnuStop.Click += (s, e) => { if (SelectedId != null) GlobalData.ServerManager.StopServer(SelectedId); RefreshList(); };
            mnuStartAll.Click += (s, e) => { GlobalData.ServerManager.StartServers(true); RefreshList(); };
            mnuStopAll.Click += (s, e) => { GlobalData.ServerManager.StopServers(); RefreshList(); };
            mnuRestartAll.Click += (s, e) => { GlobalData.ServerManager.RestartServers(); RefreshList(); };
            mnuSettings.Click += (s, e) => DriverSettings();
            mnuLogs.Click += (s, e) => ShowLog();
            mnuGetInfo.Click += (s, e) => ShowInfo();
            mnuExit.Click += (s, e) => Close();
            mnuLicenseForm.Click += (s, e) => ShowLicenseForm();
            mnuRemoveLicense.Click += (s, e) => RemoveLicense();
            mnuNewVersion.Click += (s, e) => MessageBox.Show(GlobalData.NewVersionInfo, T("NewVersion"));
            // Restoring from the tray takes three steps: show the form, un-minimize it, then bring
            // it to the front.
            mnuManage.Click += (s, e) => { Show(); WindowState = FormWindowState.Normal; Activate(); };
            mnuHide.Click += (s, e) => Hide();
            mnuTrayExit.Click += (s, e) => Close();
            // Disposing the icon on close removes it from the notification area.
            FormClosed += (s, e) => tray.Dispose();
            mnuAbout.Click += (s, e) => MessageBox.Show(Application.ProductName + " " + Application.ProductVersion, T("About"));

            lvServers.View = View.Details;
            lvServers.FullRowSelect = true;
            lvServers.MultiSelect = false;
            // HideSelection is false, so the selected row stays highlighted while the property
            // grid has focus.
            lvServers.HideSelection = false;
            lvServers.Dock = DockStyle.Fill;
            foreach (string column in Columns)
                lvServers.Columns.Add(column, 110);
            lvServers.SelectedIndexChanged += (s, e) => ShowSelected();

            lblServers.Dock = DockStyle.Top;
            lblProperties.Dock = DockStyle.Top;
            pgSettings.Dock = DockStyle.Fill;
            pgSettings.PropertySort = PropertySort.NoSort;
            pgSettings.ToolbarVisible = false;
            // Every edited value saves at once, and a running server is restarted with it.
            pgSettings.PropertyValueChanged += (s, e) => SaveSettings();

            SplitContainer split = new SplitContainer() { Dock = DockStyle.Fill, SplitterDistance = 560 };
            split.Panel1.Controls.Add(lvServers);
            split.Panel1.Controls.Add(lblServers);
            split.Panel2.Controls.Add(pgSettings);
            split.Panel2.Controls.Add(lblProperties);
            Controls.Add(split);
            Controls.Add(menu);
            MainMenuStrip = menu;

            // Captions are set before the list is first filled.
            Translate();
            RefreshList();
        }

        private string SelectedId
        {
            // MultiSelect is off, so at most one item is selected. The server itself sits in the
            // item's Tag.
            get { return lvServers.SelectedItems.Count == 0 ? null : ((DeviceServer)lvServers.SelectedItems[0].Tag).ServerId; }
        }

        private DeviceServer SelectedServer
        {
            get { return lvServers.SelectedItems.Count == 0 ? null : (DeviceServer)lvServers.SelectedItems[0].Tag; }
        }

        /// <summary>
        /// A caption by its key, from the selected server's dictionary where it has one.
        /// </summary>
        private string T(string key)
        {
            // The key doubles as the fallback text when no caption is found.
            return ServerSettings.Caption(SelectedServer, key, key);
        }

        private void Translate()
        {
            mnuActions.Text = T("Actions");
            mnuNew.Text = T("New");
            mnuDelete.Text = T("Delete");
            mnuStart.Text = T("Start");
            mnuStop.Text = T("Stop");
            mnuStartAll.Text = T("StartAll");
            mnuStopAll.Text = T("StopAll");
            mnuRestartAll.Text = T("RestartAll");
            mnuSettings.Text = T("Settings");
            mnuLogs.Text = T("Logs");
            mnuGetInfo.Text = T("GetInfo");
            mnuExit.Text = T("Exit");
            mnuLanguage.Text = T("Language");
            mnuLicensing.Text = T("Licensing");
            mnuLicenseForm.Text = T("Licensing");
            mnuRemoveLicense.Text = T("RemoveLicense");
            mnuHelp.Text = T("Help");
            mnuNewVersion.Text = T("NewVersion");
            mnuAbout.Text = T("About");
            mnuManage.Text = T("Manage");
            mnuHide.Text = T("Hide");
            mnuTrayExit.Text = T("Exit");
            lblServers.Text = T("DeviceCollection");
            lblProperties.Text = T("DeviceProperties");
            // State and message have no key of their own: the DeviceServer property's caption serves.
            for (int i = 0; i < Columns.Length; i++)
                lvServers.Columns[i].Text = ServerSettings.Caption(SelectedServer, Columns[i],
                    TypeDescriptor.GetProperties(typeof(DeviceServer))[Columns[i]].DisplayName);
        }

        /// <summary>
        /// Lists GlobalData.ServerCollection, keeping the selection, and follows each server's
        /// state, message and stop.
        /// </summary>
        private void RefreshList()
        {
            // The id is read before Clear drops the selection. The rows are new objects, so the
            // old selection is found again by ServerId: a deleted server leaves nothing selected.
            string selectedId = SelectedId;
            lvServers.BeginUpdate();
            lvServers.Items.Clear();
            foreach (DeviceServer server in GlobalData.ServerCollection)
            {
                // HashSet.Add returns false for a server already subscribed, so each server gets
                // one set of handlers.
                if (watched.Add(server))
                {
                    server.ServerActiveStateChanged += ServerChanged;
                    server.ServerMessageChanged += ServerChanged;
                    server.ServerStopped += ServerChanged;
                }
                // An array of Columns.Length empty strings creates all eight subitems, so FillRow
                // can index 0 to 7.
                ListViewItem item = new ListViewItem(new string[Columns.Length]) { Tag = server };
                lvServers.Items.Add(item);
                FillRow(item);
                if (server.ServerId == selectedId)
                    item.Selected = true;
            }
            lvServers.EndUpdate();
        }

        private void FillRow(ListViewItem item)
        {
            DeviceServer server = (DeviceServer)item.Tag;
            item.SubItems[0].Text = server.ServerName;
            // The server's ToString fills the ServerType column; ShowInfo uses it for the type as
            // well.
            item.SubItems[1].Text = server.ToString();
            item.SubItems[2].Text = server.ServerId;
            // Enum names and Yes/No pass through the translation manager, so they follow the
            // chosen language.
            item.SubItems[3].Text = GlobalData.TranslateManager.Localize(server.Interface.ToString());
            item.SubItems[4].Text = GlobalData.TranslateManager.Localize(server.AutoStart ? "Yes" : "No");
            item.SubItems[5].Text = GlobalData.TranslateManager.Localize(server.Started ? "Yes" : "No");
            item.SubItems[6].Text = GlobalData.TranslateManager.Localize(server.ServerActiveState.ToString());
            item.SubItems[7].Text = server.ServerMessage;
        }

        private void ServerChanged(object sender, EventArgs e)
        {
            // Events that arrive before the window has a handle, or after it is disposed, are
            // dropped, because BeginInvoke needs a live handle.
            if (!IsHandleCreated || IsDisposed)
                return;
            if (InvokeRequired)
            {
                // The same handler is re-posted to the UI thread with the same arguments, and it
                // does not wait, so the server's thread never blocks on the UI.
                BeginInvoke(new JalreTia.Handle(ServerChanged), sender, e);
                return;
            }
            // Rows are matched by reference, so only the row of the server that raised the event
            // is redrawn.
            foreach (ListViewItem item in lvServers.Items)
                if (item.Tag == sender)
                    FillRow(item);
            // The grid's Started row is the server's own state.
            if (sender == SelectedServer)
                pgSettings.Refresh();
        }

        /// <summary>
        /// The selected server becomes the current section; its settings go into the grid.
        /// </summary>
        private void ShowSelected()
        {
            // With no selection the grid is cleared, and the current section and wrapper are left
            // as they were.
            if (SelectedId == null)
            {
                pgSettings.SelectedObject = null;
                return;
            }
            GlobalData.CurrentSection = SelectedId;
            DeviceServer server = GlobalData.ServerManager.GetCurrentServer();
            GlobalData.CurrentClientCollection = server.Clients;
            // The previous wrapper is detached before the new one is attached.
            if (shownSettings != null)
                shownSettings.Detach();
            ServerSectionConfig section = (ServerSectionConfig)GlobalData.SectionManager.SectionHandle(SelectedId);
            shownSettings = new ServerSettings(section, server);
            shownSettings.Attach();
            // Setting null first makes the grid rebuild its rows even when the same section is
            // shown again, as after SaveSettings.
            pgSettings.SelectedObject = null;
            pgSettings.SelectedObject = section;
            // Captions depend on the selected server, so they are refreshed for the new one.
            Translate();
        }

        /// <summary>
        /// A changed setting goes to the server (a running one is restarted with it), the server's
        /// interface and driver back to the section, and the section to the .config.
        /// </summary>
        private void SaveSettings()
        {
            // The id is the current section that ShowSelected set, not read from the list.
            string id = GlobalData.CurrentSection;
            // A running server is reloaded with the new settings. A stopped one is only
            // initialized and stays stopped.
            if (GlobalData.ServerManager.IsServerStarted(id))
                GlobalData.ServerManager.ReloadServer(id);
            else
                GlobalData.ServerManager.InitializeServer(id);
            GlobalData.ServerManager.UpdateConfig(id);
            GlobalData.SectionManager.UpdateInfo(id);
            // The list is rebuilt first, then ShowSelected attaches a fresh wrapper and re-binds
            // the grid for the kept selection.
            RefreshList();
            ShowSelected();
        }

        /// <summary>
        /// A new server of the chosen type: its section first, then the server, which is not started.
        /// Its name is the type's, with the characters a file name can't hold replaced: the log's
        /// folder and some plug-ins' files are named after it.
        /// </summary>
        internal string NewServer(string typeName)
        {
            // The "N" format gives 32 hex digits without hyphens, so the id is 33 characters,
            // starting with S.
            string id = "S" + Guid.NewGuid().ToString("N");
            string name = typeName;
            // The backslash is appended to the invalid characters. For example, a type named
            // "Scale: A/B" becomes the name "Scale- A-B".
            foreach (char c in Path.GetInvalidFileNameChars().Concat(new[] { '\\' }))
                name = name.Replace(c, '-');
            // The section is created, given its type and saved before AddServer is called for that
            // id.
            GlobalData.SectionManager.CreateSection(id, name);
            ((ServerSectionConfig)GlobalData.SectionManager.SectionHandle(id)).ServerType = typeName;
            GlobalData.SectionManager.UpdateInfo(id);
            DeviceServer server = GlobalData.ServerManager.AddServer(id);
            // If AddServer returns null, Init is skipped, but the list is still refreshed and the
            // id is still returned.
            if (server != null)
                server.Init();
            RefreshList();
            // Selecting the new row raises SelectedIndexChanged, so its settings open in the grid.
            foreach (ListViewItem item in lvServers.Items)
                item.Selected = ((DeviceServer)item.Tag).ServerId == id;
            return id;
        }

        private void DeleteSelected()
        {
            // The && short-circuits, so without a selection no dialog appears and SelectedServer
            // is never read as null.
            if (SelectedId != null && MessageBox.Show(T("DeleteServerConfirmation") + " " + SelectedServer.ServerName + "?", T("DeleteServer"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                DeleteServer(SelectedId);
        }

        /// <summary>
        /// The server is stopped and dropped, and its section removed from the .config.
        /// </summary>
        internal void DeleteServer(string id)
        {
            // The server is removed before its section is deleted. The grid is cleared because it
            // may still show the deleted section.
            GlobalData.ServerManager.RemoveServer(id);
            GlobalData.SectionManager.DeleteSection(id);
            pgSettings.SelectedObject = null;
            RefreshList();
        }

        /// <summary>
        /// The plug-in's own settings dialog, then its set-up (which may fill its clients).
        /// </summary>
        private void DriverSettings()
        {
            DeviceServer server = SelectedServer;
            if (server == null)
                return;
            // ConfigServer runs only when the settings dialog returns true. The grid is re-shown
            // either way.
            if (server.OpenDriverSettings())
                server.ConfigServer();
            ShowSelected();
        }

        private void ShowLog()
        {
            DeviceServer server = SelectedServer;
            if (server == null)
                return;
            // The log window is modeless and owned by the main form. Its text is a snapshot taken
            // when it opens and is not updated.
            Form log = new Form() { Text = T("Logs") + " - " + server.ServerName, Size = new Size(700, 450) };
            TextBox text = new TextBox() { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, Dock = DockStyle.Fill, Text = ServerLog(server) };
            log.Controls.Add(text);
            // On Shown the caret moves to the end, so the newest entries are in view.
            log.Shown += (s, e) => { text.SelectionStart = text.TextLength; text.ScrollToCaret(); };
            log.Show(this);
        }

        /// <summary>
        /// The server's own report where its plug-in gives one, else the log that Logger writes for
        /// it, one file an hour in Logs/&lt;ServerName&gt; of the working folder: its newest entries,
        /// the last LogLength characters of its newest files, oldest first.
        /// </summary>
        internal static string ServerLog(DeviceServer server)
        {
            // A non-empty report from the plug-in is returned as it is, and the files are not
            // read.
            string report = server.ReportLog();
            // The working folder is joined to "Logs" by plain concatenation, so it must end with a
            // path separator.
            string folder = Path.Combine(GlobalData.AppWorkingFolder + "Logs", server.ServerName);
            if (report != "" || !Directory.Exists(folder))
                return report;
            string[] files = Directory.GetFiles(folder, "*.log");
            // Files are read from the end of the ordinal order, so their names must sort in time
            // order for the newest to come last.
            Array.Sort(files, StringComparer.Ordinal);
            // Newer files are prepended until LogLength is reached. For example, with three
            // 60,000-character files, the last two are read (120,000), then the trim keeps the
            // last 100,000, cutting 20,000 from the start of the older file.
            for (int i = files.Length - 1; i >= 0 && report.Length < LogLength; i--)
                report = File.ReadAllText(files[i]) + report;
            return report.Length > LogLength ? report.Substring(report.Length - LogLength) : report;
        }

        /// <summary>
        /// The cap on the log text, in characters.
        /// </summary>
        private const int LogLength = 100000;

        /// <summary>
        /// The selected server's name, type, description, version and last logged message.
        /// </summary>
        private void ShowInfo()
        {
            DeviceServer server = SelectedServer;
            // With no selection nothing is shown. Each value takes its own line.
            if (server != null)
                MessageBox.Show(string.Join(Environment.NewLine, server.ServerName, server.ToString(), server.ServerDescription,
                    server.AssemblyVersion, server.LastMessage), T("DeviceInfo"));
        }

        /// <summary>
        /// The licence state is read first: on a machine where it was never read, that writes the
        /// trial defaults with the user ID the dialog shows.
        /// </summary>
        private void ShowLicenseForm()
        {
            // The status must be read before the dialog opens, so that a first run has written its
            // defaults.
            LicenseForm.GetLicenseStatus();
            using (LicenseForm form = new LicenseForm())
                form.ShowDialog(this);
        }

        private void RemoveLicense()
        {
            // The default button is No, so pressing Enter does not remove the licence.
            if (MessageBox.Show(T("QuestionToRemoveLicense"), T("TitleQuestionToRemoveLicense"), MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                LicenseForm.WriteDefaults(true);
        }

        internal void SetLanguage(string language)
        {
            // The culture is stored first, then applied to the UI thread only. Other threads keep
            // their own culture.
            GlobalData.UpdateProperty("Culture", language);
            Thread.CurrentThread.CurrentUICulture = new CultureInfo(language);
            // Menus, labels, column headers and localized cells are redrawn in the new language.
            Translate();
            RefreshList();
        }
    }
}
