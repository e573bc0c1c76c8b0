/*
 * Loads config.json from a Config folder beside the executing assembly and caches it in a static
 * field; getConfigData rereads the file only on first use or when forceRefresh is true.
 */
using System.Reflection;
using System.Text.Json;

namespace NORLANIA.VELTEFEN.ScaleControl.Config
{
    public static class AppConfig
    {
        private static configData? configData;

        public static configData getConfigData(bool forceRefresh = false)
        {
            if (configData == null)
                configData = pullConfigData();
            else if (forceRefresh)
                configData = pullConfigData();
            return configData;
        }

        private static configData pullConfigData()
        {
            string ExePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // With no directory, or a file holding JSON null, defaults come back: null URL and key
            // and a read interval of 0; a missing file makes ReadAllText throw.
            if (ExePath == null) return new configData();

            string pathConfig = Path.Combine(ExePath, "Config");

            string jsonString = File.ReadAllText(pathConfig + "\\config.json");
            configData? configData = JsonSerializer.Deserialize<configData>(jsonString);
            if (configData == null) return new configData();
            return configData;
        }
    }

    public class configData
    {
        public string? apiUrl { get; set; }
        public string? apiKey { get; set; }
        public int scaleReadInterval { get; set; }
    }
}
