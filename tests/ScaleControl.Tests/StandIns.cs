/*
 * Test helpers that start an external program and gather its stdout and stderr lines until a ready
 * text shows. They also find the repository root by the folder holding stubs, take a free loopback
 * port, make unique temp folders, poll a condition with a deadline, and push characters into a
 * port as if received. The assembly attribute turns off parallel test runs, so these processes and
 * ports are used by one test at a time.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using SolleNia.Communications.Port;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ScaleControl.Tests
{
    /// <summary>Starts a program (a stand-in from stubs/ or socat) and collects its output lines.</summary>
    public sealed class StandIn : IDisposable
    {
        /// <summary>
        /// Owned here; killed and released in Dispose.
        /// </summary>
        private readonly Process process;
        /// <summary>
        /// Filled from both output streams; guarded by its own lock because the handlers run on
        /// other threads than the reader of Output.
        /// </summary>
        private readonly List<string> lines = new List<string>();

        public StandIn(string file, string args, string readyText)
        {
            // Both streams are redirected so one list holds every line; UseShellExecute must be
            // false for redirection.
            process = new Process { StartInfo = new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true } };
            // A null Data marks the end of the stream and is skipped.
            process.OutputDataReceived += (s, e) => { if (e.Data != null) lock (lines) lines.Add(e.Data); };
            process.ErrorDataReceived += (s, e) => { if (e.Data != null) lock (lines) lines.Add(e.Data); };
            // Line reading can only begin after Start, so the order of these three calls matters.
            process.Start();
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            // Waits up to the default 5000 ms for readyText in either stream, and fails with
            // everything printed so far.
            Assert.True(Wait.Until(() => Output.Contains(readyText)), file + " " + args + " did not start: " + Output);
        }

        public static StandIn Python(string script, string args, string readyText = "listening on")
        {
            // The script path is quoted so a repository path with spaces stays one argument.
            return new StandIn("python3", "\"" + Path.Combine(Repo.Root, "stubs", script) + "\" " + args, readyText);
        }

        /// <summary>
        /// A snapshot taken under the lock, with lines joined by "\n".
        /// </summary>
        public string Output { get { lock (lines) return string.Join("\n", lines); } }

        public void Dispose()
        {
            // Kill throws InvalidOperationException when the process has already exited; that case
            // is ignored so Dispose still completes.
            try { process.Kill(); process.WaitForExit(2000); } catch (InvalidOperationException) { }
            process.Dispose();
        }
    }

    public static class Repo
    {
        public static string Root
        {
            get
            {
                // Walks up parent folders from the test binaries until one contains a stubs
                // folder.
                var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                while (!Directory.Exists(Path.Combine(dir.FullName, "stubs"))) dir = dir.Parent;
                return dir.FullName;
            }
        }

        public static int FreePort()
        {
            // Port 0 lets the system pick an unused port; the listener is stopped before returning
            // so the caller can bind it.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public static string TempDir()
        {
            // The "N" format gives 32 hex digits without hyphens, so each call names a new folder.
            string dir = Path.Combine(Path.GetTempPath(), "scaletests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }
    }

    public static class Wait
    {
        public static bool Until(Func<bool> condition, int milliseconds = 5000)
        {
            // The deadline is fixed once; the condition is checked before any sleep, so an
            // already-true condition returns at once.
            var end = DateTime.Now.AddMilliseconds(milliseconds);
            while (!condition())
            {
                if (DateTime.Now > end) return false;
                // Polls every 50 ms, e.g. about 100 checks for the default 5000 ms before
                // returning false.
                Thread.Sleep(50);
            }
            return true;
        }
    }

    /// <summary>A port whose received characters are given by the test, for the parsers' frames.</summary>
    public class FeedPort : UniversalPort
    {
        /// <summary>
        /// Passes each character in order to OnCharacterReceived, so a parser sees a frame exactly
        /// as if it arrived on the line.
        /// </summary>
        public void Feed(string data)
        {
            foreach (char c in data) OnCharacterReceived(c);
        }
    }
}
