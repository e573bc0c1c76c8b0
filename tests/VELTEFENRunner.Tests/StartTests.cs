using System;
using System.IO;
using System.Diagnostics;
using System.Threading;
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
            // A plain HTTP server with an empty folder: 404 to every request, each one logged.
            var uri = new Uri(_service.UpdateLocation);
            string root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
            string log = Path.Combine(root, "..", Path.GetFileName(root) + ".log");
            Process server = Process.Start(new ProcessStartInfo("sh", "-c 'exec python3 -u -m http.server " + uri.Port
                + " --bind 127.0.0.1 --directory \"" + root + "\" > \"" + log + "\" 2>&1'") { UseShellExecute = false });
            try
            {
                for (int i = 0; i < 100 && !(File.Exists(log) && File.ReadAllText(log).Contains("Serving")); i++) Thread.Sleep(100);
                MethodInfo requestUpdates = typeof(VELTEFENRunner.Config.AppConfig).Assembly
                    .GetType("VELTEFENRunner.Updates.Update").GetMethod("RequestUpdates");
                VELTEFENRunner.Config.AppConfig.getConfigData(true);

                // Off the test's synchronization context, like App's start on its own thread.
                // Bounded, so a stalled check fails the test instead of holding the run.
                Task<Exception> check = Task.Run(() => Record.Exception(() => requestUpdates.Invoke(null, null)));
                Assert.True(check.Wait(60000), "the update check did not return");
                Exception ex = check.Result;
                Assert.IsType<LannoRex.Api.DownloadException>(ex.InnerException);
                Assert.Contains("\"HEAD /SolleNia/VELTEFEN/", File.ReadAllText(log));
            }
            finally
            {
                server.Kill();
                server.WaitForExit();
                Directory.Delete(root);
                File.Delete(log);
            }
        }
    }
}
