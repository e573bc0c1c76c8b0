/*
 * Downloads a freshly published package from the local server with an UpdateDownloader2 built as
 * in the controller, then checks the result. PublishedUpdate fills an UpdateInformation with the
 * package URL, size, file name and a signature made here, and the downloader saves into the
 * controller's PreferredDownloadPath. The good package must arrive byte-identical, report progress
 * up to its full length, verify and unpack. A package whose last byte is flipped after signing
 * must fail with a DownloadException wrapping a CryptographicException and leave no downloaded
 * path.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace LannoRex.Api.Tests
{
    // downloading a published package the way UpdateController.downloadInternal does it
    // (createDownloader: UpdateDownloader2.Create in ScaleMode.Full over http), verifying its signature, reading it.
    public class DownloadUpdateTests : IClassFixture<UpdateServer>
    {
        private readonly UpdateServer server;

        public DownloadUpdateTests(UpdateServer server)
        {
            this.server = server;
        }

        private UpdateDownloader2 CreateDownloader(UpdateController controller, UpdateInformation update)
        {
            var downloader = UpdateDownloader2.Create(controller, null, null, null, false, ScaleMode.Full, null, null,
                new UpdateInformation[] { update });
            // The download goes into the folder set on the controller, which each test creates for
            // itself.
            downloader.TempDirectory = controller.PreferredDownloadPath;
            return downloader;
        }

        // An update as UpdateCatalogLoader.ReadUpdateInformation makes it from the published catalog entry.
        private UpdateInformation PublishedUpdate(string feed, Guid id, Version version, string signature, string package)
        {
            return new UpdateInformation(version, DateTime.UtcNow, "notes", string.Empty, null, string.Empty, string.Empty, null,
                string.Empty, server.FeedUrl(feed) + "/" + version + LannoRexPublisher.Publisher.PackageSuffix, signature,
                new FileInfo(package).Length, Path.GetFileName(package), id, new ReleaseInfo[] { new ReleaseInfo(new Version(0, 0), false) },
                false, true, null);
        }

        [Fact]
        public void PackageIsDownloadedVerifiedAndReadable()
        {
            var id = Guid.NewGuid();
            var version = new Version(2, 0, 0, 0);
            string package = server.Publish("dl", id, version, "notes");
            // Signed here with the server's private key, and this signature is passed in the
            // update itself.
            string signature = LannoRexPublisher.Publisher.Sign(package, server.PrivateKeyXml);
            string downloads = Path.Combine(server.Root, "downloads-ok");
            Directory.CreateDirectory(downloads);
            using (var controller = server.CreateController("dl", id, new Version(1, 0, 0, 0))) {
                // Each test uses its own fresh folder, so the two tests' downloads never mix.
                controller.PreferredDownloadPath = downloads;
                var update = PublishedUpdate("dl", id, version, signature, package);
                var downloader = CreateDownloader(controller, update);
                var progress = new List<DownloadProgressEventArgs>();
                downloader.DownloadProgress += (s, e) => progress.Add(e);
                downloader.Download();

                Assert.Null(downloader.Error);
                Assert.NotNull(update.DownloadedFilePath);
                Assert.Equal(File.ReadAllBytes(package), File.ReadAllBytes(update.DownloadedFilePath));
                Assert.NotEmpty(progress);
                // The last progress report must count every byte of the package.
                Assert.Equal(new FileInfo(package).Length, progress[progress.Count - 1].BytesDownloaded);
                // a package another program holds open for reading still verifies
                using (File.Open(update.DownloadedFilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
                    Assert.True(SignatureVerifier.VerifySignature(update.DownloadedFilePath, signature, server.PublicKeyXml));
                // notes published as plain text only reach the HTML the dialogs show
                Assert.Contains("notes", update.SimpleSummaryHtml);

                string unpacked = Path.Combine(server.Root, "unpacked");
                // IndexedStreamReader writes the package's entries under the unpacked folder;
                // app.txt must hold the text Publish wrote into it.
                using (var reader = new IndexedStreamReader(File.OpenRead(update.DownloadedFilePath)))
                    reader.ApplyToEntries(unpacked);
                Assert.Equal("application " + version, File.ReadAllText(Path.Combine(unpacked, "app.txt")));
            }
        }

        [Fact]
        public void TamperedPackageIsRefused()
        {
            var id = Guid.NewGuid();
            var version = new Version(3, 0, 0, 0);
            string package = server.Publish("bad", id, version, "notes");
            string signature = LannoRexPublisher.Publisher.Sign(package, server.PrivateKeyXml);
            byte[] bytes = File.ReadAllBytes(package);
            // Flipping the last byte after signing changes the content but not the length, so the
            // size matches and only the signature can catch it.
            bytes[bytes.Length - 1] ^= 0xFF;
            File.WriteAllBytes(package, bytes);
            string downloads = Path.Combine(server.Root, "downloads-bad");
            Directory.CreateDirectory(downloads);
            using (var controller = server.CreateController("bad", id, new Version(1, 0, 0, 0))) {
                controller.PreferredDownloadPath = downloads;
                var update = PublishedUpdate("bad", id, version, signature, package);
                var downloader = CreateDownloader(controller, update);
                downloader.Download();

                // The signature failure comes back through the downloader's Error, a
                // DownloadException with a cryptographic inner exception, not as a throw from
                // Download.
                Assert.IsType<DownloadException>(downloader.Error);
                Assert.IsType<System.Security.Cryptography.CryptographicException>(downloader.Error.InnerException);
                // A refused download leaves DownloadedFilePath unset.
                Assert.Null(update.DownloadedFilePath);
            }
        }
    }
}
