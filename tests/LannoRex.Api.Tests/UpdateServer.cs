using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;
using LannoRexPublisher;

namespace LannoRex.Api.Tests
{
    // A local update server: python3's http.server on 127.0.0.1 serving a temporary folder, plus an RSA key pair
    // and the publisher that fills the folder.
    public sealed class UpdateServer : IDisposable
    {
        private readonly Process process;

        public UpdateServer()
        {
            Root = Path.Combine(Path.GetTempPath(), "lrx-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Root);
            using (var rsa = new RSACryptoServiceProvider(1024)) {
                PrivateKeyXml = rsa.ToXmlString(true);
                PublicKeyXml = rsa.ToXmlString(false);
            }
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            process = Process.Start(new ProcessStartInfo("python3", $"-m http.server {Port} --bind 127.0.0.1 --directory \"{Root}\"") {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true,
            });
            process.OutputDataReceived += (s, e) => { };
            process.ErrorDataReceived += (s, e) => { };
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            for (int i = 0; i < 100; i++) {
                try {
                    using (var client = new TcpClient()) {
                        client.Connect(IPAddress.Loopback, Port);
                        return;
                    }
                } catch (SocketException) {
                    Thread.Sleep(100);
                }
            }
            throw new InvalidOperationException("the update server did not start");
        }

        public string Root { get; }
        public int Port { get; }
        public string PrivateKeyXml { get; }
        public string PublicKeyXml { get; }
        public string FeedUrl(string feed) => $"http://127.0.0.1:{Port}/{feed}";

        // Publishes a version made of one file into the folder of the feed; returns the package path.
        public string Publish(string feed, Guid applicationId, Version version, string notes)
        {
            string source = Path.Combine(Root, "src-" + feed + "-" + version);
            Directory.CreateDirectory(source);
            File.WriteAllText(Path.Combine(source, "app.txt"), "application " + version);
            return Publisher.Publish(source, PrivateKeyXml, Path.Combine(Root, feed), applicationId, version, notes, DateTime.UtcNow.AddDays(-1));
        }

        // A controller set up as a host does it. The test thread gets no synchronization context, as in a host without
        // a UI thread (xunit's own waits for every asynchronous operation started on it to end).
        public UpdateController CreateController(string feed, Guid applicationId, Version version)
        {
            SynchronizationContext.SetSynchronizationContext(null);
            return new UpdateController {
                DisableControllerIpc = true,
                DisableLannoRexServerChecks = true,
                ApplicationId = applicationId,
                PublicKeyToken = PublicKeyXml,
                UpdateLocation = FeedUrl(feed),
                Version = version,
            };
        }

        public void Dispose()
        {
            try {
                if (!process.HasExited)
                    process.Kill();
                process.WaitForExit(2000);
            } catch (InvalidOperationException) {
            }
            try {
                Directory.Delete(Root, true);
            } catch (IOException) {
            }
        }
    }
}
