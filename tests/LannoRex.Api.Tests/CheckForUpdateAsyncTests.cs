/*
 * Runs the update check asynchronously in two ways against the shared local server, and cancels a
 * check stuck on a silent socket. The first test publishes under one random id while the
 * controller asks with another, so the finished check reports a ValidationException through both
 * the completed event and the faulted task. The second test points a controller at a TcpListener
 * that accepts the connection and never replies, and CancelAsync must then end the pending task as
 * canceled.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace LannoRex.Api.Tests
{
    // CheckForUpdateAsync()/CheckForUpdateTaskAsync() with CheckForUpdateCompleted, and CancelAsync().
    public class CheckForUpdateAsyncTests : IClassFixture<UpdateServer>
    {
        private readonly UpdateServer server;

        public CheckForUpdateAsyncTests(UpdateServer server)
        {
            this.server = server;
        }

        [Fact]
        public void CompletedEventCarriesTheCheckError()
        {
            server.Publish("async", Guid.NewGuid(), new Version(2, 0, 0, 0), "notes");
            using (var controller = server.CreateController("async", Guid.NewGuid(), new Version(1, 0, 0, 0)))
            using (var done = new ManualResetEventSlim()) {
                CheckForUpdateCompletedEventArgs args = null;
                controller.CheckForUpdateCompleted += (s, e) => { args = e; done.Set(); };
                controller.CheckForUpdateAsync();
                // Waits up to 20 s for the event; Error holds the validation failure instead of it
                // being thrown, and Cancelled stays false.
                Assert.True(done.Wait(20000));
                Assert.IsType<ValidationException>(args.Error);
                Assert.False(args.Cancelled);

                var task = controller.CheckForUpdateTaskAsync();
                // The task form faults rather than returning false, so Wait throws an
                // AggregateException wrapping the same error type.
                var ex = Assert.Throws<AggregateException>(() => task.Wait(20000));
                Assert.IsType<ValidationException>(ex.InnerException);
            }
        }

        [Fact]
        public void CancelAsyncEndsACheckThatHangs()
        {
            SynchronizationContext.SetSynchronizationContext(null);
            // a server that takes the connection and never answers
            var listener = new TcpListener(IPAddress.Loopback, 0);
            var asked = new ManualResetEventSlim();
            listener.Start();
            // Signals once the controller's request has connected; ObjectDisposedException is
            // swallowed for the case where Stop in finally ends the accept without a client.
            listener.BeginAcceptTcpClient(r => { try { listener.EndAcceptTcpClient(r); asked.Set(); } catch (ObjectDisposedException) { } }, null);
            try {
                using (var controller = new UpdateController {
                    DisableControllerIpc = true, DisableLannoRexServerChecks = true, ApplicationId = Guid.NewGuid(),
                    PublicKeyToken = server.PublicKeyXml, Version = new Version(1, 0, 0, 0),
                    UpdateLocation = "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/feed",
                }) {
                    Task<bool> task = controller.CheckForUpdateTaskAsync();
                    Assert.True(asked.Wait(10000));
                    // Connected but unanswered, the task must still be pending before cancelling,
                    // or the cancellation would prove nothing.
                    Assert.False(task.IsCompleted);
                    controller.CancelAsync();
                    var ex = Assert.Throws<AggregateException>(() => task.Wait(20000));
                    // Cancellation shows up as a TaskCanceledException inside the
                    // AggregateException.
                    Assert.IsType<TaskCanceledException>(ex.InnerException);
                }
            } finally {
                listener.Stop();
            }
        }
    }
}
