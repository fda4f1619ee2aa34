using System.Configuration;

namespace ObviZa.SynchronizationService.Configuration
{
    public static class ConfigurationProvider
    {
        static ConfigurationProvider()
        {
            // Read once per process. Null when the "obviZaConfiguration" section is missing or of
            // another type.
            ObviZaConfiguration = ConfigurationManager.GetSection("obviZaConfiguration") as ObviZaConfigurationSection;
        }

        public static ObviZaConfigurationSection ObviZaConfiguration
        {
            get;
            private set;
        }
    }
}
