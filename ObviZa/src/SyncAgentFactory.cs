using System;
using ObviZa.SynchronizationService.Configuration;

namespace ObviZa.SynchronizationService
{
    public class SyncAgentFactory : ISyncAgentFactory
    {
        /// <summary>
        /// Creates the sync agent.
        /// </summary>
        /// <param name="name">Syncing processor name which is defined in app.config.
        /// When name is null or empty the first processor will be used</param>
        /// <returns></returns>
        public ISyncAgent CreateSyncAgent(string name)
        {
            // Read configuration
            var agents = ConfigurationProvider.ObviZaConfiguration.SyncAgents;
            // When no agents are configured, this returns null rather than throwing, so callers
            // must check for null.
            if (agents == null || agents.Count == 0)
            {
                return null;
            }

            // A null or empty name selects the first configured agent.
            var agentConfigElement = string.IsNullOrEmpty(name) ? agents[0] : agents[name];

            // If the lookup yields no element, null is returned.
            return agentConfigElement == null 
                        ? null
                        : CreateSyncAgent(agentConfigElement);
        }

        protected virtual ISyncAgent CreateSyncAgent(SyncAgentConfigurationElement syncAgentElement)
        {
            var obviZaAdapterElement = syncAgentElement.ObviZaAdapter;

            // Create an instance of ObviZa Adapter
            var obviZaAdapterType = Type.GetType(obviZaAdapterElement.Type);
            // Type.GetType returns null for a name it cannot resolve, which makes CreateInstance
            // throw. The type also needs a public parameterless constructor.
            var obviZaAdapter = (IObviZaAdapter)Activator.CreateInstance(obviZaAdapterType);

            // Initialize ObviZa Adapter
            obviZaAdapter.EndpointName = obviZaAdapterElement.EndpointName;
            obviZaAdapter.SyncMode = obviZaAdapterElement.SyncMode;
            obviZaAdapter.RequestHeaderUsername = obviZaAdapterElement.Username;
            obviZaAdapter.RequestHeaderPassword = obviZaAdapterElement.Password;
            obviZaAdapter.GetSyncChunkSize = obviZaAdapterElement.GetSyncChunkSize;
            obviZaAdapter.ModifyChunkSize = obviZaAdapterElement.ModifyChunkSize;

            var dataAdapterElement = syncAgentElement.DataAdapter;
            var dataAdapterType = Type.GetType(dataAdapterElement.Type);
            var dataAdapter = (IDataAdapter)Activator.CreateInstance(dataAdapterType);

            // Set the connection string on the data adapter's data provider, if it exposes one
            var dataProviderProperti = dataAdapterType.GetProperty("DataProvider");
            // The connection string is applied only if the concrete adapter type has a
            // DataProvider property whose value implements IDataProvider. Otherwise it is ignored.
            if (dataProviderProperti != null)
            {
                var dataProvider = dataProviderProperti.GetValue(dataAdapter, null) as IDataProvider;
                if (dataProvider != null)
                {
                    dataProvider.ConnectionString = dataAdapterElement.ConnectionString;
                }
            }


            // The same data adapter instance is given to the shop adapter and to the agent.
            obviZaAdapter.DataAdapter = dataAdapter;
            

            return new SyncAgent(obviZaAdapter, dataAdapter);
        }
    }
}
