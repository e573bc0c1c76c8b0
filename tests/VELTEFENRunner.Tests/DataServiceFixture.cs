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
            int port = FreePort();
            string url = "http://127.0.0.1:" + port + "/VELTEFENDataService.svc/service";
            string binDir = Path.GetDirectoryName(typeof(VELTEFENRunner.Config.AppConfig).Assembly.Location);
            Directory.CreateDirectory(Path.Combine(binDir, "Config"));
            File.WriteAllText(Path.Combine(binDir, "Config", "config.json"), "{ \"wcfDTOUrl\": \"" + url + "\", \"updateLocation\": \"" + UpdateLocation + "\" }");
            string stubDir = Path.GetFullPath(Path.Combine(binDir, "..", "..", "..", "..", "stubs", "WRQDataService", "bin", "Debug"));
            _process = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(stubDir, "WRQDataService.exe") + "\" \""
                + Path.Combine(stubDir, "data.json") + "\" " + url + " \"" + LogFile + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
            // Read and dropped, so the stand-in neither blocks on a full pipe nor holds the runner's output open.
            _process.OutputDataReceived += (s, e) => { };
            _process.BeginOutputReadLine();
            for (int i = 0; i < 100; i++)
            {
                try { using (new TcpClient("127.0.0.1", port)) return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            throw new InvalidOperationException("data-service stand-in did not start");
        }

        public void Dispose()
        {
            if (!_process.HasExited) _process.Kill();
            File.Delete(LogFile);
        }
    }

    [CollectionDefinition("DataService")]
    public class DataServiceCollection : ICollectionFixture<DataServiceFixture> { }
}
