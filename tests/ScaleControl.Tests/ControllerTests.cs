/*
 * Tests the API client and the scale controller against a local API process started for each test
 * on generated data, plus a scale device process. StartApi writes the data file, writes the config
 * file beside the configuration assembly, reloads the config and starts the API. Tests then call
 * the static APIManager, which reads that config. The controller test also starts a device that
 * streams fixed weights, and it collects the controller's events into locked lists.
 */
using NORLANIA.VELTEFEN.ScaleControl;
using NORLANIA.VELTEFEN.ScaleControl.API;
using NORLANIA.VELTEFEN.ScaleControl.Config;
using Xunit;

namespace ScaleControl.Tests
{
    /// <summary>APIManager and ScaleController against the API stand-in (stubs/ScaleApi) and the scale device stand-in.</summary>
    public class ControllerTests
    {
        /// <summary>
        /// Created once per run, so the data file written by StartApi and the assertions share the
        /// same ids.
        /// </summary>
        private static readonly Guid CompanyA = Guid.NewGuid(), CompanyB = Guid.NewGuid(), ScaleA = Guid.NewGuid();

        /// <summary>Starts the API stand-in on data naming a TCP scale at devicePort and points Config\config.json at it.</summary>
        private static StandIn StartApi(int devicePort, string configKey = "k1")
        {
            int port = Repo.FreePort();
            string data = Path.Combine(Repo.TempDir(), "data.json");
            // Two companies: scale SA belongs to A and uses TCP on devicePort with a capacity;
            // scale SB belongs to B and uses COM port 3 with no host.
            File.WriteAllText(data, "{\"Companys\": [{\"oid\": \"" + CompanyA + "\", \"companyName\": \"A\", \"code\": \"A\"}, {\"oid\": \"" + CompanyB + "\", \"companyName\": \"B\"}],"
                + "\"scales\": [{\"oid\": \"" + ScaleA + "\", \"companyId\": \"" + CompanyA + "\", \"scaleName\": \"SA\", \"hostName\": \"127.0.0.1\", \"port\": " + devicePort + ", \"portType\": \"TCP\", \"parity\": \"None\", \"capacity\": \"60000\"},"
                + "{\"oid\": \"" + Guid.NewGuid() + "\", \"companyId\": \"" + CompanyB + "\", \"scaleName\": \"SB\", \"portType\": \"COM\", \"port\": 3}]}");
            string configDir = Path.Combine(Path.GetDirectoryName(typeof(AppConfig).Assembly.Location), "Config");
            // The API is always started with key k1, so passing any other configKey gets the
            // client refused; the read interval is 100.
            File.WriteAllText(Path.Combine(configDir, "config.json"), "{\"apiUrl\": \"http://127.0.0.1:" + port + "/api/\", \"apiKey\": \"" + configKey + "\", \"scaleReadInterval\": 100}");
            AppConfig.getConfigData(true);
            return StandIn.Python("ScaleApi/scale_api.py", $"--port {port} --key k1 --data \"{data}\"");
        }

        [Fact]
        public void APIManager_ListsCompaniesAndFiltersScalesByCompany()
        {
            using (StartApi(4001))
            {
                var companies = APIManager.GetCompanies();
                Assert.Equal(new[] { "A", "B" }, companies.Select(c => c.companyName));
                // A null company id means no filter, so both scales come back.
                Assert.Equal(2, APIManager.GetScales(null).Count);
                var scale = Assert.Single(APIManager.GetScales(CompanyA));
                Assert.Equal(ScaleA, scale.oid);
                Assert.Equal(4001, scale.port);
                Assert.Equal("TCP", scale.portType);
            }
        }

        [Fact]
        public void APIManager_WrongKey_Throws()
        {
            using (StartApi(4001, "wrong"))
            {
                // Assert.Throws requires the exact type Exception; the API's refusal text is
                // expected in the message.
                var ex = Assert.Throws<Exception>(() => APIManager.GetCompanies());
                Assert.Contains("Unauthorized", ex.Message);
            }
        }

        [Fact]
        public void ScaleController_RaisesEventsFromActivatedScale()
        {
            int devicePort = Repo.FreePort();
            // The device sends 1000 five times, then 1400 five times, at 0.1 s intervals.
            using (var device = StandIn.Python("ScaleDevice/scale_device.py", $"--port {devicePort} --weights 1000,1000,1000,1000,1000,1400,1400,1400,1400,1400 --interval 0.1"))
            using (StartApi(devicePort))
            using (var controller = new ScaleController(CompanyA))
            {
                var weights = new List<double>();
                var states = new List<ScaleState>();
                var infos = new List<ProcessInfo>();
                // The lists are locked in the handlers and in the waits because the events may
                // come in on another thread than the test's.
                controller.ScaleDataUpdated += (s, e) => { lock (weights) weights.Add(e.Weight); };
                controller.ScaleStateUpdated += (s, e) => { lock (states) states.Add(e.scaleState); };
                controller.ProcessInfoUpdated += (s, e) => { lock (infos) infos.Add(e); };

                controller.ActivateScale(ScaleA);
                // No wait is used here, so the port info must already have been reported when
                // ActivateScale returns.
                Assert.Contains(infos, i => !i.isError && i.Message == "magicScale.Port.port:" + devicePort);
                Assert.True(Wait.Until(() => { lock (weights) return weights.Contains(1000) && weights.Contains(1400); }), string.Join(",", weights));
                Assert.Equal(ScaleState.Valid, states.First());
                Assert.Equal(ScaleA, controller.lastReading.scale.oid);

                // Activating again closes the link of the scale it replaces.
                controller.ActivateScale(ScaleA);
                // The device prints "client closed" when its connection ends, which shows the
                // first link was closed.
                Assert.True(Wait.Until(() => device.Output.Contains("client closed")), device.Output);

                controller.DeActivateScale();
                Assert.Equal(ScaleState.Invalid, states.Last());

                controller.ActivateScale(Guid.NewGuid());
                // An unknown scale id is reported as an error info event, not thrown.
                Assert.True(infos.Last().isError);
            }
        }
    }
}
