/*
 * Binds the attributes of one adapter entry in the application's configuration file to typed
 * properties. Each property reads and writes the base ConfigurationElement's value store under the
 * attribute name held in My. Values are converted from the attribute text when the configuration
 * is loaded, so text that does not convert to an int or to an ObviZaAdapterSyncMode member raises
 * a configuration error instead of reaching the caller.
 */
using System.Configuration;

namespace ObviZa.SynchronizationService.Configuration
{
    public class ObviZaAdapterConfigurationElement : ConfigurationElement
    {
        /// <summary>
        /// These names are used both in the ConfigurationProperty attributes and in the indexer
        /// lookups, so renaming one here changes the XML attribute name the configuration must use.
        /// </summary>
        public static class My
        {
            public const string EndpointName = "endpointName";
            public const string Type = "type";
            public const string SyncMode = "syncMode";
            public const string Username = "username";
            public const string Password = "password";
            public const string ChunkSize = "chunkSize";
            public const string GetSyncChunkSize = "getSyncChunkSize";
            public const string ModifyChunkSize = "modifyChunkSize";
        }

        public ObviZaAdapterConfigurationElement()
        {
        
        }

        [ConfigurationProperty(My.EndpointName, IsRequired = true)]
        public string EndpointName
        {
            get
            {
                return (string)this[My.EndpointName];
            }
            set
            {
                this[My.EndpointName] = value;
            }
        }

        [ConfigurationProperty(My.Type, IsRequired = true)]
        public string Type
        {
            get
            {
                return (string)this[My.Type];
            }
            set
            {
                this[My.Type] = value;
            }
        }

        /// <summary>
        /// The attribute text is converted to an ObviZaAdapterSyncMode member, and ReturnNonSynced
        /// is the declared default.
        /// </summary>
        [ConfigurationProperty(My.SyncMode, IsRequired = true, DefaultValue = ObviZaAdapterSyncMode.ReturnNonSynced)]
        public ObviZaAdapterSyncMode SyncMode
        {
            get
            {
                return (ObviZaAdapterSyncMode)this[My.SyncMode];
            }
            set
            {
                this[My.SyncMode] = value;
            }
        }

        [ConfigurationProperty(My.Username, IsRequired = true)]
        public string Username
        {
            get
            {
                return (string)this[My.Username];
            }
            set
            {
                this[My.Username] = value;
            }
        }
        
        [ConfigurationProperty(My.Password, IsRequired = true)]
        public string Password
        {
            get
            {
                return (string)this[My.Password];
            }
            set
            {
                this[My.Password] = value;
            }
        }

        /// <summary>
        /// Still bound to the chunkSize attribute but marked obsolete, so any code that reads it
        /// gets a compile-time warning. Its default of 1000 is independent of the two sizes below.
        /// </summary>
        [System.Obsolete("Use GetSyncChunkSize and ModifyChunkSize instead.")]
        [ConfigurationProperty(My.ChunkSize, IsRequired = false, DefaultValue = 1000)]
        public int ChunkSize
        {
            get
            {
                return (int)this[My.ChunkSize];
            }
            set
            {
                this[My.ChunkSize] = value;
            }
        }

        /// <summary>
        /// No validator is attached, so any integer the attribute holds is accepted, including 0 or
        /// a negative number. The value 5000 applies only when the attribute is omitted.
        /// </summary>
        [ConfigurationProperty(My.GetSyncChunkSize, IsRequired = false, DefaultValue = 5000)]
        public int GetSyncChunkSize
        {
            get
            {
                return (int)this[My.GetSyncChunkSize];
            }
            set
            {
                this[My.GetSyncChunkSize] = value;
            }
        }

        [ConfigurationProperty(My.ModifyChunkSize, IsRequired = false, DefaultValue = 1000)]
        public int ModifyChunkSize
        {
            get
            {
                return (int)this[My.ModifyChunkSize];
            }
            set
            {
                this[My.ModifyChunkSize] = value;
            }
        }
    }
}
