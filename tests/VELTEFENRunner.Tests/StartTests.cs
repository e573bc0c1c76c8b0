using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Reflection;
using System.Threading.Tasks;
using Xunit;

namespace VELTEFENRunner.Tests
{
    [Collection("DataService")]
    public class StartTests
    {
        private readonly DataServiceFixture _service;

        public StartTests(DataServiceFixture service)
        {
            _service = service;
        }

        /// <summary>
        /// App.OnStartup's first step: 001's update check goes to config.json's updateLocation. The
        /// server here has no update catalog, so the check fails as App would see it.
        /// </summary>
        [Fact]
        public void RequestUpdates_ChecksTheConfiguredUpdateLocation()
        {
            // A plain HTTP server that has nothing: 404 to every request.
            var uri = new Uri(_service.UpdateLocation);
            var listener = new TcpListener(IPAddress.Loopback, uri.Port);
            listener.Start();
            try
            {
                var asked = new ConcurrentQueue<string>();
                Task.Run(() =>
                {
                    while (true)
                        using (TcpClient client = listener.AcceptTcpClient())
                        using (var reader = new StreamReader(client.GetStream()))
                        {
                            asked.Enqueue(reader.ReadLine().Split(' ')[1]);
                            while (!string.IsNullOrEmpty(reader.ReadLine())) { }
                            byte[] reply = Encoding.ASCII.GetBytes("HTTP/1.0 404 Not Found\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                            client.GetStream().Write(reply, 0, reply.Length);
                        }
                });
                MethodInfo requestUpdates = typeof(VELTEFENRunner.Config.AppConfig).Assembly
                    .GetType("VELTEFENRunner.Updates.Update").GetMethod("RequestUpdates");
                VELTEFENRunner.Config.AppConfig.getConfigData(true);

                // Off the test's synchronization context, like App's start on its own thread.
                Exception ex = Task.Run(() => Record.Exception(() => requestUpdates.Invoke(null, null))).Result;
                Assert.IsType<LannoRex.Api.DownloadException>(ex.InnerException);
                Assert.True(asked.TryPeek(out string first));
                Assert.StartsWith("/SolleNia/VELTEFEN/", first);
            }
            finally
            {
                listener.Stop();
            }
        }
    }
}
