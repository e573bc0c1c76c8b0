/*
 * Runs scales over UniversalPort links to a scale device script, through TCP or through a pair of
 * linked pseudo-terminals. The tests cover reading, reconnecting, rebroadcasting and sending
 * commands. Each test starts the device process, calls Start on the scale, waits with Wait.Until
 * for the expected weight, and calls Stop in a finally block so the link closes even when an
 * assertion fails. Ports are picked fresh per test through Repo.FreePort.
 */
using System.Net.Sockets;
using System.Text;
using SolleNia.Communications.Port;
using SolleNia.Communications.Scales;
using Xunit;

namespace ScaleControl.Tests
{
    /// <summary>Scales on UniversalPort links to the scale device stand-in (stubs/ScaleDevice).</summary>
    public class PortTests
    {
        private static T OnTcp<T>(T scale, int port) where T : BaseScale
        {
            // PortName "test" is the prefix that LastError carries, as checked in the refusal
            // test.
            scale.Port = new UniversalPort { Host = "127.0.0.1", Port = port, PortName = "test" };
            return scale;
        }

        [Fact]
        public void TcpScale_GivesWeightMotionAndState()
        {
            int port = Repo.FreePort();
            using (StandIn.Python("ScaleDevice/scale_device.py", $"--port {port} --format btek --weights -1500"))
            {
                var scale = OnTcp(new MagicScale(), port);
                scale.Start();
                try
                {
                    // The failure message includes LastError so a link error shows in the test
                    // output.
                    Assert.True(Wait.Until(() => scale.Weight == -1500), "weight " + scale.Weight + " " + scale.Port.LastError);
                    Assert.False(scale.Motion);
                    Assert.Equal(ScaleState.Valid, scale.State);
                    Assert.True(scale.Connected);
                }
                finally { scale.Stop(); }
                // Stop must drop the connection before the device process is disposed.
                Assert.False(scale.Connected);
            }
        }

        [Fact]
        public void SerialScale_ReadsWeightThroughPtyPair()
        {
            string dir = Repo.TempDir();
            string a = Path.Combine(dir, "A"), b = Path.Combine(dir, "B");
            // Two linked pseudo-terminals: path A for the scale and path B for the device.
            using (new StandIn("socat", $"-d -d pty,raw,echo=0,link={a} pty,raw,echo=0,link={b}", "starting data transfer loop"))
            using (StandIn.Python("ScaleDevice/scale_device.py", $"--serial {b} --weights 2500", "writing to"))
            {
                // Set before Start; COM port 9 below is expected to open path A through this
                // variable.
                Environment.SetEnvironmentVariable("ZYLSOFT_SERIAL_COM9", a);
                var scale = new GenericScale { Port = new UniversalPort { PortType = UniversalPortType.COM, Port = 9, Baud = 9600 } };
                scale.Start();
                try
                {
                    Assert.True(Wait.Until(() => scale.Weight == 2500), "weight " + scale.Weight + " " + scale.Port.LastError);
                    Assert.True(scale.Port.Active);
                }
                finally { scale.Stop(); }
                Assert.False(scale.Port.Active);
            }
        }

        [Fact]
        public void ListenPort_RebroadcastsWeightToClients()
        {
            int port = Repo.FreePort(), listen = Repo.FreePort();
            using (StandIn.Python("ScaleDevice/scale_device.py", $"--port {port} --weights 1000"))
            {
                var scale = OnTcp(new GenericScale(), port);
                scale.Port.Listen = true;
                scale.Port.ListenPort = listen;
                scale.Start();
                try
                {
                    Assert.True(Wait.Until(() => scale.Weight == 1000 && scale.Port.Listening));
                    using (var client = new TcpClient())
                    {
                        // Connecting is retried until the rebroadcast listener accepts.
                        Assert.True(Wait.Until(() => { try { client.Connect("127.0.0.1", listen); return true; } catch (SocketException) { return false; } }));
                        client.ReceiveTimeout = 3000;
                        var buffer = new byte[6];
                        int n = 0;
                        while (n < buffer.Length) n += client.GetStream().Read(buffer, n, buffer.Length - n);
                        // "1000\r\n" is exactly the 6 bytes read: the weight as text plus CR LF.
                        Assert.Equal("1000\r\n", Encoding.ASCII.GetString(buffer));
                    }
                }
                finally { scale.Stop(); }
            }
        }

        [Fact]
        public void LostData_ZeroesWeightAndReopensPort()
        {
            int port = Repo.FreePort();
            // Started with --count 2; the test expects the data to stop, the weight to drop to 0
            // with the port closed, and then a second connection.
            using (var device = StandIn.Python("ScaleDevice/scale_device.py", $"--port {port} --weights 1000 --count 2 --interval 0.1"))
            {
                var scale = OnTcp(new GenericScale(), port);
                scale.Start();
                try
                {
                    Assert.True(Wait.Until(() => scale.Weight == 1000));
                    Assert.True(Wait.Until(() => scale.Weight == 0 && !scale.Port.Active, 6000), "weight " + scale.Weight);
                    Assert.True(Wait.Until(() => scale.Weight == 1000 && scale.Port.Active, 6000), "weight " + scale.Weight);
                    // Exactly two connects: the first one and the single reopen.
                    Assert.Equal(2, device.Output.Split('\n').Count(l => l == "client connected"));
                }
                finally { scale.Stop(); }
            }
        }

        [Fact]
        public void DeviceDownAtStart_RecordsTheRefusal_ThenConnectsOnceItComesUp()
        {
            int port = Repo.FreePort();
            var scale = OnTcp(new GenericScale(), port);
            scale.Start();
            try
            {
                // Asserted right after Start with no wait, so the refused connection must be
                // recorded synchronously.
                Assert.StartsWith("test: Error opening port", scale.Port.LastError);
                using (StandIn.Python("ScaleDevice/scale_device.py", $"--port {port} --weights 700"))
                    Assert.True(Wait.Until(() => scale.Weight == 700, 10000), "weight " + scale.Weight + " " + scale.Port.LastError);
            }
            finally { scale.Stop(); }
        }

        [Fact]
        public void ZeroScale_SendsCommandSequenceToDevice()
        {
            int port = Repo.FreePort();
            using (var device = StandIn.Python("ScaleDevice/scale_device.py", $"--port {port} --format bilanciai --weights 800"))
            {
                var scale = OnTcp(new BilanciaiScale(), port);
                scale.Start();
                try
                {
                    Assert.True(Wait.Until(() => scale.Weight == 800));
                    scale.ZeroScale();
                    // Each "received: " line carries the payload with one character on each side;
                    // Substring(11, Length - 12) drops the 10-character prefix plus those two
                    // characters. The device prints CR as the two characters \r, so the three
                    // commands joined must read EX\rAZ\rSX\r in that order.
                    Assert.True(Wait.Until(() => string.Concat(device.Output.Split('\n').Where(l => l.StartsWith("received: ")).Select(l => l.Substring(11, l.Length - 12))) == "EX\\rAZ\\rSX\\r"), device.Output);
                }
                finally { scale.Stop(); }
            }
        }
    }
}
