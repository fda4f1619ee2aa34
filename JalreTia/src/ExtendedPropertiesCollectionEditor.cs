/*
 * Customises the dialog the property grid opens for a device collection. After the base form is
 * built, a Load handler walks its child controls, relabels them through the translation services,
 * hides the reorder buttons and adjusts the embedded property grid. Captions come from the
 * translator of the current device server when one is known, otherwise from the global translator.
 * Closing the form asks the section manager to refresh its configuration.
 */
using System;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Drawing;
using System.Diagnostics;
using JalreTia.PropertyGridExt;

namespace JalreTia
{
    /// <summary>
    /// Works like CollectionEditor, but allows us to add some custom controls to editor form.
    /// </summary>
    class ExtendedPropertiesCollectionEditor : CollectionEditor
    {
        /// <summary>
        /// Filled on the first form creation and only replaced while it is still null, so later
        /// forms from this editor instance keep the captions of the first server found.
        /// </summary>
        private DeviceServer _currentDeviceServer;

        /// <summary>
        /// Ctor.
        /// </summary>
        /// <param name="t"></param>
        public ExtendedPropertiesCollectionEditor(Type t)
            : base(t)
        {
            Trace.WriteLine("ExtendedPropertiesCollectionEditor() ctor");
        }

        /// <summary>
        /// Creates a collection form borrowed from CollectionEditor.
        /// </summary>
        /// <returns></returns>
        protected override CollectionEditor.CollectionForm CreateCollectionForm()
        {
            if (_currentDeviceServer == null)
            {
                _currentDeviceServer = GlobalData.ServerManager.GetCurrentServer();
            }

            ListBox lb1 = null;
            // The base form is created here, but its controls are changed only in the Load
            // handler, so the changes are applied when the form is shown.
            CollectionEditor.CollectionForm collform = base.CreateCollectionForm();

            collform.Load += delegate(object sender, EventArgs e)
            {      
                collform.HelpButton = false;
                collform.Font = new Font(new FontFamily("Microsoft Sans Serif"), 12, FontStyle.Regular, GraphicsUnit.Pixel);
                collform.BackColor = System.Drawing.Color.FromArgb(235, 243, 255);
                // The title and both label captions use the server-specific translator, keyed by
                // the server's ToString(), when a server is known, and fall back to the global
                // translator otherwise.
                collform.Text = _currentDeviceServer == null ? GlobalData.TranslateManager.Localize("DevicePropertiesEditor") : GlobalData.GlobalTranslateManager[_currentDeviceServer.ToString()].Localize("DevicePropertiesEditor");
                Label PropertiesLabel = new Label();
                string membersText = _currentDeviceServer == null ? GlobalData.TranslateManager.Localize("DeviceCollection") : GlobalData.GlobalTranslateManager[_currentDeviceServer.ToString()].Localize("DeviceCollection");
                string PropertiesText = _currentDeviceServer == null ? GlobalData.TranslateManager.Localize("DeviceProperties") : GlobalData.GlobalTranslateManager[_currentDeviceServer.ToString()].Localize("DeviceProperties");

                // Only two levels are walked, the form's children and their children, so every
                // control matched below must sit exactly one container deep in the base form's
                // layout.
                foreach (Control d in collform.Controls)
                {
                    foreach (Control c in d.Controls)
                    {
                        // Controls are matched by runtime type name or by their Name, since the
                        // base form exposes them only as plain child controls.
                        if (c.GetType().ToString() == "System.Windows.Forms.Label")
                        {
                            if (c.Text == "&Members:" || c.Text == "&Члены:")
                                c.Text = membersText;
                            }
                        if (c.GetType().ToString() == "System.Windows.Forms.Label")
                        {
                            // A substring match is used, so any caption containing one of these
                            // texts is caught; the label found is remembered for the list box and
                            // grid handlers below.
                            if (c.Text.Contains("&Properties") || c.Text.Contains("&properties") || c.Text.Contains("&Cвойства"))
                            {
                                PropertiesLabel = (Label)c;
                                PropertiesLabel.Text = PropertiesText;
                            }
                        }
                        if (c.GetType().ToString() == "System.ComponentModel.Design.CollectionEditor+FilterListBox")
                        {
                            lb1 = (ListBox)c;
                            ((ListBox)c).Sorted = false;
                            // The handler captures whatever PropertiesLabel holds at this point;
                            // if the list box is visited before the properties label, it captures
                            // the placeholder Label created above instead.
                            Label properties = PropertiesLabel;
                            ((ListBox)c).SelectedIndexChanged += (sndr, ea) => { properties.Text = PropertiesText; };
                        }
                        if (c.Name == "addRemoveTableLayoutPanel")
                        {
                            foreach (Control button in c.Controls)
                            {
                                switch (button.Name)
                                {
                                    case "addButton":
                                        button.Text = GlobalData.TranslateManager.Localize("Add"); break;
                                    case "removeButton":
                                        button.Text = GlobalData.TranslateManager.Localize("Remove"); break;
                                }
                            }
                        }
                        // With the up and down buttons hidden, items cannot be reordered from this
                        // dialog.
                        if (c.Name == "upButton")
                        {
                            c.Visible = false;
                        }
                        if (c.Name == "downButton")
                        {
                            c.Visible = false;
                        }
                       
                        if (c.Name == "okCancelTableLayoutPanel")
                        {
                            foreach (Control button in c.Controls)
                            {
                                switch (button.Name)
                                {
                                    case "okButton":
                                        button.Text = GlobalData.TranslateManager.Localize("Ok"); break;
                                    case "cancelButton":
                                        button.Text = GlobalData.TranslateManager.Localize("Cancel"); break;
                                }
                            }
                        }

                        // The embedded grid shows its help pane, hides its toolbar and draws lines
                        // in the form's background tint; its selection handler reapplies the
                        // properties caption just as the list box handler does.
                        if (c.GetType().ToString() == "System.Windows.Forms.Design.VsPropertyGrid")
                        {
                            Label properties = PropertiesLabel;
                            ((PropertyGrid)c).SelectedGridItemChanged += (sndr, segichd) => { properties.Text = PropertiesText; };
                            ((PropertyGrid)c).HelpVisible = true;
                            ((PropertyGrid)c).ToolbarVisible = false;
                            ((PropertyGrid)c).HelpBackColor = SystemColors.Info;
                            ((PropertyGrid)c).LineColor = System.Drawing.Color.FromArgb(235, 243, 255);
                        }
                    }
                }
            };
            // FormClosing fires on every close, whether through OK or Cancel, so the configuration
            // is refreshed even after a cancelled edit.
            collform.FormClosing += delegate(object sender, FormClosingEventArgs e)
            {
                GlobalData.SectionManager.RefreshConfig();
            };
            
            return (collform);
        }
    }
}
