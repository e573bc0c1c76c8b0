/*
 * Two refusals from CheckForUpdate against the shared server fixture: a catalog published for a
 * different application id fails validation both over HTTP and when read from the feed folder on
 * disk, and a feed with nothing published gives a DownloadException.
 */
using System;
using Xunit;

namespace LannoRex.Api.Tests
{
    // CheckForUpdate() against the local update server.
    public class CheckForUpdateTests : IClassFixture<UpdateServer>
    {
        private readonly UpdateServer server;

        public CheckForUpdateTests(UpdateServer server)
        {
            this.server = server;
        }

        [Fact]
        public void CatalogOfAnotherApplicationIsRefused()
        {
            server.Publish("other", Guid.NewGuid(), new Version(2, 0, 0, 0), "notes");
            using (var controller = server.CreateController("other", Guid.NewGuid(), new Version(1, 0, 0, 0))) {
                Assert.Throws<ValidationException>(() => controller.CheckForUpdate());
                // A refused check leaves CurrentUpdate null.
                Assert.Null(controller.CurrentUpdate);
                controller.UpdateLocation = System.IO.Path.Combine(server.Root, "other"); // the same feed as a local folder
                Assert.Throws<ValidationException>(() => controller.CheckForUpdate());
            }
        }

        [Fact]
        public void MissingCatalogIsADownloadError()
        {
            using (var controller = server.CreateController("nothing-here", Guid.NewGuid(), new Version(1, 0, 0, 0)))
                Assert.Throws<DownloadException>(() => controller.CheckForUpdate());
        }
    }
}
