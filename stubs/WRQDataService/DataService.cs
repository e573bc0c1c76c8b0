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
