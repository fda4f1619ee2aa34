/*
 * Binds the obviZaConfiguration section so each configured sync agent can be read as a typed
 * element. The configuration system builds each syncAgents entry through CreateNewElement and
 * files it under the key that GetElementKey returns, which is the agent's name. Each agent element
 * exposes its name and two required adapter child elements. The data adapter element carries a
 * required type string and an optional connection string.
 */
using System.Configuration;

namespace ObviZa.SynchronizationService.Configuration
{
    /// <summary>
    /// The "obviZaConfiguration" section: &lt;syncAgents&gt; holding one &lt;add name=".."&gt; per agent.
    /// </summary>
    public class ObviZaConfigurationSection : ConfigurationSection
    {
        [ConfigurationProperty("syncAgents")]
        [ConfigurationCollection(typeof(SyncAgentConfigurationElement))]
        public SyncAgentConfigurationElementCollection SyncAgents
        {
            get { return (SyncAgentConfigurationElementCollection)this["syncAgents"]; }
        }
    }

    public class SyncAgentConfigurationElementCollection : ConfigurationElementCollection
    {
        public SyncAgentConfigurationElement this[int index]
        {
            get { return (SyncAgentConfigurationElement)BaseGet(index); }
        }

        /// <summary>
        /// Declared with new to hide the inherited string indexer, which reads configuration
        /// properties by name. A string here therefore looks up an agent by its key, and an unknown
        /// name gives null.
        /// </summary>
        public new SyncAgentConfigurationElement this[string name]
        {
            get { return (SyncAgentConfigurationElement)BaseGet(name); }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new SyncAgentConfigurationElement();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            // The key is the required name attribute, so agents are told apart by name, and the
            // string indexer above finds them by it.
            return ((SyncAgentConfigurationElement)element).Name;
        }
    }

    /// <summary>
    /// One agent: its name, its &lt;obviZaAdapter&gt; and its &lt;dataAdapter&gt;.
    /// </summary>
    public class SyncAgentConfigurationElement : ConfigurationElement
    {
        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string Name
        {
            get { return (string)this["name"]; }
        }

        [ConfigurationProperty("obviZaAdapter", IsRequired = true)]
        public ObviZaAdapterConfigurationElement ObviZaAdapter
        {
            get { return (ObviZaAdapterConfigurationElement)this["obviZaAdapter"]; }
        }

        [ConfigurationProperty("dataAdapter", IsRequired = true)]
        public DataAdapterConfigurationElement DataAdapter
        {
            get { return (DataAdapterConfigurationElement)this["dataAdapter"]; }
        }
    }

    public class DataAdapterConfigurationElement : ConfigurationElement
    {
        [ConfigurationProperty("type", IsRequired = true)]
        public string Type
        {
            get { return (string)this["type"]; }
        }

        [ConfigurationProperty("connectionString", IsRequired = false)]
        public string ConnectionString
        {
            get { return (string)this["connectionString"]; }
        }
    }
}
