using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using JalreTia;
using Microsoft.Win32;
using Shared;
using UtilityCenter;
using Xunit;

namespace UtilityCenter.Tests
{
    /// <summary>
    /// A licensed plug-in known only to these tests: it is put into GlobalData.ServerDictionary by
    /// hand, and it notes whether it was started.
    /// </summary>
    public class LicensedProbe : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Licence Probe";
        public bool Worked;

        public LicensedProbe()
        {
            LicenseRequired = true;
            WarehouseRequired = false;
        }

        public override void StartWorking()
        {
            Worked = true;
            Started = true;
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }

    /// <summary>
    /// A plug-in known only to these tests, its type's name holding a "/" as some real ones do: it
    /// runs until it is stopped.
    /// </summary>
    public class Probe : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Import/Export Probe";

        public Probe()
        {
            WarehouseRequired = false;
        }

        public override void StartWorking()
        {
            Started = true;
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }

    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does (the tests run from bin/, so the plug-ins of
    /// bin/DeviceDrivers are loaded), as tests/Core.Tests does (tests/Shared/Host.cs).
    /// </summary>
    public class StartFixture : HostStart
    {
    }

    public class UtilityCenterTests : IClassFixture<StartFixture>, IDisposable
    {
        /// <summary>
        /// The licence state is left as on a machine that never ran the program.
        /// </summary>
        public void Dispose()
        {
            EraseLicence();
        }


        /// <summary>
        /// Mono keeps the registry in files; the licence state lives in these two keys.
        /// </summary>
        private static void EraseLicence()
        {
            Registry.ClassesRoot.DeleteSubKeyTree("MSWM", false);
            Registry.LocalMachine.DeleteSubKeyTree(@"Software\Telbebex\Utility Center", false);
        }

        private static string ConfigText()
        {
            return File.ReadAllText(GlobalData.Config.FilePath);
        }

        [Fact]
        public void PluginsAreRegisteredFromDeviceDrivers()
        {
            Assert.Equal("UCServerManager.UCServerManager", GlobalData.ServerDictionary["UC Server Manager"].FullName);
        }

        [Fact]
        public void NewServerSectionIsWrittenAndDeletedOneRemoved()
        {
            using (MainForm form = new MainForm())
            {
                string id = form.NewServer("UC Server Manager");
                Assert.Contains("<" + id + " ", ConfigText());
                Assert.Contains("serverType=\"UC Server Manager\"", ConfigText());
                Assert.True(GlobalData.ServerManager.GetServer(id) is DeviceServer);

                form.DeleteServer(id);
                Assert.DoesNotContain("<" + id + " ", ConfigText());
                Assert.DoesNotContain("\"" + id + "\"", ConfigText());
                Assert.DoesNotContain(GlobalData.ServerCollection, s => s.ServerId == id);
            }
        }

        /// <summary>
        /// The Clients collection edited as the collection editor leaves it: one client changed, the
        /// other removed; the .config read again from disk holds just the changed one.
        /// </summary>
        [Fact]
        public void EditedClientsAreRewrittenAndRemovedOneGoes()
        {
            using (MainForm form = new MainForm())
            {
                string id = form.NewServer("UC Server Manager");
                GlobalData.CurrentSection = id;
                GlobalData.CurrentClientCollection = new List<Client> { new Client { ECRSerialNumber = "A" }, new Client { ECRSerialNumber = "B" } };
                GlobalData.SectionManager.RefreshConfig();
                string removed = GlobalData.CurrentClientCollection[0].RecordId;
                GlobalData.CurrentClientCollection.RemoveAt(0);
                GlobalData.CurrentClientCollection[0].Liter = "edited";
                GlobalData.SectionManager.RefreshConfig();

                Configuration fresh = ConfigurationManager.OpenMappedExeConfiguration(
                    new ExeConfigurationFileMap { ExeConfigFilename = GlobalData.Config.FilePath }, ConfigurationUserLevel.None);
                List<ClientConf> clients = fresh.Sections.Cast<ConfigurationSection>().OfType<ClientConf>().Where(c => c.ServerId == id).ToList();
                GlobalData.CurrentClientCollection.Clear();
                GlobalData.SectionManager.RefreshConfig();
                form.DeleteServer(id);

                Assert.Equal(new[] { "B edited" }, clients.Select(c => c.ECRSerialNumber + " " + c.Liter));
                Assert.Null(fresh.Sections[removed]);
            }
        }

        [Fact]
        public void GridShowsOnlyTheSettingsThePluginSwitchesOn()
        {
            using (MainForm form = new MainForm())
            {
                string id = form.NewServer("UC Server Manager");
                GlobalData.CurrentSection = id;
                DeviceServer server = GlobalData.ServerManager.GetCurrentServer();
                ServerSectionConfig section = (ServerSectionConfig)GlobalData.SectionManager.SectionHandle(id);
                ServerSettings settings = new ServerSettings(section, server);
                settings.Attach();
                PropertyDescriptorCollection shown = TypeDescriptor.GetProperties(section);
                settings.Detach();
                form.DeleteServer(id);

                Assert.NotNull(shown["StartTypeSendData"]);
                Assert.NotNull(shown["Clients"]);
                Assert.Null(shown["BoolOption0"]);
                Assert.Null(shown["IPAddress"]);
                Assert.True(shown["ServerId"].IsReadOnly);
            }
        }

        /// <summary>
        /// Actions > New names the server for its files; Actions > Log shows what Logger wrote for it;
        /// the grid's Started row follows the running server.
        /// </summary>
        [Fact]
        public void NewServerIsNamedForItsFiles_ItsLogIsShown_AndTheGridFollowsItsStart()
        {
            GlobalData.ServerDictionary[Probe.SERVER_TYPE_NAME] = typeof(Probe);
            using (MainForm form = new MainForm())
            {
                string id = form.NewServer(Probe.SERVER_TYPE_NAME);
                DeviceServer server = GlobalData.ServerManager.GetServer(id);
                ServerSectionConfig section = (ServerSectionConfig)GlobalData.SectionManager.SectionHandle(id);
                string message = "Probe " + id;
                JalreTia.Managers.Logger.RegisterMessage(server, message, true);
                string log = MainForm.ServerLog(server);
                bool before = section.Started;
                GlobalData.ServerManager.StartServer(id);
                bool running = section.Started;
                form.DeleteServer(id);

                Assert.Equal("Import-Export Probe", server.ServerName);
                Assert.True(Directory.Exists(Path.Combine(GlobalData.AppWorkingFolder + "Logs", "Import-Export Probe")));
                Assert.Contains("Message: " + message, log);
                Assert.False(before);
                Assert.True(running);
            }
        }

        /// <summary>Language > Русский is still the setting after a server's section is saved.</summary>
        [Fact]
        public void LanguageChoiceOutlivesASettingsSave()
        {
            using (MainForm form = new MainForm())
            {
                form.SetLanguage("ru-RU");
                form.DeleteServer(form.NewServer("UC Server Manager"));
                Configuration fresh = ConfigurationManager.OpenMappedExeConfiguration(
                    new ExeConfigurationFileMap { ExeConfigFilename = GlobalData.Config.FilePath }, ConfigurationUserLevel.None);
                form.SetLanguage("en-US");

                Assert.Equal("ru-RU", fresh.AppSettings.Settings["Culture"]?.Value);
            }
        }

        [Fact]
        public void FreshInstallIsATrial()
        {
            EraseLicence();
            Assert.Equal(0, LicenseForm.GetLicenseStatus());
            // The trial goes on: each check counts one launch.
            Assert.Equal(0, LicenseForm.GetLicenseStatus());
        }

        [Fact]
        public void TrialThatHasRunOutIsExpired()
        {
            EraseLicence();
            LicenseForm.WriteDefaults(true);
            Assert.Equal(-1, LicenseForm.GetLicenseStatus());
        }

        [Fact]
        public void PartlyErasedLicenceStateIsNotCertified()
        {
            EraseLicence();
            LicenseForm.WriteDefaults();
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Telbebex\Utility Center", true))
                key.DeleteValue("Meta6");
            Assert.Equal(-2, LicenseForm.GetLicenseStatus());
        }

        /// <summary>
        /// Every refusal of CheckLicense shows a modal box (the licence dialog for -1 and -2, a
        /// message for a demo that NoDemo forbids): the test answers it with Cancel, as a user would.
        /// </summary>
        [Fact]
        public void LicensedServerIsNotStartedWhenTheCheckFails()
        {
            GlobalData.ServerDictionary[LicensedProbe.SERVER_TYPE_NAME] = typeof(LicensedProbe);
            using (MainForm form = new MainForm())
            {
                string id = form.NewServer(LicensedProbe.SERVER_TYPE_NAME);
                EraseLicence();
                LicenseForm.WriteDefaults(true);
                List<string> shown = new List<string>();
                System.Windows.Forms.Timer cancel = new System.Windows.Forms.Timer() { Interval = 300 };
                cancel.Tick += delegate
                {
                    foreach (Form dialog in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    {
                        shown.Add(dialog.GetType().Name);
                        dialog.DialogResult = DialogResult.Cancel;
                    }
                };
                cancel.Start();
                GlobalData.ServerManager.StartServer(id);
                cancel.Stop();
                LicensedProbe server = (LicensedProbe)GlobalData.ServerManager.GetServer(id);
                form.DeleteServer(id);

                Assert.Equal(new[] { "LicenseForm" }, shown);
                Assert.False(server.Worked);
                Assert.False(server.Started);
            }
        }
    }
}
