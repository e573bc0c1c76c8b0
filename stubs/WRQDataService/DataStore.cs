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
        public List<Broker> Brokers { get; set; } = new List<Broker>();
        public List<Hauler> Haulers { get; set; } = new List<Hauler>();
        /// <summary>
        /// A truck belongs to the hauler with the same _haulerCode.
        /// </summary>
        public List<Truck> Trucks { get; set; } = new List<Truck>();
        public List<Scale> Scales { get; set; } = new List<Scale>();
        /// <summary>
        /// Scale oid to the CompanyOid of the location it stands at.
        /// </summary>
        public Dictionary<System.Guid, System.Guid> ScaleLocations { get; set; } = new Dictionary<System.Guid, System.Guid>();
        /// <summary>
        /// Open jobs; GetWeighInfo offers those not fulfilled.
        /// </summary>
        public List<JobDetails> Jobs { get; set; } = new List<JobDetails>();
        /// <summary>
        /// Tickets written by SaveTicketIN/OUT (none in the seed file).
        /// </summary>
        public List<StoredTicket> Tickets { get; set; } = new List<StoredTicket>();

        /// <summary>
        /// The data file's folder; cameras' captureURLs are read relative to it.
        /// </summary>
        [System.Text.Json.Serialization.JsonIgnore]
        public string Folder { get; set; }

        public static DataStore Load(string path)
        {
            DataStore data = JsonSerializer.Deserialize<DataStore>(File.ReadAllText(path));
            data.Folder = Path.GetDirectoryName(Path.GetFullPath(path));
            return data;
        }
    }
}

namespace WRQDataServiceStub
{
    /// <summary>
    /// A ticket as the service keeps it: the Ticket contract plus the keys it was saved with.
    /// Open (InYard) from SaveTicketIN until SaveTicketOUT closes it.
    /// </summary>
    public class StoredTicket
    {
        public Ticket Ticket { get; set; }
        public System.Guid LocationOid { get; set; }
        public System.Guid JobOid { get; set; }
        public System.Guid BrokerOid { get; set; }
        public System.Guid UserOid { get; set; }
        public bool InYard { get; set; }
        public bool IsVoided { get; set; }
        /// <summary>
        /// Pictures the scale's cameras took at weigh-in and weigh-out.
        /// </summary>
        public System.Collections.Generic.List<ImageData> Images { get; } = new System.Collections.Generic.List<ImageData>();
    }
}
