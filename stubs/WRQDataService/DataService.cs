// Stand-in for the WCF data service behind wcfDataService.IWRQDataService: the server side of the
// contract (same name, namespace and actions as the client's), working on the in-memory DataStore.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using wcfDataService;

namespace WRQDataServiceStub
{
    [ServiceContract(Name = "IWRQDataService", Namespace = "http://tempuri.org/")]
    public interface IWRQDataServiceHost
    {
        [OperationContract] List<Location> GetLocations();
        [OperationContract] LoginInfo ValidateUser(Location Location, string UserPin);
        [OperationContract] void WriteErrorLog(string logMessage, string addiInfo);
        [OperationContract] void WriteInfoLog(string logMessage, string addiInfo);
        [OperationContract] DataCollections GetDataCollections(Location Location);
        [OperationContract] List<Scale> GetScales(Location location);
        [OperationContract] WeighInfo GetWeighInfo(Hauler hauler, Truck truck);
        [OperationContract] Accumulations GetAccumulations(Guid jobOid, TimePeriod timePeriod);
        [OperationContract] SaveTicketResult SaveTicketIN(SaveTicketInfoIN data);
        [OperationContract] SaveTicketResult SaveTicketOUT(SaveTicketInfoOUT data);
        [OperationContract] List<Ticket> GetAllTickets(Location Location, DateTime StartDate, DateTime EndDate);
        [OperationContract] List<Ticket> GetInYardTickets(Location Location);
        [OperationContract] List<User> GetAllUsers();
        [OperationContract] User GetUser(string UserPin);
        [OperationContract] RequestResult SetUserPermissions(User user);
        [OperationContract] List<ImageData> GetImageDataByTicket(Guid TicketOID);
        [OperationContract] List<ImageData> GetImageDataOutbound(WeighInfo wi);
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, IncludeExceptionDetailInFaults = true)]
    public class DataService : IWRQDataServiceHost
    {
        private readonly DataStore _data;
        private readonly string _logFile;

        public DataService(DataStore data, string logFile)
        {
            _data = data;
            _logFile = logFile;
        }

        public List<Location> GetLocations()
        {
            return _data.Locations;
        }

        /// <summary>
        /// The PIN names the user; it is valid only at the locations listed for that user.
        /// </summary>
        public LoginInfo ValidateUser(Location Location, string UserPin)
        {
            var info = new LoginInfo { _LoginID = UserPin };
            User user = _data.Users.FirstOrDefault(u => !string.IsNullOrEmpty(UserPin) && u.ID == UserPin);
            if (user == null)
                info.Message = "Unknown login ID.";
            else if (Location == null || user.Locations == null || !user.Locations.Any(l => l.CompanyOid == Location.CompanyOid))
                info.Message = "User " + user.Name + " may not log in at " + (Location?.name ?? "no location") + ".";
            else
            {
                info.isValidUser = true;
                info.user = user;
                info.Message = "Welcome " + user.Name + ".";
            }
            return info;
        }

        public DataCollections GetDataCollections(Location Location)
        {
            return new DataCollections
            {
                _brokerList = _data.Brokers.Where(b => b.CompanyOid == null || b.CompanyOid == Location?.CompanyOid).ToList(),
                _haulerList = _data.Haulers,
                _truckList = _data.Trucks,
                _scaleList = GetScales(Location),
            };
        }

        public List<Scale> GetScales(Location location)
        {
            return _data.Scales.Where(s => _data.ScaleLocations.TryGetValue(s.oid, out Guid at) && at == location?.CompanyOid).ToList();
        }

        /// <summary>
        /// A truck with an open ticket is in the yard and weighs out against it; any other truck
        /// weighs in. The jobs offered are the open ones, with today's loads counted.
        /// </summary>
        public WeighInfo GetWeighInfo(Hauler hauler, Truck truck)
        {
            StoredTicket open = _data.Tickets.FirstOrDefault(t => t.InYard && t.Ticket.Truck.TruckOid == truck.TruckOid);
            var info = new WeighInfo
            {
                isInYard = open != null,
                truckComments = _data.Trucks.FirstOrDefault(t => t.TruckOid == truck.TruckOid)?._notes,
                weighJobs = _data.Jobs.Where(j => !j.loadsFulfilled).ToList(),
            };
            foreach (JobDetails job in info.weighJobs)
                job.todaysLoadCount = _data.Tickets.Count(t => !t.InYard && !t.IsVoided && t.JobOid == job.jobId && t.Ticket.Time_Out?.Date == DateTime.Today);
            if (open != null)
                info.inboundTruck = new InboundTruck
                {
                    inboundOid = open.Ticket.TicketOid, dateIn = open.Ticket.Time_In, jobOid = open.JobOid,
                    brokerOid = open.BrokerOid, productOid = open.Ticket.Product?.ProductOid, tare = open.Ticket.Tare,
                };
            return info;
        }

        /// <summary>
        /// Loads and tons (net / 2000) per product of the job's closed, not voided tickets since the
        /// start of the period.
        /// </summary>
        public Accumulations GetAccumulations(Guid jobOid, TimePeriod timePeriod)
        {
            DateTime from = timePeriod == TimePeriod.DAY ? DateTime.Today : timePeriod == TimePeriod.WEEK ? DateTime.Today.AddDays(-7)
                : timePeriod == TimePeriod.MONTH ? DateTime.Today.AddMonths(-1) : DateTime.Today.AddYears(-1);
            var closed = _data.Tickets.Where(t => !t.InYard && t.JobOid == jobOid).ToList();
            return new Accumulations
            {
                timePeriod = timePeriod,
                productAccumulations = closed.GroupBy(t => t.Ticket.Product.ProductOid).Select(g => new ProductAccumulations
                {
                    ProductOID = g.Key,
                    TotalAccumulationLoads = g.Count(t => !t.IsVoided && t.Ticket.Time_Out >= from),
                    TotalAccumulationTons = (float)g.Where(t => !t.IsVoided && t.Ticket.Time_Out >= from).Sum(t => t.Ticket.Net) / 2000,
                    TotalJobTons = (float)g.Where(t => !t.IsVoided).Sum(t => t.Ticket.Net) / 2000,
                    TotalVoidedLoads = g.Count(t => t.IsVoided),
                }).ToList(),
            };
        }

        /// <summary>
        /// Opens a ticket for a truck coming in (its tare). A truck already in the yard is refused,
        /// unless ResetToInYard asks to write its open ticket anew.
        /// </summary>
        public SaveTicketResult SaveTicketIN(SaveTicketInfoIN data)
        {
            StoredTicket open = _data.Tickets.FirstOrDefault(t => t.InYard && t.Ticket.Truck.TruckOid == data._truckOid);
            if (open != null && !data.ResetToInYard)
                return new SaveTicketResult { isError = true, isInbound = true, Message = "Truck is already in the yard on ticket " + open.Ticket.Ticket_Number + "." };
            if (open == null)
            {
                open = new StoredTicket { InYard = true, Ticket = new Ticket { TicketOid = Guid.NewGuid(), TransType = "IN", isFirstPass = true } };
                open.Ticket.Ticket_Number = (_data.Tickets.Count + 1).ToString("D6");
                _data.Tickets.Add(open);
            }
            Ticket t = open.Ticket;
            t.Time_In = t.Ticket_Date = data._inTime;
            t.Tare = data._tare;
            t.Scale = data._scale;
            Fill(open, data._truckOid, data._haulerOid, data._customerOid, data._productOid, data._jobOid, data._brokerOid, data._userOid);
            open.LocationOid = data._scale != null && _data.ScaleLocations.TryGetValue(data._scale.oid, out Guid at) ? at : Guid.Empty;
            Capture(open, data._scale, true);
            return new SaveTicketResult { isInbound = true, TicketOID = t.TicketOid, TicketNumber = t.Ticket_Number, Message = "Ticket " + t.Ticket_Number + " in." };
        }

        /// <summary>
        /// Closes the truck's open ticket with gross, tare and net (or as voided).
        /// </summary>
        public SaveTicketResult SaveTicketOUT(SaveTicketInfoOUT data)
        {
            StoredTicket open = _data.Tickets.FirstOrDefault(t => t.InYard && t.Ticket.TicketOid == data._inboundOid);
            if (open == null)
                return new SaveTicketResult { isError = true, Message = "No open ticket " + data._inboundOid + "." };
            Ticket t = open.Ticket;
            open.InYard = false;
            open.IsVoided = data._isVoided;
            t.Time_Out = t.Ticket_Date = data._outTime;
            t.Gross = data._gross;
            t.Tare = data._tare;
            t.Net = data._net;
            t.TransType = data._isVoided ? "VOID" : "OUT";
            t.isFirstPass = false;
            if (data._scale != null) t.Scale = data._scale;
            Fill(open, data._truckOid, data._haulerOid, data._customerOid, data._productOid, data._jobOid, data._brokerOid, data._userOid);
            Capture(open, data._scale, false);
            return new SaveTicketResult { TicketOID = t.TicketOid, TicketNumber = t.Ticket_Number, Message = "Ticket " + t.Ticket_Number + (data._isVoided ? " voided." : " out.") };
        }

        private void Fill(StoredTicket stored, Guid truck, Guid hauler, Guid customer, Guid product, Guid job, Guid broker, Guid user)
        {
            Ticket t = stored.Ticket;
            t.Truck = _data.Trucks.FirstOrDefault(x => x.TruckOid == truck) ?? new Truck { TruckOid = truck };
            t.Hauler = _data.Haulers.FirstOrDefault(x => x.HaulerOid == hauler);
            JobDetails jd = _data.Jobs.FirstOrDefault(x => x.jobId == job);
            t.Customer = jd == null ? null : new Customer { CustomerOid = customer, _customer = jd.customerCode, _customerDescription = jd.customerDescription };
            JobProduct p = jd?.products?.FirstOrDefault(x => x.productGuid == product);
            t.Product = new Product { ProductOid = product, _products = p?.productCode, _productDescription = p?.productDescription };
            stored.JobOid = job;
            stored.BrokerOid = broker;
            stored.UserOid = user;
        }

        /// <summary>
        /// Each camera of the weighing scale takes a picture: its captureURL names an image file
        /// (relative to the data file's folder). A camera whose file is missing takes none.
        /// </summary>
        private void Capture(StoredTicket stored, Scale scale, bool inbound)
        {
            Scale known = scale == null ? null : _data.Scales.FirstOrDefault(s => s.oid == scale.oid);
            foreach (Camera camera in known?.Cameras ?? new List<Camera>())
            {
                string file = Path.Combine(_data.Folder, camera.captureURL);
                if (!File.Exists(file)) continue;
                stored.Images.Add(new ImageData
                {
                    Base64 = Convert.ToBase64String(File.ReadAllBytes(file)), CameraId = camera.cameraName, ImageDateTime = DateTime.Now,
                    ImageDescription = (inbound ? "In: " : "Out: ") + Path.GetFileName(file), TicketNumber = stored.Ticket.Ticket_Number,
                    TruckId = stored.Ticket.Truck?._truckNumber, isInbound = inbound,
                });
            }
        }

        /// <summary>
        /// The location's tickets dated from StartDate up to (not including) EndDate.
        /// </summary>
        public List<Ticket> GetAllTickets(Location Location, DateTime StartDate, DateTime EndDate)
        {
            return _data.Tickets.Where(t => t.LocationOid == Location?.CompanyOid && t.Ticket.Ticket_Date >= StartDate && t.Ticket.Ticket_Date < EndDate)
                .Select(t => t.Ticket).ToList();
        }

        public List<Ticket> GetInYardTickets(Location Location)
        {
            return _data.Tickets.Where(t => t.InYard && t.LocationOid == Location?.CompanyOid).Select(t => t.Ticket).ToList();
        }

        public List<User> GetAllUsers()
        {
            return _data.Users;
        }

        public User GetUser(string UserPin)
        {
            return _data.Users.FirstOrDefault(u => u.ID == UserPin);
        }

        /// <summary>
        /// Stores the user's permissions; a user the service does not hold is refused.
        /// </summary>
        public RequestResult SetUserPermissions(User user)
        {
            User stored = _data.Users.FirstOrDefault(u => user != null && u.UserOid == user.UserOid);
            if (stored == null)
                return new RequestResult { isError = true, Message = "Unknown user " + user?.Name + "." };
            stored.userPermissions = user.userPermissions;
            return new RequestResult { Message = "Permissions of " + stored.Name + " saved." };
        }

        public List<ImageData> GetImageDataByTicket(Guid TicketOID)
        {
            return _data.Tickets.Where(t => t.Ticket.TicketOid == TicketOID).SelectMany(t => t.Images).ToList();
        }

        /// <summary>
        /// For a truck weighing out: the pictures taken on its way in (its inbound ticket).
        /// </summary>
        public List<ImageData> GetImageDataOutbound(WeighInfo wi)
        {
            return GetImageDataByTicket(wi?.inboundTruck?.inboundOid ?? Guid.Empty).Where(i => i.isInbound).ToList();
        }

        public void WriteErrorLog(string logMessage, string addiInfo)
        {
            Log("ERROR", logMessage, addiInfo);
        }

        public void WriteInfoLog(string logMessage, string addiInfo)
        {
            Log("INFO", logMessage, addiInfo);
        }

        private void Log(string level, string logMessage, string addiInfo)
        {
            string line = DateTime.Now.ToString("s") + " " + level + " " + logMessage + " | " + addiInfo;
            Console.WriteLine(line);
            File.AppendAllText(_logFile, line + Environment.NewLine);
        }
    }
}
