using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

namespace VELTEFENRunner.Tests
{
    /// <summary>
    /// Starts the data-service stand-in on a free 127.0.0.1 port and points Config\config.json
    /// beside VELTEFENRunner.exe at it, so clients are built as the commands build them.
    /// </summary>
    public sealed class DataServiceFixture : IDisposable
    {
        private readonly Process _process;
        public string LogFile { get; } = Path.GetTempFileName();
        /// <summary>
        /// config.json's updateLocation; nothing listens there unless a test does.
        /// </summary>
        public string UpdateLocation { get; } = "http://127.0.0.1:" + FreePort() + "/SolleNia/VELTEFEN/";

        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public DataServiceFixture()
        {
            // The tests' many clients, like the program's, are never closed; under Mono their idle
            // connections to 127.0.0.1 would use up the default two and stall the update check.
            ServicePointManager.DefaultConnectionLimit = 100;
            int port = FreePort();
            string url = "http://127.0.0.1:" + port + "/VELTEFENDataService.svc/service";
            string binDir = Path.GetDirectoryName(typeof(VELTEFENRunner.Config.AppConfig).Assembly.Location);
            Directory.CreateDirectory(Path.Combine(binDir, "Config"));
            File.WriteAllText(Path.Combine(binDir, "Config", "config.json"), "{ \"wcfDTOUrl\": \"" + url + "\", \"updateLocation\": \"" + UpdateLocation + "\" }");
            string stubDir = Path.GetFullPath(Path.Combine(binDir, "..", "..", "..", "..", "stubs", "WRQDataService", "bin", "Debug"));
            // Its output goes to a file, so it never holds the runner's output open; it is ready once
            // it says it is listening.
            _process = Process.Start(new ProcessStartInfo("sh", "-c 'exec mono \"" + Path.Combine(stubDir, "WRQDataService.exe") + "\" \""
                + Path.Combine(stubDir, "data.json") + "\" " + url + " \"" + LogFile + "\" > \"" + LogFile + ".out\"'") { UseShellExecute = false });
            for (int i = 0; i < 100; i++)
            {
                if (File.Exists(LogFile + ".out") && File.ReadAllText(LogFile + ".out").Contains("listening")) return;
                Thread.Sleep(100);
            }
            throw new InvalidOperationException("data-service stand-in did not start");
        }

        public void Dispose()
        {
            if (!_process.HasExited) _process.Kill();
            File.Delete(LogFile);
            File.Delete(LogFile + ".out");
        }
    }

    [CollectionDefinition("DataService")]
    public class DataServiceCollection : ICollectionFixture<DataServiceFixture> { }
}
