/*
 * Holds the settings that AppConfig deserializes from config.json. The property names must match
 * the JSON keys exactly, since System.Text.Json's default options are case-sensitive.
 */
namespace VELTEFENRunner.Config
{
    public class configData
    {
        public string apiUrl { get; set; }
        public string apiKey { get; set; }
        public int scaleReadInterval { get; set; }

        public string wcfDTOUrl { get; set; }
        public string wcfDTOSecKey { get; set; }
        /// <summary>
        /// Where Update.RequestUpdates looks for updates.
        /// </summary>
        public string updateLocation { get; set; }
    }
}
