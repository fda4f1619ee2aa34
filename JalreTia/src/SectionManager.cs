/*
 * Keeps the sections of the shared configuration object in step with the application's servers and
 * their clients. Sections are added by key only when the key is free, and each single add or
 * delete is followed by UpdateInfo, which saves the file and refreshes the cached section. Client
 * sections are recognised by an ecrSerialNumber property and belong to the server whose id equals
 * GlobalData.CurrentSection. The refresh and reorder methods delete all of that server's client
 * sections and re-create them from GlobalData.CurrentClientCollection, which can first be filtered
 * and ordered by list box items. Deletion goes through RemoveSection, which also handles runtimes
 * where Sections.Remove leaves the section reachable.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Reflection;
using System.Windows.Forms;

using JalreTia.Properties;


namespace JalreTia
{
    // управление на секциите в конфигурационния файл
    public class SectionManager
    {

        /// <summary>
        /// The same object as GlobalData.Config at construction time, so sections added or removed
        /// here are the ones ServerManager later reads through GlobalData.Config; if
        /// GlobalData.Config is replaced afterwards, this instance keeps the old object.
        /// </summary>
        private readonly Configuration _config;
        

        // конструктор, който взема текущата конфигурация
        public SectionManager()
        {
            _config = GlobalData.Config;
        }


        /// <summary>
        /// Adds a client section under sectionId, built from the given values. An existing section
        /// with that id is left unchanged, so changing a client means removing its section first.
        /// Only ConfigurationErrorsException is caught and shown; any other exception reaches the
        /// caller.
        /// </summary>
        public void CreateSection(string sectionId, string _ecrSN, string _liter, string _serverId, string _recordId, string _partner, string _object, string inbox, string outbox, int driverID)
        {
            try
            {
                if (_config.Sections[sectionId] == null)
                {

                    ClientConf cc = new ClientConf();
                    //do not put this line outside the if statement. you will get exception
                    cc.Liter = _liter;
                    cc.ECRSerialNumber = _ecrSN;
                    cc.Partner = _partner;
                    cc.Object = _object;
                    cc.ServerId = _serverId;
                    cc.RecordId = _recordId;
                    cc.ExchangeFolderInbox = inbox;
                    cc.ExchangeFolderOutBox = outbox;
                    cc.Driver = driverID;
                    
                    // ForceSave makes the save write the section even when nothing in it counts as
                    // modified.
                    cc.SectionInformation.ForceSave = true;

                    _config.Sections.Add(sectionId, cc);

                    // Each add is saved at once, so re-creating N clients writes the file N times.
                    UpdateInfo(sectionId);
                }
            }
            catch (ConfigurationErrorsException Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        /// <summary>
        /// Same rules as the overload above, but every value comes from client and the key is
        /// client.RecordId, the key the refresh methods also use.
        /// </summary>
        public void CreateSection(Client client)
        {
            try
            {
                if (_config.Sections[client.RecordId] == null)
                {

                    ClientConf cc = new ClientConf();
                    //do not put this line outside the if statement. you will get exception
                    cc.Liter = client.Liter;
                    cc.ECRSerialNumber = client.ECRSerialNumber;
                    cc.Partner = client.Partner;
                    cc.Object = client.Object;
                    cc.ServerId = client.ServerId;
                    cc.RecordId = client.RecordId;
                    cc.ExchangeFolderInbox = client.ExchangeFolderInbox;
                    cc.ExchangeFolderOutBox = client.ExchangeFolderOutbox;
                    cc.Driver = client.Driver;

                    cc.SectionInformation.ForceSave = true;

                    _config.Sections.Add(client.RecordId, cc);

                    UpdateInfo(client.RecordId);
                }
            }
            catch (ConfigurationErrorsException Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        /// <summary>
        /// Adds a server section, a ServerSectionConfig whose ServerId equals its key. As with
        /// client sections, an existing key is left untouched.
        /// </summary>
        public void CreateSection(string sectionId, string sectionName)
        {
            try
            {
                if (_config.Sections[sectionId] == null)
                {
                    ServerSectionConfig cc = new ServerSectionConfig();
                    cc.ServerName = sectionName;
                    cc.ServerId = sectionId;
                    
                    cc.SectionInformation.ForceSave = true;
                    _config.Sections.Add(sectionId, cc);
                    
                    UpdateInfo(sectionId);
                }
            }
            catch (ConfigurationErrorsException Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        /// <summary>
        /// Removes the section, then saves through UpdateInfo; without that save the removal would
        /// exist only in memory.
        /// </summary>
        public void DeleteSection(string sectionId)
        {
            
            RemoveSection(sectionId);
            UpdateInfo(sectionId);
        }

        // Mono's Sections.Remove drops only the loaded section object: its <section> declaration
        // stays, Sections[name] still finds it (with default values) and a new Add of the name
        // throws. There the declaration and the collection's cached entry are removed as well;
        // where Remove works (.NET), Sections[name] is null afterwards and nothing more is done.
        private void RemoveSection(string sectionId)
        {
            ConfigurationSectionCollection sections = _config.Sections;
            sections.Remove(sectionId);
            if (sections[sectionId] != null)
            {
                BindingFlags flags = BindingFlags.NonPublic | BindingFlags.Instance;
                object group = typeof(ConfigurationSectionCollection).GetField("group", flags).GetValue(sections);
                group.GetType().GetMethod("RemoveChild").Invoke(group, new object[] { sectionId });
                typeof(NameObjectCollectionBase).GetMethod("BaseRemove", flags).Invoke(sections, new object[] { sectionId });
            }
        }

        /// <summary>
        /// Returns the section named sectionId from _config, or null when there is none.
        /// </summary>
        public ConfigurationSection SectionHandle(string sectionId)
        {
            
            return _config.GetSection(sectionId);
        }

        /// <summary>
        /// A Minimal save writes only what changed. RefreshSection then drops the cached copy, so
        /// the next ConfigurationManager.GetSection of sectionId reads the saved file instead of
        /// stale values.
        /// </summary>
        public void UpdateInfo(string sectionId)
        {
            GlobalData.KeepSettings();
            _config.Save(ConfigurationSaveMode.Minimal);
            ConfigurationManager.RefreshSection(sectionId);
            
        }

        /// <summary>
        /// Returns the live collection rather than a copy, so adds and removals made through it
        /// change _config directly.
        /// </summary>
        public ConfigurationSectionCollection Sections()
        {
            return _config.Sections;
        }

        /// <summary>
        /// Rebuilds the current server's client sections from GlobalData.CurrentClientCollection,
        /// in its present order. Because CreateSection skips existing keys, the old sections must
        /// be gone first, or their old values would stay.
        /// </summary>
        public void RefreshConfig()
        {
            List<string> sectionsToRemove = new List<string>();
            // Walked by key: Mono leaves SectionInformation.Name empty for a section added by
            // Sections.Add in this session.
            foreach (string name in Sections().Keys)
            {
                ConfigurationSection section = Sections()[name];
                // Only sections with an ecrSerialNumber property whose serverId equals
                // GlobalData.CurrentSection are taken, so the clients of other servers keep their
                // sections.
                if (section.ElementInformation.Properties["ecrSerialNumber"] != null &&
                    section.ElementInformation.Properties["serverId"].Value.ToString() == GlobalData.CurrentSection)
                {
                    try
                    {
                        sectionsToRemove.Add(name);
                    }
                    catch (Exception Ex)
                    {
                        MessageBox.Show(Ex.Message);
                    }
                }
            }

            // Names are collected first and removed here, because removing inside the loop over
            // Keys would change the collection while it is being enumerated. No save follows these
            // removals; the next saves are the ones made by CreateSection below.
            foreach (string section in sectionsToRemove)
            {
                RemoveSection(section);
                
            }

            foreach (Client client in GlobalData.CurrentClientCollection)
            {
                // RecordId is passed both as the section key and as the stored record id.
                CreateSection(client.RecordId, client.ECRSerialNumber, client.Liter, client.ServerId, client.RecordId, client.Partner, client.Object, client.ExchangeFolderInbox, client.ExchangeFolderOutbox, client.Driver);
            }
        }

        /// <summary>
        /// Like RefreshConfig, but it first narrows and orders GlobalData.CurrentClientCollection
        /// to match the list box items. Example: with clients whose serial numbers are 100, 200 and
        /// 300 and items "300" and "100", the collection becomes [300, 100]; client 200 is dropped
        /// and its section is not re-created.
        /// </summary>
        public void RefreshConfig(ListBox.ObjectCollection items)
        {
            List<string> sectionsToRemove = new List<string>();
            // Walked by key: Mono leaves SectionInformation.Name empty for a section added by
            // Sections.Add in this session.
            foreach (string name in Sections().Keys)
            {
                ConfigurationSection section = Sections()[name];
                if (section.ElementInformation.Properties["ecrSerialNumber"] != null &&
                    section.ElementInformation.Properties["serverId"].Value.ToString() == GlobalData.CurrentSection)
                {
                    try
                    {
                        sectionsToRemove.Add(name);
                    }
                    catch (Exception Ex)
                    {
                        MessageBox.Show(Ex.Message);
                    }
                }
            }

            foreach (string section in sectionsToRemove)
            {

                RemoveSection(section);
                // Each removal is saved at once in Full mode, which writes every property of the
                // remaining sections, defaults included.
                _config.Save(ConfigurationSaveMode.Full);
            }

            // make a copy of the list
            Client[] clientsArray = new Client[GlobalData.CurrentClientCollection.Count];
            // The copy keeps every client available for matching after the shared collection is
            // cleared below.
            GlobalData.CurrentClientCollection.CopyTo(clientsArray);

            List<Client> clients = new List<Client>(clientsArray);

            // clear the list
            GlobalData.CurrentClientCollection.Clear();

            foreach (var item in items)
            {
                // Items are matched by their text against ECRSerialNumber. Find returns the first
                // client with that serial number, and an item with no match is skipped. An item
                // listed twice adds the same client twice, and the second CreateSection for its
                // key does nothing.
                Client match = clients.Find(item0 => item0.ECRSerialNumber == item.ToString());
                if (match != null)
                {
                    GlobalData.CurrentClientCollection.Add(match);
                }
            }

            foreach (Client client in GlobalData.CurrentClientCollection)
            {
                CreateSection(client.RecordId, client.ECRSerialNumber, client.Liter, client.ServerId, client.RecordId, client.Partner, client.Object, client.ExchangeFolderInbox, client.ExchangeFolderOutbox, client.Driver);
            }
        }

        /// <summary>
        /// Same steps as RefreshConfig(items), except that the removals are not saved one by one;
        /// the first save comes from CreateSection.
        /// </summary>
        public void ReorderSections(ListBox.ObjectCollection items)
        {
            List<string> sectionsToRemove = new List<string>();
            // Walked by key: Mono leaves SectionInformation.Name empty for a section added by
            // Sections.Add in this session.
            foreach (string name in Sections().Keys)
            {
                ConfigurationSection section = Sections()[name];
                if (section.ElementInformation.Properties["ecrSerialNumber"] != null &&
                    section.ElementInformation.Properties["serverId"].Value.ToString() == GlobalData.CurrentSection)
                {
                    try
                    {
                        sectionsToRemove.Add(name);
                    }
                    catch (Exception Ex)
                    {
                        MessageBox.Show(Ex.Message);
                    }
                }
            }

            foreach (string section in sectionsToRemove)
            {
                RemoveSection(section);
            }

            // make a copy of the list
            Client[] clientsArray = new Client[GlobalData.CurrentClientCollection.Count];
            GlobalData.CurrentClientCollection.CopyTo(clientsArray);

            List<Client> clients = new List<Client>(clientsArray);

            // clear the list
            GlobalData.CurrentClientCollection.Clear();

            foreach (var item in items)
            {
                Client match = clients.Find(item0 => item0.ECRSerialNumber == item.ToString());
                if (match != null)
                {
                    GlobalData.CurrentClientCollection.Add(match);
                }
            }

            foreach (Client client in GlobalData.CurrentClientCollection)
            {
                CreateSection(client.RecordId, client.ECRSerialNumber, client.Liter, client.ServerId, client.RecordId, client.Partner, client.Object, client.ExchangeFolderInbox, client.ExchangeFolderOutbox, client.Driver);
            }
        }

        /// <summary>
        /// Clears the whole section collection, server and client sections alike, then saves;
        /// unlike UpdateInfo, it refreshes no cached section.
        /// </summary>
        public void ClearAll()
        {
            _config.Sections.Clear();
            _config.Save(ConfigurationSaveMode.Minimal);
            
        }
    }
}
