// Stand-in for the WCF data service behind wcfDataService.IWRQDataService (the real server is not
// here): a ServiceHost with BasicHttpBinding on 127.0.0.1, data kept in memory, seeded from a JSON file.
using System;
using System.ServiceModel;
using System.Threading;

namespace WRQDataServiceStub
{
    public static class Program
    {
        /// <summary>
        /// Usage: WRQDataService.exe [data.json] [url] [log file]
        /// </summary>
        public static int Main(string[] args)
        {
            string dataFile = args.Length > 0 ? args[0] : System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.json");
            string url = args.Length > 1 ? args[1] : "http://127.0.0.1:8005/VELTEFENDataService.svc/service";
            string logFile = args.Length > 2 ? args[2] : "WRQDataService.log";
            var service = new DataService(DataStore.Load(dataFile), logFile);
            var binding = new BasicHttpBinding { MaxReceivedMessageSize = int.MaxValue, MaxBufferSize = int.MaxValue };
            binding.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max;
            using (var host = new ServiceHost(service, new Uri(url)))
            {
                host.AddServiceEndpoint(typeof(IWRQDataServiceHost), binding, "");
                host.Open();
                Console.WriteLine("WRQDataService listening on " + url);
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
