/*
 * Loads config.json from the Config folder beside the executing assembly and caches it in a static
 * field. The file is reread only on the first call or when forceRefresh is true.
 */
using System.IO;
using System.Reflection;
using System.Text.Json;

namespace VELTEFENRunner.Config
{
    public static class AppConfig
    {
        private static configData? configData;
        public static configData getConfigData(bool forceRefresh = false)
        {
            if (configData == null)
                configData = pullConfigData();
            else
                if (forceRefresh)
                configData = pullConfigData();
            return configData;
        }

        private static configData pullConfigData()
        {
            string? location = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // With no assembly directory, an empty configData is returned. It is not null, so it
            // is cached like a real one.
            if (location == null) return new configData();
            string configFilePath = Path.Combine(location,"Config");
            string readcfg = File.ReadAllText(configFilePath + "\\config.json");
            configData? cfg = JsonSerializer.Deserialize<configData>(readcfg);
            if (cfg == null)
                return new configData();
            else
                return cfg;
        }
    }
}
