/*
 * Builds one applied update in a shared xunit class fixture and checks its outcome in several
 * ways: the replaced host file, the last-update record and the update history. The fixture writes
 * a 1.0 host file and a 1.1 build folder, packs and signs the build with a fresh 1024-bit RSA key,
 * then calls UpdateController's private static runUpdate through reflection and reads the record
 * back. Other tests reuse the fixture's package, signature and key to cover the key check, saving
 * to a local folder, the notice sent to another instance with the same application id, and the
 * named pipe between instances.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using LannoRexPublisher;
using Xunit;

namespace LannoRex.Api.Tests
{
    // A host folder with Host.exe at 1.0 and a signed package that brings a new Host.exe at 1.1, applied once
    // through the updater stand-in from behind the key check (ProductKeyValidator refuses here).
    public sealed class AppliedUpdate
    {
        /// <summary>
        /// A fresh id per fixture keeps this run's history apart, so Single() in
        /// HistoryListsTheAppliedUpdate sees only the update applied here.
        /// </summary>
        public readonly Guid ApplicationId = Guid.NewGuid();
        public readonly string HostExe, Package, Signature, PublicKey;
        public readonly UpdateInformation Update;
        public readonly UpdateController Controller;
        public readonly bool Verified;
        public readonly LastUpdate Last;
        /// <summary>
        /// Set by the second controller's UpdateStarting handler when it is told about the update;
        /// it stays null if no notice arrives.
        /// </summary>
        public UpdateStartingEventArgs OtherInstanceAsked;

        public AppliedUpdate()
        {
            // Unique temp root with a host folder, holding the file being replaced, and a build
            // folder, holding the new contents that get packed.
            string root = Path.Combine(Path.GetTempPath(), "lrx-apply-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(root, "host"));
            Directory.CreateDirectory(Path.Combine(root, "build"));
            HostExe = Path.Combine(root, "host", "Host.exe");
            File.WriteAllText(HostExe, "build 1.0");
            File.WriteAllText(Path.Combine(root, "build", "Host.exe"), "build 1.1");
            Package = Path.Combine(root, "1.1.0.0" + Publisher.PackageSuffix);
            Publisher.WritePackage(Path.Combine(root, "build"), Package);
            // The private key is used only to sign and is gone with the provider; only the
            // signature and the public XML key are kept for checking.
            using (var rsa = new RSACryptoServiceProvider(1024)) {
                Signature = Publisher.Sign(Package, rsa.ToXmlString(true));
                PublicKey = rsa.ToXmlString(false);
            }
            Update = NewUpdate(new Version(1, 1, 0, 0), Signature);
            // Points the update at the local package in place of a download.
            Update.DownloadedFilePath = Package;
            Controller = NewController(ApplicationId, PublicKey);
            // A second controller with the same application id and no key acts as the other
            // running instance; its handler keeps the notice it receives.
            var otherInstance = NewController(ApplicationId, null);
            otherInstance.UpdateStarting += (sender, e) => OtherInstanceAsked = e;

            // what ApplyUpdate does once SignatureVerifier.TryVerifyFile has passed the key check
            Verified = SignatureVerifier.VerifySignature(Package, Signature, PublicKey);
            // NoShutdown and NoRestart keep the test process running; WaitForCompletion goes with
            // the reads below, which expect the finished update.
            RunUpdate(Controller, ApplyUpdateOptions.NoShutdown | ApplyUpdateOptions.NoRestart | ApplyUpdateOptions.WaitForCompletion,
                Update, HostExe);
            // Read after runUpdate returns; the test expects starting version 1.0, which is the
            // controller's Version, and update version 1.1.
            Last = Controller.ReadLastUpdateInformation();
        }

        // the controller holds an AsyncOperation for its life: made under xunit's test context, the test would wait for it
        public static UpdateController NewController(Guid applicationId, string publicKey)
        {
            System.Threading.SynchronizationContext.SetSynchronizationContext(null);
            // Every controller made here reports version 1.0, which is the starting version the
            // tests expect in the last-update record.
            return new UpdateController { ApplicationId = applicationId, Version = new Version(1, 0, 0, 0), PublicKeyToken = publicKey };
        }

        public static UpdateInformation NewUpdate(Version version, string signature)
        {
            // The tests need only the version, release time, summary and signature; the other
            // arguments stay null, zero or false, and a fresh Guid fills its slot.
            return new UpdateInformation(version, DateTime.UtcNow, "summary", null, null, null, null, null, null, null,
                signature, 0, null, Guid.NewGuid(), null, false, false, null);
        }

        public static bool RunUpdate(UpdateController controller, ApplyUpdateOptions options, UpdateInformation update, string hostExe)
        {
            // runUpdate is private and static, so it is looked up by name; if it is renamed,
            // GetMethod returns null and Invoke throws NullReferenceException.
            MethodInfo runUpdate = typeof(UpdateController).GetMethod("runUpdate", BindingFlags.NonPublic | BindingFlags.Static);
            try {
                // Twelve arguments in runUpdate's order, including the controller and its id, the
                // options, a one-update array, the starting version, no elevation, the host exe
                // path and the controller's IPC setting; the bool result is false when another
                // instance cancels, as OtherInstanceIsAskedAndCanRefuse shows.
                return (bool)runUpdate.Invoke(null, new object[] { controller, controller.ApplicationId, options,
                    new[] { update }, controller.Version, UpdateElevationType.None, false, hostExe, null, controller.IsIpcEnabled, null, false });
            } catch (TargetInvocationException e) {
                // Unwraps the reflection wrapper so tests see the updater's own exception type;
                // rethrowing it this way replaces its stack trace.
                throw e.InnerException;
            }
        }

        public static void SetCurrentUpdate(UpdateController controller, UpdateInformation update)
        {
            // Writes the private currentUpdate field so ApplyUpdate, ValidateUpdate and
            // SaveUpdatesToLocal have an update without calling CheckForUpdate first.
            typeof(UpdateController).GetField("currentUpdate", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(controller, update);
        }
    }

    /// <summary>
    /// All tests share one AppliedUpdate, so the update is applied once per class and tests that
    /// read its files must leave them unchanged.
    /// </summary>
    public class ApplyUpdateTests : IClassFixture<AppliedUpdate>
    {
        private readonly AppliedUpdate applied;

        public ApplyUpdateTests(AppliedUpdate applied)
        {
            this.applied = applied;
        }

        [Fact]
        public void VerifiedUpdateIsAppliedByTheUpdaterAndReadBack()
        {
            Assert.True(applied.Verified);
            // The host file now holds the text from the build folder, so the packed content
            // replaced the 1.0 file.
            Assert.Equal("build 1.1", File.ReadAllText(applied.HostExe));
            LastUpdate last = applied.Last;
            Assert.Equal(UpdateResult.Success, last.Result);
            Assert.Equal(new Version(1, 0, 0, 0), last.StartingVersion);
            Assert.Equal(new Version(1, 1, 0, 0), last.UpdateVersion);
            // The record names a log file written during the update, and that file must exist on
            // disk.
            Assert.True(File.Exists(last.LogPath));
        }

        [Fact]
        public void HistoryListsTheAppliedUpdate()
        {
            // Single() fails if the history under this id holds zero entries or several; a fresh
            // unknown id must give an empty history.
            LoggedUpdate logged = UpdateController.GetUpdateHistory(applied.ApplicationId).Single();
            Assert.Equal(applied.ApplicationId, logged.ApplicationId);
            Assert.Equal(new Version(1, 1, 0, 0), logged.UpdateVersion);
            Assert.Equal(UpdateResult.Success, logged.Result);
            Assert.Empty(UpdateController.GetUpdateHistory(Guid.NewGuid()));
        }

        [Fact]
        public void CopiedCommandLineStartsAfterAQuotedProgramPathWithSpaces()
        {
            MethodInfo arguments = typeof(UpdateController).GetMethod("getCommandLineArgumentsExceptProgram", BindingFlags.NonPublic | BindingFlags.Static);
            // For the input "C:\Program Files\Host.exe" /x "a b", the space inside the quoted
            // program path must not split it, and the quotes in the remaining arguments are kept,
            // giving /x "a b".
            Assert.Equal("/x \"a b\"", arguments.Invoke(null, new object[] { "\"C:\\Program Files\\Host.exe\" /x \"a b\"" }));
        }

        [Fact]
        public void ApplyAndValidateStopAtTheKeyCheck()
        {
            var controller = AppliedUpdate.NewController(Guid.NewGuid(), applied.PublicKey);
            var update = AppliedUpdate.NewUpdate(new Version(1, 1, 0, 0), applied.Signature);
            update.DownloadedFilePath = applied.Package;
            AppliedUpdate.SetCurrentUpdate(controller, update);

            // Both calls fail while ProductKeyValidator's type is first initialized; TypeName
            // names the type whose initializer failed.
            var applyError = Assert.Throws<TypeInitializationException>(() => controller.ApplyUpdate());
            Assert.Equal("ProductKeyValidator", applyError.TypeName);
            Assert.Throws<TypeInitializationException>(() => controller.ValidateUpdate());
        }

        [Fact]
        public void SaveUpdatesToLocalCopiesTheDownloadedPackage()
        {
            var controller = AppliedUpdate.NewController(Guid.NewGuid(), applied.PublicKey);
            AppliedUpdate.SetCurrentUpdate(controller, applied.Update);
            string folder = Path.Combine(Path.GetTempPath(), "lrx-offline-" + Guid.NewGuid().ToString("N"));

            // The target folder does not exist: with false it is not created and
            // DirectoryNotFoundException follows, while with true the copy goes through.
            Assert.Throws<DirectoryNotFoundException>(() => controller.SaveUpdatesToLocal(folder, false));
            Assert.True(controller.SaveUpdatesToLocal(folder, true));
            // The copy is named update_ plus the version plus .exe, here update_1.1.0.0.exe, and
            // must match the package byte for byte.
            Assert.Equal(File.ReadAllBytes(applied.Package), File.ReadAllBytes(Path.Combine(folder, "update_1.1.0.0.exe")));
        }

        [Fact]
        public void OtherInstanceIsAskedAndCanRefuse()
        {
            // The notice from the fixture's run reached the non-initiating instance, whose handler
            // left the response at CloseAndUpdate.
            Assert.False(applied.OtherInstanceAsked.IsInitiatingController);
            Assert.Equal(UpdateStartingResponse.CloseAndUpdate, applied.OtherInstanceAsked.Response);

            var id = Guid.NewGuid();
            var applying = AppliedUpdate.NewController(id, null);
            var refusing = AppliedUpdate.NewController(id, null);
            refusing.UpdateStarting += (sender, e) => e.Response = UpdateStartingResponse.CancelUpdate;
            // With a refusing instance on the same id, runUpdate returns false.
            Assert.False(AppliedUpdate.RunUpdate(applying, ApplyUpdateOptions.NoShutdown, applied.Update, applied.HostExe));

            // After that instance turns IPC off, NotifyOtherInstances gets no reply from it and
            // returns an empty result.
            refusing.DisableControllerIpc = true;
            Assert.Empty(UpdateIpcHub.NotifyOtherInstances(applying, id, null, 0, UpdateStartingResponse.CloseAndUpdate));
        }

        [Fact]
        public void PipeCarriesAMessageBetweenInstances()
        {
            string name = Guid.NewGuid().ToString("N");
            var host = new PipeServerHost(name);
            PipeRequest received = null;
            // A count of two, one signal for the received message and one for Closed, so Wait
            // covers the whole exchange.
            var done = new System.Threading.CountdownEvent(2);
            host.MessageReceived += (sender, e) => { received = e.Result; done.Signal(); };
            host.Closed += (sender, e) => done.Signal();
            host.Start();
            try {
                var client = new PipeClient(name);
                client.Start();
                // sent and stopped at once, as UpdateIpcHub does
                client.SendRequest("s59539", new UpdateStartResult { ProductId = applied.ApplicationId, Title = "Host.exe" });
                client.Stop();
                // Waits at most five seconds; false means the message or the close never arrived.
                Assert.True(done.Wait(5000));
                Assert.Equal("s59539", received.MessageType);
                // Content carries the serialized UpdateStartResult, so the product id appears in
                // it as text.
                Assert.Contains(applied.ApplicationId.ToString(), received.Content);
            } finally {
                // Stopping in finally frees the pipe name even when an assert fails.
                host.Stop();
            }
        }
    }
}
