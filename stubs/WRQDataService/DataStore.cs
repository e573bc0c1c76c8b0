// Stand-in for the data service's database: the data contracts' objects held in memory, read once
// from a JSON seed file.
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using wcfDataService;

namespace WRQDataServiceStub
{
    public class DataStore
    {
        public List<Location> Locations { get; set; } = new List<Location>();
        /// <summary>
        /// A user's ID is the PIN typed at login.
        /// </summary>
        public List<User> Users { get; set; } = new List<User>();

        public static DataStore Load(string path)
        {
            return JsonSerializer.Deserialize<DataStore>(File.ReadAllText(path));
        }
    }
}
