/*
 * Configures, checks, downloads, verifies and applies application updates as a designer-friendly
 * component, then starts a separate updater process and may end the current process. A check loads
 * a feed through UpdateCatalogLoader, and cacheUpdateInfo stores the resulting catalog, the
 * selected update and, with auto chaining, an ordered chain. Downloads go through
 * UpdateDownloader2, and readDownloadedPackageState then records each package's kind. Applying
 * verifies signatures, asks other instances over IPC to close, writes the updater executable from
 * an embedded resource and hands it the updates through UpdaterChannel. A non-null asyncOperation
 * marks the controller busy, and most setters refuse changes while it is set; dialogs temporarily
 * swap the public completion handlers out of Events.
 */
namespace LannoRex.Api {
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Globalization;
    using System.IO;
    using System.Net;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Runtime.Serialization.Formatters.Binary;
    using System.Security;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using System.Xml;
    using Microsoft.Win32;

    [ToolboxBitmap(typeof(UpdateController), "ControllerIcon.png"), LocalizedDescription("ToolboxDescription")]
    public partial class UpdateController : Component {
        /// <summary>
        /// Format for a key under HKEY_LOCAL_MACHINE in which {0} becomes the application GUID.
        /// getControllerDownloadPath and constructLocalLannoRexDataPath both read the InstallPath
        /// value below it.
        /// </summary>
        private const string registryLannoRexAppInstallPath = @"SOFTWARE\{0}";
        private const string registryLannoRexAppInstallKey = "InstallPath";
        /// <summary>
        /// Union of the six lowest bits. validateApplyOptions rejects any options value above it,
        /// so every ApplyUpdateOptions flag has to fit in those bits; for example 0x40 throws
        /// InvalidEnumArgumentException.
        /// </summary>
        private const int AllApplyUpdateOptionFlags = 0x3F;
        /// <summary>
        /// Win32 WaitForMultipleObjects results: WAIT_OBJECT_0 means the handle at index 0 was
        /// signalled, and 258 is WAIT_TIMEOUT. The updater launch code compares against both.
        /// </summary>
        private const uint WaitObject0 = 0;
        private const uint WaitTimeout = 258;

        /// <summary>
        /// Holds the caller's public completion and progress handlers while a dialog runs. While it
        /// is non-null, activeEventHandlers points public subscriptions here instead of at Events,
        /// and leaveEventSection copies them back and clears it.
        /// </summary>
        private EventHandlerList savedEvents;
        /// <summary>
        /// Handlers registered through the *Routed events. enterEventSection installs them into
        /// Events for the length of a dialog, so they still receive check, download and progress
        /// notifications while the caller's handlers are parked.
        /// </summary>
        private EventHandlerList routedEvents;
        /// <summary>
        /// Created once by initializeSynchronousEventRegistration and passed to asyncOperation.Post
        /// or PostOperationCompleted, so completion and progress reach handlers on the context
        /// captured when the operation began.
        /// </summary>
        private SendOrPostCallback checkCompletedCallback;
        private SendOrPostCallback progressChangedCallback;
        private SendOrPostCallback downloadCompletedCallback;
        /// <summary>
        /// Busy marker for asynchronous work. beginAsyncOperation claims it atomically,
        /// resetAsyncOperation clears it, and IsBusy and verifyNotBusy test it.
        /// </summary>
        private AsyncOperation asyncOperation;
        /// <summary>
        /// Downloader of the asynchronous download in progress. downloader_DownloadProgress ignores
        /// events whose sender is not this instance, and downloadInternal nulls it in a finally
        /// block.
        /// </summary>
        private UpdateDownloader2 currentDownloader;
        /// <summary>
        /// Set by CancelAsync and cleared by beginAsyncOperation. Worker threads read it after
        /// waitEvent is released to decide whether to discard their results.
        /// </summary>
        private bool cancellationRequested;
        private bool useHostAssemblyVersion;
        private bool autoDetectProxy;
        private bool controlledRolloutEnabled;
        private bool disableControllerIpc;
        /// <summary>
        /// Random value in [0, controlledRolloutHours) passed to RefreshUpdates with the rollout
        /// settings. It is redrawn whenever the hour count changes, so it stays below that count.
        /// </summary>
        private int rolloutBucket;
        private UpdateElevationType elevationType;
        private bool autoCopyCommandLine;
        private bool enableTestUpdates;
        private string overrideAssemblyLocation;
        private string customIpcData;
        private bool enableAutoChaining;
        private bool enableOfflineUpdates;
        private bool firstRunAfterUpdate;
        private bool isDisposed;
        /// <summary>
        /// Records whether UpdateIpcHub.Register has been called, so registerIpc and unregisterIpc
        /// stay paired and never run twice in a row.
        /// </summary>
        private bool ipcRegistered;
        /// <summary>
        /// Lazily computed identifiers. OverrideAssemblyLocation empties clientId so the next read
        /// recomputes it; internalClientId is computed once.
        /// </summary>
        private string clientId;
        private string internalClientId;
        private string clientAccessKey;
        private bool disableLannoRexServerChecks;
        private UpdateCatalogLoader catalogLoader;
        /// <summary>
        /// Current activity; the ControllerState setter raises StateChanged only when the value
        /// actually changes.
        /// </summary>
        private DisplayStyle controllerState;
        private AsyncOperation componentOperation;
        /// <summary>
        /// Event a worker thread blocks on while its task runs. It is volatile because CancelAsync,
        /// on another thread, reads it and sets it to release the worker early.
        /// </summary>
        private volatile ManualResetEvent waitEvent;
        /// <summary>
        /// Result of the last successful check. The catalog supplies AvailableUpdates, AllUpdates
        /// and the no-update texts; a failed check clears it to null.
        /// </summary>
        private UpdateCatalog catalog;
        private UpdateInformation currentUpdate;
        /// <summary>
        /// Ordered updates to apply one after another. It is built only when auto chaining is on,
        /// and download, validation and apply all prefer it over currentUpdate when it is non-null.
        /// </summary>
        private List<UpdateInformation> chain;
        private WebHeaderCollection customHttpHeaders;
        private bool keepWebConnectionsAlive;
        /// <summary>
        /// Options of the apply in progress, exposed through ApplyOptions; ApplyUpdateCore stores
        /// them before validation starts.
        /// </summary>
        private ApplyUpdateOptions currentApplyOptions;
        private IContainer components;

        private Guid applicationId = Guid.Empty;
        private string updateLocation = "";
        private string updateLocationUserName = "";
        private string updateLocationPassword = "";
        private string updateLocationDomain = "";
        private bool useDefaultCredentialsOverHttp = false;
        private Version version = new Version(1, 0, 0, 0);
        private bool addCredentialsToAutoDetectProxy = true;
        private string proxyUserName = "";
        private string proxyPassword = "";
        private string proxyDomain = "";
        /// <summary>
        /// Default rollout window of 24 hours. The constructor draws the first rolloutBucket from
        /// it, giving a value between 0 and 23.
        /// </summary>
        private int controlledRolloutHours = 24;
        private string publicKeyToken = "";
        /// <summary>
        /// Proxy used when AutoDetectProxy is false. The proxy setters write to it even in auto
        /// mode, but EffectiveProxy reads it only in manual mode.
        /// </summary>
        private WebProxy webProxy = new WebProxy();
        private string preferredDownloadPath = string.Empty;

        /// <summary>
        /// Keys into the component's EventHandlerList. Only their object identity matters, which is
        /// why each key is a distinct new object.
        /// </summary>
        private static readonly object EventDownloadProgressChanged = new object();
        private static readonly object EventCheckForUpdateCompleted = new object();
        private static readonly object EventDownloadCompleted = new object();
        private static readonly object EventShutdownRequested = new object();
        private static readonly object EventUpdateFound = new object();
        private static readonly object EventUpdateDialogShowing = new object();
        private static readonly object EventUpdateStarting = new object();
        private static readonly object EventPropertyChanged = new object();
        private static readonly object EventUpdatesChanged = new object();
        private static readonly object EventCurrentUpdateChanged = new object();
        private static readonly object EventStateChanged = new object();
        /// <summary>
        /// Notifier keys used by the synchronous CheckForUpdateCore, DownloadUpdate and
        /// ApplyUpdateCore, kept separate from the public completion events so those paths do not
        /// trigger the public handlers.
        /// </summary>
        private static readonly object EventCheckCompletedNotifier = new object();
        private static readonly object EventDownloadCompletedNotifier = new object();
        private static readonly object EventInstallCompletedNotifier = new object();

        private delegate void DownloadStartHandler(UpdateDownloader2 downloader);
        private delegate void CheckWorkerHandler(bool offlineCheck, bool requireDownloaded);

        /// <summary>
        /// Wraps one feed load so it can run on a worker thread. Instead of throwing across
        /// threads, it leaves either the loader or the exception in public fields for the caller to
        /// inspect.
        /// </summary>
        private class UpdateCheckRunner {
            public UpdateCatalogLoader checkResult;
            public Exception checkException;
            private UpdateController owner;
            private UpdateDownloader2 downloader;

            public UpdateCheckRunner(UpdateController owner) {
                this.owner = owner;
            }

            /// <summary>
            /// Built on first use and then reused. checkForUpdateWorker reads it before starting
            /// RunCheck so it holds the same instance and can cancel it if the user cancels.
            /// </summary>
            public UpdateDownloader2 Downloader {
                get {
                    if (downloader == null) {
                        downloader = UpdateCatalogLoader.BuildUpdateSource(owner);
                    }
                    return downloader;
                }
            }

            /// <summary>
            /// Constructing UpdateCatalogLoader performs the load. The loader is also stored on the
            /// owner, where SaveUpdatesToLocal later uses it to save the feed document. Any
            /// exception is captured rather than thrown.
            /// </summary>
            public void RunCheck() {
                try {
                    checkResult = new UpdateCatalogLoader(owner, Downloader);
                    owner.catalogLoader = checkResult;
                } catch (Exception ex) {
                    checkException = ex;
                }
            }
        }

        /// <summary>
        /// Outcome of asking instances to shut down. The two-flag constructor leaves
        /// blockingProcessIds null; waitForShutdownOfCurrentInstance returns or throws on either
        /// flag before it reads that list.
        /// </summary>
        private class ShutdownWaitResult {
            public List<int> blockingProcessIds;
            public UpdateStartingResponse response;
            public bool isCancelled;
            public bool isTimedOut;

            public ShutdownWaitResult(bool isCancelled, bool isTimedOut) {
                this.isCancelled = isCancelled;
                this.isTimedOut = isTimedOut;
            }

            public ShutdownWaitResult(List<int> blockingProcessIds, UpdateStartingResponse response) {
                this.blockingProcessIds = blockingProcessIds;
                this.response = response;
            }
        }

        /// <summary>
        /// Header collection whose Add, Set, Remove and Clear each call the owner's verifyNotBusy,
        /// so custom headers cannot be changed while a check or download is running.
        /// </summary>
        private sealed class BusyGuardedHeaderCollection : WebHeaderCollection {
            private UpdateController owner;

            public BusyGuardedHeaderCollection(UpdateController owner) {
                // Runs before owner is assigned, so checkOwnerNotBusy skips the busy test for
                // these two calls, and the collection ends up empty.
                base.Add(HttpRequestHeader.Accept, string.Empty);
                Clear();

                this.owner = owner;
            }

            private void checkOwnerNotBusy() {
                if (owner != null) owner.verifyNotBusy();
            }

            public override void Add(string name, string value) {
                checkOwnerNotBusy();
                base.Add(name, value);
            }

            public override void Clear() {
                checkOwnerNotBusy();
                base.Clear();
            }

            public override void Remove(string name) {
                checkOwnerNotBusy();
                base.Remove(name);
            }

            public override void Set(string name, string value) {
                checkOwnerNotBusy();
                base.Set(name, value);
            }
        }

        /// <summary>
        /// Gathers update logs for one application from the machine install folder first and then
        /// the per-user folder. Matching is by file name, ignoring case, so when both folders hold
        /// the same log the machine copy wins. The result is newest first and read-only.
        /// </summary>
        public static IList<LoggedUpdate> GetUpdateHistory(Guid applicationId) {
            // Key to the dictionary is the file name without the extension
            Dictionary<string, LoggedUpdate> loggedUpdatesDictionary = new Dictionary<string, LoggedUpdate>(StringComparer.OrdinalIgnoreCase);

            string userUpdatesFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LannoRex\\Updates");
            string controllerDownloadPath = getControllerDownloadPath(applicationId);
            if (!string.IsNullOrEmpty(controllerDownloadPath)) {
                addLoggedUpdates(loggedUpdatesDictionary, controllerDownloadPath, applicationId);
            }
            addLoggedUpdates(loggedUpdatesDictionary, userUpdatesFolder, applicationId);

            // Convert to a sorted array
            LoggedUpdate[] loggedUpdatesArray = new LoggedUpdate[loggedUpdatesDictionary.Count];

            int i = 0;
            foreach (LoggedUpdate loggedUpdate in loggedUpdatesDictionary.Values) {
                loggedUpdatesArray[i++] = loggedUpdate;
            }
            // The negated comparison sorts by StartTime in descending order, putting the most
            // recent update first.
            Array.Sort(loggedUpdatesArray, (a, b) => { return -a.StartTime.CompareTo(b.StartTime); });

            return new ReadOnlyCollection<LoggedUpdate>(loggedUpdatesArray);
        }

        /// <summary>
        /// Adds each parsable log in a folder that belongs to the application. If the folder cannot
        /// be listed (bad path, I/O or access error), it adds nothing. A file that fails to load is
        /// skipped without affecting the others.
        /// </summary>
        private static void addLoggedUpdates(Dictionary<string, LoggedUpdate> loggedUpdatesDictionary, string loggedUpdatesFolder, Guid applicationId)
        {
            string[] allLogFiles = null;
            try {
                allLogFiles = Directory.GetFiles(loggedUpdatesFolder, "*.log.xml");
            }
            catch (ArgumentException) { }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }

            if (allLogFiles == null)
                return;

            foreach (string loggedUpdateFilePath in allLogFiles) {
                // Calling GetFileNameWithoutExtension twice strips ".xml" and then ".log", leaving
                // the 44-character stem that is used as the dictionary key.
                string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(loggedUpdateFilePath));
                // The name must be exactly 44 characters, and the last 16 of them (positions 28 to
                // 43) must all be digits. A key already present came from an earlier folder and is
                // kept.
                if (fileNameWithoutExtension.Length == 44 &&
                    !loggedUpdatesDictionary.ContainsKey(fileNameWithoutExtension)) {
                    bool hasDigitTimestamp = true;
                    for (int i = 28; i < 44; i++) {
                        if (fileNameWithoutExtension[i] < '0' || fileNameWithoutExtension[i] > '9') {
                            hasDigitTimestamp = false;
                            break;
                        }
                    }

                    if (hasDigitTimestamp) {
                        DateTime updateTime;
                        // The 16 digits read as four for the year, then two each for month, day,
                        // hour, minute and second, and a final two for hundredths of a second.
                        // They are taken as local time.
                        if (DateTime.TryParseExact(
                            fileNameWithoutExtension.Substring(28), "yyyyMMddHHmmssFF",
                            CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out updateTime)) {
                            try {
                                LoggedUpdate loggedUpdate = new LoggedUpdate(loggedUpdateFilePath, updateTime);
                                // Logs written for other application IDs are read but dropped;
                                // only a matching ApplicationId enters the dictionary.
                                if (loggedUpdate.ApplicationId == applicationId) {
                                    loggedUpdatesDictionary.Add(fileNameWithoutExtension, loggedUpdate);
                                }
                            }
                            catch (IOException) { }
                            catch (ArgumentException) { }
                            catch (NotSupportedException) { }
                            catch (UnauthorizedAccessException) { }
                            catch (SecurityException) { }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the InstallPath string stored under the application's machine key. If the key or
        /// value is missing or empty, or access fails with a security, I/O or permission error, it
        /// returns null.
        /// </summary>
        private static string getControllerDownloadPath(Guid applicationId) {
            try {
                using (RegistryKey applicationKey = Registry.LocalMachine.OpenSubKey(
                    string.Format(CultureInfo.InvariantCulture, registryLannoRexAppInstallPath,
                    applicationId), false)) {
                    if (applicationKey != null) {
                        string appInstallPath = applicationKey.GetValue(registryLannoRexAppInstallKey, null) as string;
                        if (!string.IsNullOrEmpty(appInstallPath)) {
                            return appInstallPath;
                        }
                    }
                }
            }
            catch (SecurityException) { }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }

            return null;
        }

        public UpdateController() : this(null) { }

        /// <summary>
        /// The container is optional; when it is given, the component is added so the container
        /// disposes it. The rollout bucket is drawn using the default 24 hours, and
        /// componentOperation captures the current synchronization context.
        /// </summary>
        public UpdateController(IContainer container) {
            components = new Container();
            MachineIdentity.GetMachineId();

            if (container != null) {
                container.Add(this);
            }

            autoDetectProxy = true;
            keepWebConnectionsAlive = true;
            Random rng = new Random();
            // Random.Next(n) returns a value in 0..n-1, so with 24 hours the bucket is 0 to 23.
            rolloutBucket = rng.Next(controlledRolloutHours);

            componentOperation = AsyncOperationManager.CreateOperation(this);
        }

        /// <summary>
        /// CancelAsync releases any worker blocked on waitEvent, and unregisterIpc removes this
        /// instance from the IPC hub. isDisposed is set in the finally block, so throwIfDisposed
        /// rejects later calls even if cleanup throws.
        /// </summary>
        protected override void Dispose(bool disposing) {
            try {
                if (savedEvents != null) {
                    savedEvents.Dispose();
                }

                if (routedEvents != null) routedEvents.Dispose();

                CancelAsync();
                unregisterIpc();
                if (disposing) {
                    if (components != null) {
                        components.Dispose();
                    }
                }
            }
            finally { isDisposed = true; base.Dispose(disposing); }
        }

        /// <summary>
        /// In auto mode this returns the process-wide default proxy, first giving it the default
        /// network credentials when addCredentialsToAutoDetectProxy is true; that assignment
        /// changes the shared WebRequest.DefaultWebProxy. In manual mode it returns null when no
        /// address is set, and otherwise webProxy, after attaching credentials built from the
        /// stored user name, password and domain unless UseDefaultCredentials is on.
        /// </summary>
        internal IWebProxy EffectiveProxy {
            get {
                if (autoDetectProxy) {
                    if (addCredentialsToAutoDetectProxy) WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                    return WebRequest.DefaultWebProxy;
                } else {
                    if (this.webProxy.Address != null && !string.IsNullOrEmpty(this.webProxy.Address.ToString())) {
                        if (this.webProxy.UseDefaultCredentials) return this.webProxy;
                        else {
                            NetworkCredential proxyCredentials = new NetworkCredential(proxyUserName, proxyPassword, proxyDomain);
                            this.webProxy.Credentials = proxyCredentials;
                        }
                    } else {
                        return null;
                    }
                }

                return this.webProxy;
            }
        }

        [
        LocalizedDescription("Description_AutoDetectProxy"),
        LocalizedCategory("Category_ProxySettings"),
        DefaultValue(true)
        ]
        public bool AutoDetectProxy {
            get {
                return autoDetectProxy;
            }
            // Like most setters here, it acts only on a real change and calls verifyNotBusy before
            // storing. A setting therefore cannot change under a running check or download, while
            // assigning the current value stays harmless even when busy.
            set {
                if (value != autoDetectProxy) {
                    verifyNotBusy();
                    autoDetectProxy = value;
                }
            }
        }

        [
        LocalizedDescription("Description_AddCredentialsToAutoDetectProxy"),
        LocalizedCategory("Category_ProxySettings"),
        DefaultValue(true)
        ]
        public bool AddCredentialsToAutoDetectProxy {
            get {
                return addCredentialsToAutoDetectProxy;
            }
            set {
                if (value != addCredentialsToAutoDetectProxy) {
                    verifyNotBusy();
                    addCredentialsToAutoDetectProxy = value;
                }
            }
        }

        [
        LocalizedDescription("Description_ProxyAddress"),
        LocalizedCategory("Category_ProxySettings"),
        DefaultValue(null)
        ]
        public Uri ProxyAddress {
            // In auto mode it asks the effective proxy which proxy it would use for
            // UpdateLocation. It returns null when the location is not an absolute URI or when
            // GetProxy hands back the same URI, meaning the request goes direct. In manual mode it
            // returns the configured address.
            get {
                if (autoDetectProxy) {
                    Uri updateServerAddress;
                    if (Uri.TryCreate(UpdateLocation, UriKind.Absolute, out updateServerAddress)) {
                        Uri proxyAddress = this.EffectiveProxy.GetProxy(updateServerAddress);
                        if (proxyAddress != updateServerAddress) {
                            return proxyAddress;
                        } else {
                            return null;
                        }
                    } else {
                        return null;
                    }
                } else {
                    return webProxy.Address;
                }
            }
            // Writes webProxy.Address even in auto mode; the value matters only once
            // AutoDetectProxy is false.
            set {
                if (value != webProxy.Address) {
                    verifyNotBusy();
                    webProxy.Address = value;
                }
            }
        }

        [
        LocalizedDescription("Description_BypassProxyOnLocal"),
        LocalizedCategory("Category_ProxySettings"),
        DefaultValue(false)
        ]
        public bool BypassProxyOnLocal {
            get {
                if (autoDetectProxy) return this.EffectiveProxy.IsBypassed(new Uri("http://localhost/"));
                else return webProxy.BypassProxyOnLocal;
            }
            set {
                if (value != webProxy.BypassProxyOnLocal) {
                    verifyNotBusy();
                    webProxy.BypassProxyOnLocal = value;
                }
            }
        }

        [
        LocalizedDescription("Description_ProxyUseDefaultCredentials"),
        LocalizedCategory("Category_ProxySettings"),
        DefaultValue(false)
        ]
        public bool ProxyUseDefaultCredentials {
            get {
                // Auto mode reports false here and empty strings for the proxy user name, password
                // and domain. The stored values are kept and apply again when auto mode is turned
                // off.
                if (autoDetectProxy) return false;
                else return webProxy.UseDefaultCredentials;
            }
            set {
                if (value != webProxy.UseDefaultCredentials) {
                    verifyNotBusy();
                    webProxy.UseDefaultCredentials = value;
                }
            }
        }

        /// <summary>
        /// Designer serialization looks up ShouldSerializeX and ResetX methods by name. This one
        /// saves the value only in manual mode and only when it differs from the default false.
        /// </summary>
        [Marker]
        private bool ShouldSerializeProxyUseDefaultCredentials() {
            return !autoDetectProxy && webProxy.UseDefaultCredentials;
        }

        [Marker]
        private void ResetProxyUseDefaultCredentials() {
            this.ProxyUseDefaultCredentials = false;
        }

        [
        LocalizedDescription("Description_ProxyUserName"),
        LocalizedCategory("Category_ProxySettings"),
        DefaultValue("")
        ]
        public string ProxyUserName {
            get {
                if (autoDetectProxy) return string.Empty;
                else return proxyUserName;
            }
            set {
                if (value != proxyUserName) {
                    verifyNotBusy();
                    // Null is stored as an empty string, so EffectiveProxy never builds a
                    // NetworkCredential from null parts.
                    if (value == null) value = string.Empty;
                    proxyUserName = value;
                }
            }
        }

        [
        LocalizedDescription("Description_ProxyPassword"),
        LocalizedCategory("Category_ProxySettings"),
        PasswordPropertyText(true),
        DefaultValue("")
        ]
        public string ProxyPassword {
            get {
                if (autoDetectProxy) return string.Empty;
                else return proxyPassword;
            }
            set {
                if (value != proxyPassword) {
                    verifyNotBusy();
                    if (value == null) value = string.Empty;
                    proxyPassword = value;
                }
            }
        }

        [
        LocalizedDescription("Description_ProxyDomain"),
        LocalizedCategory("Category_ProxySettings"),
        DefaultValue("")
        ]
        public string ProxyDomain {
            get {
                if (autoDetectProxy) return string.Empty;
                else return proxyDomain;
            }
            set {
                if (value != proxyDomain) {
                    verifyNotBusy();
                    if (value == null) value = string.Empty;
                    proxyDomain = value;
                }
            }
        }

        [
        LocalizedDescription("Description_PublicKeyToken"),
        LocalizedCategory("Category_ProjectSettings"),
        Editor(typeof(MultilineTextEditor), typeof(UITypeEditor)),
        DefaultValue("")
        ]
        public string PublicKeyToken {
            get {
                return publicKeyToken;
            }
            set {
                if (value != publicKeyToken) {
                    verifyNotBusy();
                    if (value == null) value = string.Empty;
                    publicKeyToken = value;
                    NotifyPropertyChanged("PublicKeyToken");
                }
            }
        }

        [
        LocalizedDescription("Description_ElevationType"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(typeof(UpdateElevationType), "None")
        ]
        public UpdateElevationType ElevationType {
            get {
                return elevationType;
            }
            set {
                // Rejects values outside None to LannoRexUpdateService by their numeric value.
                // Unlike most setters, there is no busy check before the change is stored and
                // announced.
                if (value < UpdateElevationType.None || value > UpdateElevationType.LannoRexUpdateService) {
                    throw new InvalidEnumArgumentException("value", (int)value, typeof(UpdateElevationType));
                }

                if (elevationType != value) {
                    elevationType = value;
                    NotifyPropertyChanged("ElevationType");
                }
            }
        }

        [
        LocalizedDescription("Description_ControlledRolloutEnabled"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(false)
        ]
        public bool ControlledRolloutEnabled {
            get {
                return controlledRolloutEnabled;
            }
            set {
                if (controlledRolloutEnabled != value) {
                    verifyNotBusy();
                    controlledRolloutEnabled = value;
                    NotifyPropertyChanged("ControlledRolloutEnabled");
                }
            }
        }

        [
        LocalizedDescription("Description_ControlledRolloutHours"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(typeof(int), "24")
        ]
        public int ControlledRolloutHours {
            get {
                return controlledRolloutHours;
            }
            // The busy check runs on any changed value, but zero or negative hours are then
            // ignored silently. A valid new count redraws the bucket within it; for example, 48
            // gives a bucket from 0 to 47.
            set {
                if (controlledRolloutHours != value) {
                    verifyNotBusy();
                    if (value != controlledRolloutHours && value > 0) {
                        controlledRolloutHours = value;
                        Random rng = new Random();
                        rolloutBucket = rng.Next(controlledRolloutHours);
                        NotifyPropertyChanged("ControlledRolloutHours");
                    }
                }
            }
        }

        [
        LocalizedDescription("Description_PreferredDownloadPath"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(typeof(string), "")
        ]
        public string PreferredDownloadPath {
            get {
                return preferredDownloadPath;
            }
            set {
                // The folder becomes each downloader's TempDirectory, and findDownloadedUpdate
                // uses it to predict where an earlier download would be.
                if (value != preferredDownloadPath) {
                    verifyNotBusy();
                    preferredDownloadPath = value;
                    NotifyPropertyChanged("PreferredDownloadPath");
                }
            }
        }

        /// <summary>
        /// Exposes the bucket for RefreshUpdates calls made elsewhere; it cannot be set from
        /// outside.
        /// </summary>
        internal int RolloutBucket {
            get {
                return rolloutBucket;
            }
        }

        [
        Browsable(false),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        LocalizedCategory("Category_UpdateSettings"),
        LocalizedDescription("Description_CustomHttpHeaders"),
        ]
        public WebHeaderCollection CustomHttpHeaders {
            // Created on first access as a busy-guarded collection. The internal CustomHeaders
            // returns the raw field, which stays null until this getter has been read once.
            get {
                if (customHttpHeaders == null) {
                    customHttpHeaders = new BusyGuardedHeaderCollection(this);
                }
                return customHttpHeaders;
            }
        }

        internal WebHeaderCollection CustomHeaders {
            get {
                return customHttpHeaders;
            }
        }

        [
        Browsable(false),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        ]
        public bool WebRequestKeepAlive {
            get {
                return keepWebConnectionsAlive;
            }
            set {
                if (value != keepWebConnectionsAlive) {
                    verifyNotBusy();
                    keepWebConnectionsAlive = value;
                }
            }
        }

        [
        LocalizedDescription("Description_ApplicationId"),
        LocalizedCategory("Category_ProjectSettings"),
        DefaultValue(typeof(Guid), "00000000-0000-0000-0000-000000000000")
        ]
        public Guid ApplicationId {
            get {
                return applicationId;
            }
            // IPC registration is keyed by application ID, so the old ID is unregistered before
            // the change and the new one registered afterwards. First-run detection reads the
            // registry under the new ID and is skipped in the designer.
            set {
                if (applicationId != value) {
                    verifyNotBusy();
                    unregisterIpc();
                    applicationId = value;
                    registerIpc();
                    if (!DesignModeDetector.IsDesignMode(this)) {
                        detectFirstRun();
                    }
                    NotifyPropertyChanged("ApplicationId");
                }
            }
        }

        [
        LocalizedDescription("Description_DisableControllerIpc"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(false)
        ]
        public bool DisableControllerIpc {
            get {
                return this.disableControllerIpc;
            }
            set {
                // Registers or unregisters right away to match the new setting; IsIpcEnabled also
                // takes design mode and disposal into account.
                if (disableControllerIpc != value) {
                    verifyNotBusy();
                    this.disableControllerIpc = value;
                    if (IsIpcEnabled) {
                        registerIpc();
                    } else {
                        unregisterIpc();
                    }

                    NotifyPropertyChanged("DisableControllerIpc");
                }
            }
        }

        /// <summary>
        /// IPC is off when explicitly disabled, in the designer, or after disposal; registerIpc and
        /// requestShutdownOfInstances both consult this value.
        /// </summary>
        internal bool IsIpcEnabled {
            get {
                if (DisableControllerIpc || DesignModeDetector.IsDesignMode(this)) {
                    return false;
                }

                return !isDisposed;
            }
        }

        [
        Browsable(false),
        DefaultValue(""),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
        ]
        public string CustomIpcData {
            get {
                return customIpcData;
            }
            set {
                if (customIpcData != value) {
                    verifyNotBusy();
                    customIpcData = value;
                }
            }
        }

        [
        LocalizedDescription("Description_UpdateLocation"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue("")
        ]
        public string UpdateLocation {
            get {
                return updateLocation;
            }
            // EnableOfflineUpdates temporarily writes the backing field directly, bypassing this
            // setter, to point at the cache folder.
            set {
                if (value != updateLocation) {
                    verifyNotBusy();
                    if (value == null) value = string.Empty;
                    updateLocation = value;
                    NotifyPropertyChanged("UpdateLocation");
                }
            }
        }

        [
        LocalizedDescription("Description_UpdateLocationUserName"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(""),
        RefreshProperties(RefreshProperties.All)
        ]
        public string UpdateLocationUserName {
            get {
                return updateLocationUserName;
            }
            // Any non-empty explicit credential turns UseDefaultCredentialsOverHttp off, keeping
            // explicit and default credentials mutually exclusive. An empty value leaves the flag
            // alone, so clearing a field cannot switch it back.
            set {
                if (value != updateLocationUserName) {
                    verifyNotBusy();
                    if (value == null) value = string.Empty;
                    updateLocationUserName = value;
                    if (!string.IsNullOrEmpty(value))
                        UseDefaultCredentialsOverHttp = false;
                    NotifyPropertyChanged("UpdateLocationUserName");
                }
            }
        }

        [
        LocalizedDescription("Description_UpdateLocationPassword"),
        LocalizedCategory("Category_UpdateSettings"),
        PasswordPropertyText(true),
        DefaultValue(""),
        RefreshProperties(RefreshProperties.All)
        ]
        public string UpdateLocationPassword {
            get {
                return updateLocationPassword;
            }
            set {
                if (value != updateLocationPassword) {
                    verifyNotBusy();
                    if (value == null) value = string.Empty;
                    updateLocationPassword = value;
                    if (!string.IsNullOrEmpty(value))
                        UseDefaultCredentialsOverHttp = false;
                    NotifyPropertyChanged("UpdateLocationPassword");
                }
            }
        }

        [
        LocalizedDescription("Description_UpdateLocationDomain"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(""),
        RefreshProperties(RefreshProperties.All)
        ]
        public string UpdateLocationDomain {
            get {
                return updateLocationDomain;
            }
            set {
                if (value != updateLocationDomain) {
                    verifyNotBusy();
                    if (value == null) value = string.Empty;
                    updateLocationDomain = value;
                    if (!string.IsNullOrEmpty(value))
                        UseDefaultCredentialsOverHttp = false;
                    NotifyPropertyChanged("UpdateLocationDomain");
                }
            }
        }

        [
        LocalizedDescription("Description_UseDefaultCredentialsOverHttp"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(false),
        RefreshProperties(RefreshProperties.All)
        ]
        public bool UseDefaultCredentialsOverHttp {
            get {
                return useDefaultCredentialsOverHttp;
            }
            set {
                if (value != useDefaultCredentialsOverHttp) {
                    verifyNotBusy();
                    useDefaultCredentialsOverHttp = value;
                    // The three fields are cleared through their properties, so each raises its
                    // own change notification. Because the values are empty, none of them sets the
                    // default-credentials flag back to false.
                    if (value == true) {
                        // use default credentials instead of a supplied user name, password, and domain
                        UpdateLocationUserName = UpdateLocationPassword =
                            UpdateLocationDomain = string.Empty;
                    }
                    NotifyPropertyChanged("UseDefaultCredentialsOverHttp");
                }
            }
        }

        [
        LocalizedDescription("Description_UseHostAssemblyVersion"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue(false)
        ]
        public bool UseHostAssemblyVersion {
            get {
                return useHostAssemblyVersion;
            }
            set {
                if (useHostAssemblyVersion != value) {
                    verifyNotBusy();
                    Version oldVersion = this.Version;

                    useHostAssemblyVersion = value;
                    if (oldVersion != this.Version) {
                        if (catalog != null)
                            catalog.RefreshUpdates(Version, EnableTestUpdates, ControlledRolloutEnabled, ControlledRolloutHours, RolloutBucket);
                        ChainedUpdates = null;
                        if (currentUpdate != null) {
                            currentUpdate = null;
                            RaiseCurrentUpdateChanged(EventArgs.Empty);
                        }
                        RaiseUpdatesChanged(EventArgs.Empty);
                    }
                    NotifyPropertyChanged("UseHostAssemblyVersion");
                }
            }
        }

        [
        LocalizedCategory("Category_UpdateSettings"),
        LocalizedDescription("Description_Version"),
        Editor(typeof(VersionEditor), typeof(UITypeEditor)),
        TypeConverter(typeof(VersionTypeConverter))
        ]
        public Version Version {
            get {
                if (useHostAssemblyVersion) {
                    if (!DesignModeDetector.IsDesignMode(this)) {
                        Assembly entryAssembly = Assembly.GetEntryAssembly();
                        if (entryAssembly != null) {
                            return entryAssembly.GetName().Version;
                        }
                    }
                    return new Version(0, 0, 0, 0);
                }
                return version;
            }
            // While host mode is on, the stored value changes but the effective Version does not,
            // so no refresh happens until host mode is turned off.
            set {
                if (value == null) throw new ArgumentNullException("value");

                if (value != version) {
                    verifyNotBusy();
                    Version oldVersion = this.Version;

                    version = value;
                    if (oldVersion != this.Version) {
                        if (catalog != null)
                            catalog.RefreshUpdates(Version, EnableTestUpdates, ControlledRolloutEnabled, ControlledRolloutHours, RolloutBucket);
                        ChainedUpdates = null;
                        if (currentUpdate != null) {
                            currentUpdate = null;
                            RaiseCurrentUpdateChanged(EventArgs.Empty);
                        }
                        RaiseUpdatesChanged(EventArgs.Empty);
                    }
                    NotifyPropertyChanged("Version");
                }
            }
        }

        [Marker]
        private bool ShouldSerializeVersion() {
            return useHostAssemblyVersion == false && version != new Version(1, 0, 0, 0);
        }

        [Marker]
        private void ResetVersion() {
            Version oldVersion = this.Version;

            version = new Version(1, 0, 0, 0);
            if (oldVersion != this.Version) {
                if (catalog != null)
                    catalog.RefreshUpdates(Version, EnableTestUpdates, ControlledRolloutEnabled, ControlledRolloutHours, RolloutBucket);
                ChainedUpdates = null;
                if (currentUpdate != null) {
                    currentUpdate = null;
                    RaiseCurrentUpdateChanged(EventArgs.Empty);
                }
                RaiseUpdatesChanged(EventArgs.Empty);
            }
        }

        [
        LocalizedCategory("Category_UpdateSettings"),
        LocalizedDescription("Description_EnableAutoChaining"),
        DefaultValue(false)
        ]
        public bool EnableAutoChaining {
            get {
                return enableAutoChaining;
            }
            // Turning chaining on or off discards the chain and the current selection, because
            // each mode stores its result differently (a chain versus a single update). The
            // catalog is re-filtered for the current settings.
            set {
                if (value != enableAutoChaining) {
                    verifyNotBusy();
                    enableAutoChaining = value;
                    if (catalog != null)
                        catalog.RefreshUpdates(Version, EnableTestUpdates, ControlledRolloutEnabled, ControlledRolloutHours, RolloutBucket);
                    ChainedUpdates = null;
                    if (currentUpdate != null) {
                        currentUpdate = null;
                        RaiseCurrentUpdateChanged(EventArgs.Empty);
                    }
                    NotifyPropertyChanged("EnableAutoChaining");
                }
            }
        }

        [
        LocalizedCategory("Category_UpdateSettings"),
        LocalizedDescription("Description_EnableOfflineUpdates"),
        DefaultValue(false)
        ]
        public bool EnableOfflineUpdates {
            get {
                return enableOfflineUpdates;
            }
            // When turned on while idle, this runs a synchronous offline check against the local
            // cache folder if that folder holds a lannoRex.xml feed. Any error from that check is
            // swallowed, and the configured UpdateLocation is restored in the finally block. When
            // the controller is busy, only the flag is stored.
            set {
                if (value != enableOfflineUpdates) {
                    enableOfflineUpdates = value;

                    if (!IsBusy && enableOfflineUpdates) {
                        string savedUpdateLocation = updateLocation;
                        try {
                            try {
                                updateLocation = UpdateCatalogLoader.GetCacheDirectory(this);
                                if (File.Exists(Path.Combine(updateLocation, "lannorex.xml"))) {
                                    // offlineCheck lets a restricted catalog through, and
                                    // requireDownloaded drops any selection whose package is not
                                    // already present locally.
                                    CheckForUpdateCore(true, true);
                                }
                            } catch (Exception) { }
                        } finally {
                            updateLocation = savedUpdateLocation;
                        }
                    }
                    NotifyPropertyChanged("EnableOfflineUpdates");
                }
            }
        }

        [
        LocalizedCategory("Category_UpdateSettings"),
        LocalizedDescription("Description_AutoCopyCommandLine"),
        DefaultValue(false)
        ]
        public bool AutoCopyCommandLine {
            get {
                return autoCopyCommandLine;
            }
            set {
                if (value != autoCopyCommandLine) {
                    autoCopyCommandLine = value;
                }
            }
        }

        [
        LocalizedCategory("Category_UpdateSettings"),
        LocalizedDescription("Description_EnableTestUpdates"),
        DefaultValue(false)
        ]
        public bool EnableTestUpdates {
            get {
                return enableTestUpdates;
            }
            // The busy check comes before the comparison, so even assigning the current value
            // throws while an operation is running.
            set {
                verifyNotBusy();
                if (value != enableTestUpdates) {
                    enableTestUpdates = value;
                    if (catalog != null)
                        catalog.RefreshUpdates(Version, EnableTestUpdates, ControlledRolloutEnabled, ControlledRolloutHours, RolloutBucket);
                    ChainedUpdates = null;
                    if (currentUpdate != null) {
                        currentUpdate = null;
                        RaiseCurrentUpdateChanged(EventArgs.Empty);
                    }
                    NotifyPropertyChanged("EnableTestUpdates");
                }
            }
        }

        [
        Browsable(false),
        ]
        public bool DisableLannoRexServerChecks {
            get {
                return disableLannoRexServerChecks;
            }
            set {
                disableLannoRexServerChecks = value;
            }
        }

        [
        Browsable(false),
        ]
        public string HostAssemblyLocation {
            get {
                if (string.IsNullOrEmpty(overrideAssemblyLocation)) {
                    return retrieveHostAssemblyLocation();
                }
                return overrideAssemblyLocation;
            }
        }

        [
        Browsable(false),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        ]
        public UpdateInformation CurrentUpdate {
            get {
                return this.currentUpdate;
            }
            // Refused while chaining is enabled. A non-null value must be the same object as one
            // in catalog.ApplicableUpdates, or ArgumentException is thrown and the selection stays
            // as it was. Null clears the selection, and CurrentUpdateChanged is raised only when
            // the reference actually changes.
            set {
                verifyNotBusy();
                if (this.enableAutoChaining) throw new InvalidOperationException(Properties.Resources.UpdateInformation_CannotSetCurrentUpdateWhenChainingIsEnabled);

                UpdateInformation oldCurrentUpdate = this.currentUpdate;
                if (value == null) {
                    this.currentUpdate = null;
                } else if (!ReferenceEquals(value, this.currentUpdate)) {
                    bool pickedValidUpdate = false;
                    if (catalog != null && catalog.ApplicableUpdates != null) {
                        foreach (UpdateInformation candidateUpdate in catalog.ApplicableUpdates) {
                            if (ReferenceEquals(candidateUpdate, value)) {
                                this.currentUpdate = value;

                                // An accepted update that is not yet marked downloaded is matched
                                // against a file from an earlier download in the temp folder.
                                if (this.currentUpdate != null && !this.currentUpdate.IsDownloaded) {
                                    findDownloadedUpdate(this.currentUpdate);
                                }

                                pickedValidUpdate = true;
                                break;
                            }
                        }
                    }
                    if (!pickedValidUpdate) throw new ArgumentException(Properties.Resources.UpdateInformation_PickedUpdateNotValid);
                }

                if (!ReferenceEquals(this.CurrentUpdate, oldCurrentUpdate))
                    RaiseCurrentUpdateChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The private setter raises a "Chain" property notification whenever the list reference
        /// changes, including when it changes to null.
        /// </summary>
        internal List<UpdateInformation> ChainedUpdates {
            get {
                return chain;
            }
            private set {
                if (!ReferenceEquals(value, chain)) {
                    chain = value;
                    NotifyPropertyChanged("Chain");
                }
            }
        }

        [
        Browsable(false),
        ]
        public AvailableUpdateCollection AvailableUpdates {
            // Returns null while chaining is on, because the selection is then the chain rather
            // than a pick from VisibleUpdates. AllUpdates returns ApplicableUpdates in both modes.
            get {
                if (enableAutoChaining) return null;

                if (catalog != null) {
                    return catalog.VisibleUpdates;
                }
                return null;
            }
        }

        [
        Browsable(false),
        ]
        public AvailableUpdateCollection AllUpdates {
            get {
                if (catalog != null) {
                    return catalog.ApplicableUpdates;
                }
                return null;
            }
        }

        [
        Browsable(false),
        ]
        public string NoUpdateDisplayText {
            get {
                if (catalog != null) {
                    return catalog.NoUpdateText;
                }
                return null;
            }
        }

        [
        Browsable(false),
        ]
        public string NoUpdateDisplayHtml {
            get {
                if (catalog != null) {
                    return catalog.DisplaySummary;
                }
                return null;
            }
        }

        [
        Browsable(false),
        ]
        public bool IsBusy {
            // True only between beginAsyncOperation and resetAsyncOperation. The synchronous
            // CheckForUpdate and DownloadUpdate do not set it.
            get {
                return asyncOperation != null;
            }
        }

        internal DisplayStyle ControllerState {
            get {
                return controllerState;
            }
            private set {
                if (value != controllerState) {
                    controllerState = value;
                    RaiseStateChanged(EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Target for the public completion and progress subscriptions: savedEvents while a dialog
        /// section is active, otherwise Events.
        /// </summary>
        private EventHandlerList activeEventHandlers {
            get {
                if (savedEvents != null) return savedEvents;

                return Events;
            }
        }

        [
        Browsable(false),
        ]
        public string ClientId {
            // Built once from a format string in the resource table, the machine ID, and the
            // encoded directory of the host assembly. The directory comes from the override
            // location, else the entry assembly, else this assembly, and the result is cached
            // until OverrideAssemblyLocation empties it.
            get {
                if (string.IsNullOrEmpty(clientId)) {
                    if (!string.IsNullOrEmpty(overrideAssemblyLocation)) {
                        clientId = string.Format(ResourceStrings.GetString("", 61141),
                            MachineIdentity.GetMachineId(), new VolumeCodeEncoder().EncodeText(
                            Path.GetDirectoryName(overrideAssemblyLocation)));
                    } else if (Assembly.GetEntryAssembly() != null) {
                        clientId = string.Format(ResourceStrings.GetString("", 61141),
                            MachineIdentity.GetMachineId(), new VolumeCodeEncoder().EncodeText(
                            Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)));
                    } else {
                        clientId = string.Format(ResourceStrings.GetString("", 61141),
                            MachineIdentity.GetMachineId(), new VolumeCodeEncoder().EncodeText(
                            Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)));
                    }
                }

                return clientId;
            }
        }

        [
        Browsable(false),
        ]
        internal string ClientIdentifier {
            // Same directory precedence as ClientId, but combined with the volume code under
            // another format. Once computed, the value is kept for the lifetime of the instance.
            get {
                if (string.IsNullOrEmpty(internalClientId)) {
                    if (!string.IsNullOrEmpty(overrideAssemblyLocation)) {
                        internalClientId = string.Format(ResourceStrings.GetString("", 57929),
                            new VolumeCodeEncoder().GetVolumeCode(), new VolumeCodeEncoder().EncodeText(
                            Path.GetDirectoryName(overrideAssemblyLocation)));
                    } else if (Assembly.GetEntryAssembly() != null) {
                        internalClientId = string.Format(ResourceStrings.GetString("", 57929),
                            new VolumeCodeEncoder().GetVolumeCode(), new VolumeCodeEncoder().EncodeText(
                            Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)));
                    } else {
                        internalClientId = string.Format(ResourceStrings.GetString("", 57929),
                            new VolumeCodeEncoder().GetVolumeCode(), new VolumeCodeEncoder().EncodeText(
                            Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)));
                    }
                }

                return internalClientId;
            }
        }

        [LocalizedDescription("Description_ClientAccessKey"),
        LocalizedCategory("Category_UpdateSettings"),
        DefaultValue("")]
        public string ClientAccessKey {
            get {
                return clientAccessKey;
            }
            // Null is stored as an empty string. Unlike most setters, this one has no busy check
            // and raises no property change.
            set {
                if (value == null)
                    value = string.Empty;
                clientAccessKey = value;
            }
        }

        internal bool IsDisposed {
            get {
                return isDisposed;
            }
        }

        /// <summary>
        /// Set by detectFirstRun when ApplicationId is assigned outside the designer; it stays
        /// false until that happens.
        /// </summary>
        public bool IsFirstRun {
            get {
                return firstRunAfterUpdate;
            }
        }

        internal ApplyUpdateOptions ApplyOptions {
            get {
                return currentApplyOptions;
            }
        }

        /// <summary>
        /// Overloads fill in defaults: no owner window, ShowExceptionMessage, no apply options and
        /// no shared properties.
        /// </summary>
        public void UpdateInteractive() {
            UpdateInteractive((IWin32Window)null);
        }

        public void UpdateInteractive(ErrorDisplayLevel errorDisplayLevel) {
            UpdateInteractive(null, errorDisplayLevel);
        }

        public void UpdateInteractive(IWin32Window dialogOwner) {
            UpdateInteractive(dialogOwner, ErrorDisplayLevel.ShowExceptionMessage);
        }

        public void UpdateInteractive(ApplyUpdateOptions options) {
            UpdateInteractive(null, ErrorDisplayLevel.ShowExceptionMessage, options);
        }

        public void UpdateInteractive(IWin32Window dialogOwner, ErrorDisplayLevel errorDisplayLevel) {
            UpdateInteractive(dialogOwner, errorDisplayLevel, ApplyUpdateOptions.None);
        }

        public void UpdateInteractive(IWin32Window dialogOwner, ErrorDisplayLevel errorDisplayLevel, ApplyUpdateOptions options) {
            UpdateInteractive(dialogOwner, errorDisplayLevel, options, null);
        }

        /// <summary>
        /// Runs the three stages in order — check dialog, download dialog, apply — and stops as
        /// soon as a dialog does not return OK. Validation, update and shutdown exceptions from
        /// apply are shown in an error dialog, while other exceptions propagate to the caller.
        /// </summary>
        public void UpdateInteractive(IWin32Window dialogOwner, ErrorDisplayLevel errorDisplayLevel, ApplyUpdateOptions options, IDictionary initialSharedProperties) {
            throwIfDisposed();
            // Both ends are checked by numeric value, so HideAllDetails must remain the highest
            // member of ErrorDisplayLevel.
            if (errorDisplayLevel < 0 || errorDisplayLevel > ErrorDisplayLevel.HideAllDetails) {
                throw new InvalidEnumArgumentException("errorDisplayLevel", (int)errorDisplayLevel, typeof(ErrorDisplayLevel));
            }
            if (asyncOperation != null) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterIsBusy);
            } else {
                // Options are validated before any dialog opens, so an invalid combination fails
                // before the user sees anything.
                validateApplyOptions(ref options);
                if (checkForUpdate(dialogOwner, errorDisplayLevel, true) == DialogResult.OK) {
                    if (ShowDownloadUpdateDialog(dialogOwner, errorDisplayLevel) == DialogResult.OK) {
                        string message = null;
                        Exception ex = null;
                        try {
                            // A false return means a handler or another instance cancelled the
                            // update. It is reported with HideAllDetails because the placeholder
                            // InvalidOperationException carries no useful detail.
                            if (!ApplyUpdateCore(options, initialSharedProperties, true)) {
                                message = Properties.Resources.InstanceShutdown_DidNotShutdown;
                                ex = new InvalidOperationException();
                                errorDisplayLevel = ErrorDisplayLevel.HideAllDetails;
                            }
                        } catch (ValidationException validationException) {
                            ex = validationException;
                            message = Properties.Resources.ValidationException_ValidationErrors;
                        } catch (UpdateException updateException) {
                            ex = updateException;
                            message = Properties.Resources.UpdateException_UpdateError;
                        } catch (InstanceShutdownException instanceShutdownException) {
                            ex = instanceShutdownException;
                            message = Properties.Resources.InstanceShutdownException_ShutdownFailed;
                        }

                        if (ex != null) {
                            using (ErrorDialog errorDialog = new ErrorDialog(message, ex, errorDisplayLevel)) {
                                prepareDialogBoxOwner(errorDialog, dialogOwner);
                                errorDialog.ShowDialog(dialogOwner);
                            }
                        }
                    }
                }
            }
        }

        public DialogResult ShowCheckForUpdateDialog() {
            return ShowCheckForUpdateDialog((IWin32Window)null);
        }

        public DialogResult ShowCheckForUpdateDialog(ErrorDisplayLevel errorDisplayLevel) {
            return ShowCheckForUpdateDialog(null, errorDisplayLevel);
        }

        public DialogResult ShowCheckForUpdateDialog(IWin32Window owner) {
            return ShowCheckForUpdateDialog(owner, ErrorDisplayLevel.ShowExceptionMessage);
        }

        public DialogResult ShowCheckForUpdateDialog(IWin32Window owner, ErrorDisplayLevel errorDisplayLevel) {
            return checkForUpdate(owner, errorDisplayLevel, false);
        }

        /// <summary>
        /// The caller's public completion handlers are parked while the dialog drives the
        /// controller itself, and the finally block restores them even if the dialog throws. Any
        /// result other than OK is reported as Cancel.
        /// </summary>
        private DialogResult checkForUpdate(IWin32Window owner, ErrorDisplayLevel errorDisplayLevel, bool interactive) {
            throwIfDisposed();
            if (errorDisplayLevel < 0 || errorDisplayLevel > ErrorDisplayLevel.HideAllDetails) {
                throw new InvalidEnumArgumentException("errorDisplayLevel", (int)errorDisplayLevel, typeof(ErrorDisplayLevel));
            }
            if (asyncOperation != null) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterIsBusy);
            }

            try {
                enterEventSection();
                using (UpdateDialog updateDialog = new UpdateDialog(this, errorDisplayLevel, interactive)) {
                    prepareDialogBoxOwner(updateDialog, owner);
                    if (updateDialog.ShowDialog(owner) == DialogResult.OK) {
                        return DialogResult.OK;
                    }

                    return DialogResult.Cancel;
                }
            } finally {
                leaveEventSection();
            }
        }

        public DialogResult ShowDownloadUpdateDialog() {
            return ShowDownloadUpdateDialog((IWin32Window)null);
        }

        public DialogResult ShowDownloadUpdateDialog(ErrorDisplayLevel errorDisplayLevel) {
            return ShowDownloadUpdateDialog(null, errorDisplayLevel);
        }

        public DialogResult ShowDownloadUpdateDialog(IWin32Window owner) {
            return ShowDownloadUpdateDialog(owner, ErrorDisplayLevel.ShowExceptionMessage);
        }

        /// <summary>
        /// Same event-section handling as the check dialog; the download form performs the download
        /// while the caller's handlers are parked.
        /// </summary>
        public DialogResult ShowDownloadUpdateDialog(IWin32Window owner, ErrorDisplayLevel errorDisplayLevel) {
            throwIfDisposed();
            if (errorDisplayLevel < 0 || errorDisplayLevel > ErrorDisplayLevel.HideAllDetails) {
                throw new InvalidEnumArgumentException("errorDisplayLevel", (int)errorDisplayLevel, typeof(ErrorDisplayLevel));
            }
            if (asyncOperation != null) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterIsBusy);
            }

            try {
                enterEventSection();
                using (UpdateDownloadForm downloadForm = new UpdateDownloadForm(this, errorDisplayLevel)) {
                    prepareDialogBoxOwner(downloadForm, owner);
                    if (downloadForm.ShowDialog(owner) == DialogResult.OK) {
                        return DialogResult.OK;
                    }

                    return DialogResult.Cancel;
                }
            } finally {
                leaveEventSection();
            }
        }

        /// <summary>
        /// Returns a copy of the chain when one exists, else a one-element array with the current
        /// update, else an empty array; it never returns null.
        /// </summary>
        public UpdateInformation[] GetUpdateChain() {
            if (chain != null) {
                UpdateInformation[] collectedUpdates = new UpdateInformation[chain.Count];
                for (int i = 0; i < collectedUpdates.Length; i++) {
                    collectedUpdates[i] = chain[i];
                }
                return collectedUpdates;
            }

            if (CurrentUpdate != null) return new UpdateInformation[] { CurrentUpdate };

            return new UpdateInformation[0];
        }

        public bool CheckForUpdate() {
            return CheckForUpdateCore(false, false);
        }

        /// <summary>
        /// Runs the whole check on the calling thread without claiming asyncOperation. The finally
        /// block resets the state, raises CurrentUpdateChanged if the selection reference moved,
        /// and raises the internal check notifier (not the public completed event) with the
        /// exception and result; the exception is then rethrown.
        /// </summary>
        internal bool CheckForUpdateCore(bool offlineCheck, bool requireDownloaded) {
            throwIfDisposed();
            if (asyncOperation != null) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterIsBusy);
            }

            UpdateInformation oldCurrentUpdate = this.CurrentUpdate;

            Exception exception = null;
            bool hadUpdates = false;
            try {
                ControllerState = DisplayStyle.Checking;

                UpdateCheckRunner runner = new UpdateCheckRunner(this);
                runner.RunCheck();
                if (runner.checkException != null) {
                    // RunCheck captured the loader exception instead of throwing; it is rethrown
                    // here so the catch block records it for the notifier.
                    throw runner.checkException;
                }

                Exception cacheException = null;
                hadUpdates = cacheUpdateInfo(runner.checkResult, offlineCheck, requireDownloaded, ref cacheException);
                if (cacheException != null) {
                    throw cacheException;
                }
                return hadUpdates;
            } catch (Exception e) {
                exception = e;
                throw;
            } finally {
                ControllerState = DisplayStyle.None;
                if (!ReferenceEquals(this.CurrentUpdate, oldCurrentUpdate)) RaiseCurrentUpdateChanged(EventArgs.Empty);
                RaiseCheckCompleted(new CheckForUpdateCompletedEventArgs(exception, false, null, hadUpdates));
            }
        }

        public void CheckForUpdateAsync() {
            BeginCheckForUpdate(false);
        }

        /// <summary>
        /// Turns the event-based check into a Task. The handler is subscribed before the check
        /// starts so completion cannot be missed, and it unsubscribes itself in its finally block
        /// so it fires at most once. Error takes precedence over Cancelled, and the Result is used
        /// only when neither is set.
        /// </summary>
        public Task<bool> CheckForUpdateTaskAsync() {
            TaskCompletionSource<bool> tcs = new TaskCompletionSource<bool>();
            CheckForUpdateCompletedEventHandler checkForUpdateCompleteEventHandler = null; // because the lambda needs to access this value before we can assign it
            checkForUpdateCompleteEventHandler = (sender, args) => {
                try {
                    if (args.Error != null) {
                        tcs.SetException(args.Error);
                        return;
                    } else if (args.Cancelled) {
                        tcs.SetCanceled();
                        return;
                    }
                    tcs.SetResult(args.Result);
                } finally {
                    this.CheckForUpdateCompleted -= checkForUpdateCompleteEventHandler;
                }
            };

            this.CheckForUpdateCompleted += checkForUpdateCompleteEventHandler;

            this.CheckForUpdateAsync();

            return tcs.Task;
        }

        public Task DownloadUpdateTaskAsync() {
            return this.DownloadUpdateTaskAsync((IProgress<DownloadUpdateTaskAsyncProgress>)null);
        }

        /// <summary>
        /// Turns the event-based download into a Task. Progress events are forwarded to the
        /// optional IProgress, and both handlers are removed when completion arrives. The task
        /// faults, is cancelled or completes according to the completion arguments.
        /// </summary>
        public Task DownloadUpdateTaskAsync(IProgress<DownloadUpdateTaskAsyncProgress> progress) {
            TaskCompletionSource tcs = new TaskCompletionSource();
            DownloadUpdateProgressChangedEventHandler downloadUpdateProgressChangedEventHandler = null;
            if (progress != null) {
                downloadUpdateProgressChangedEventHandler = (sender, args) => {
                    progress.Report(new DownloadUpdateTaskAsyncProgress() {
                        DownloadedBytes = args.DownloadedBytes,
                        TotalBytes = args.TotalBytes,
                        ProgressPercentage = args.ProgressPercentage
                    });
                };
            }

            AsyncCompletedEventHandler downloadAsyncCompleteEventHandler = null; // because the lambda needs to access this value before we can assign it
            downloadAsyncCompleteEventHandler = (sender, args) => {
                try {
                    if (args.Error != null) {
                        tcs.SetException(args.Error);
                        return;
                    } else if (args.Cancelled) {
                        tcs.SetCanceled();
                        return;
                    }
                    tcs.SetResult();
                } finally {
                    this.DownloadUpdateCompleted -= downloadAsyncCompleteEventHandler;
                    if (progress != null)
                        this.DownloadUpdateProgressChanged -= downloadUpdateProgressChangedEventHandler;
                }
            };

            this.DownloadUpdateProgressChanged += downloadUpdateProgressChangedEventHandler;
            this.DownloadUpdateCompleted += downloadAsyncCompleteEventHandler;
            this.DownloadUpdateAsync();

            return tcs.Task;
        }

        /// <summary>
        /// beginAsyncOperation throws if another operation is running, before the state changes.
        /// The check then runs on a thread-pool task and reports through the posted completion
        /// callback.
        /// </summary>
        internal void BeginCheckForUpdate(bool offlineCheck) {
            throwIfDisposed();
            beginAsyncOperation();
            ControllerState = DisplayStyle.Checking;

            CheckWorkerHandler checkWorker = new CheckWorkerHandler(checkForUpdateWorker);
            Task.Run(() => checkWorker(offlineCheck, false));
        }

        /// <summary>
        /// Needs a chain in chaining mode and a current update otherwise. The previous download
        /// paths are cleared first, so a failed download leaves the updates marked as not
        /// downloaded. The internal download notifier fires in the finally block on both success
        /// and failure.
        /// </summary>
        public void DownloadUpdate() {
            throwIfDisposed();
            if (asyncOperation != null) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterIsBusy);
            }

            if (this.enableAutoChaining) {
                if (chain == null) throw new InvalidOperationException(Properties.Resources.UpdateInformation_NoUpdate);
            } else {
                if (currentUpdate == null) {
                    throw new InvalidOperationException(Properties.Resources.UpdateInformation_NoUpdate);
                }
            }

            Exception ex = null;
            try {
                ControllerState = DisplayStyle.Downloading;

                // The chain is used whenever it exists; cacheUpdateInfo sets it to null when
                // chaining is off, so the branch follows the mode of the last check.
                if (chain != null) {
                    foreach (UpdateInformation update in chain) {
                        update.DownloadedFilePath = null;
                        update.DownloadSource = ItemKind.None;
                    }
                } else {
                    currentUpdate.DownloadedFilePath = null;
                    currentUpdate.DownloadSource = ItemKind.None;
                }

                UpdateDownloader2 downloader = createDownloader();
                downloader.TempDirectory = preferredDownloadPath;
                downloader.Download();

                // On success, each package is opened to record its kind and chaining override,
                // which runUpdate checks before launching the updater.
                if (downloader.Error == null) {
                    if (chain != null) {
                        foreach (UpdateInformation update in chain) {
                            readDownloadedPackageState(update.DownloadedFilePath, update);
                        }
                    } else {
                        readDownloadedPackageState(currentUpdate.DownloadedFilePath, currentUpdate);
                    }
                } else {
                    throw downloader.Error;
                }
            } catch (Exception e) {
                ex = e;
                throw;
            } finally {
                ControllerState = DisplayStyle.None;
                RaiseDownloadCompleted(new AsyncCompletedEventArgs(ex, false, null));
            }
        }

        /// <summary>
        /// The busy slot is claimed first and released again if there is nothing to download. In
        /// chaining mode currentUpdate holds the last chain element, so a non-empty chain also
        /// passes this check.
        /// </summary>
        public void DownloadUpdateAsync() {
            throwIfDisposed();
            beginAsyncOperation();
            if (currentUpdate == null) {
                resetAsyncOperation();
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_NoUpdate);
            }

            ControllerState = DisplayStyle.Downloading;

            ThreadStart nonDelegateThreadStart = new ThreadStart(downloadInternal);
            try {
                // downloadInternal catches its own failures and posts completion itself. The empty
                // continuation only observes faults from the task.
                Task.Run(new Action(() => nonDelegateThreadStart())).ContinueWith((t) => { } /* ignore async errors */);
            } catch (Exception) { }
        }

        /// <summary>
        /// The flag is set before the event is signalled, so a released worker sees it. The event
        /// is read into a local because the worker can null the field at any moment, and an event
        /// already disposed by the worker's using block is ignored.
        /// </summary>
        public void CancelAsync() {
            cancellationRequested = true;
            ManualResetEvent cachedEvent = this.waitEvent;
            if (cachedEvent != null) {
                try {
                    cachedEvent.Set();
                } catch (ObjectDisposedException) { }
            }
        }

        /// <summary>
        /// Runs the same checks as apply without launching anything. It throws when busy, when
        /// nothing is selected or when an update is not downloaded, and returns false when a
        /// signature fails to verify.
        /// </summary>
        public bool ValidateUpdate() {
            IList<UpdateInformation> updates;
            string publicKeyToken;
            Exception innerException;
            return updateFilesCheckValidity(out updates, out publicKeyToken, out innerException);
        }

        public bool SaveUpdatesToLocal(string path, bool createFolder) {
            bool hasDownloadedUpdates = false;
            if (!Directory.Exists(path)) {
                if (createFolder) Directory.CreateDirectory(path);
                else throw new DirectoryNotFoundException(ResourceStrings.GetString("", 62498));
            }

            if (ChainedUpdates != null && ChainedUpdates.Count > 0) {
                foreach (UpdateInformation chained in ChainedUpdates) {
                    if (chained.IsDownloaded) {
                        File.Copy(chained.DownloadedFilePath, Path.Combine(path,
                            string.Format(CultureInfo.InvariantCulture, "update_{0}.exe", chained.Version.ToString(4))), true);
                        hasDownloadedUpdates = true;
                    }
                }
            } else if (CurrentUpdate != null) {
                if (CurrentUpdate.IsDownloaded) {
                    File.Copy(CurrentUpdate.DownloadedFilePath, Path.Combine(path,
                        string.Format(CultureInfo.InvariantCulture, "update_{0}.exe", CurrentUpdate.Version.ToString(4))), true);
                    hasDownloadedUpdates = true;
                }
            }

            if (catalogLoader != null && hasDownloadedUpdates) {
                catalogLoader.SaveDocument(path);
            }

            return hasDownloadedUpdates;
        }

        public bool ApplyUpdate() {
            return ApplyUpdate(ApplyUpdateOptions.None);
        }

        public bool ApplyUpdate(ApplyUpdateOptions options) {
            return ApplyUpdate(options, null);
        }

        public bool ApplyUpdate(ApplyUpdateOptions options, IDictionary initialSharedProperties) {
            return ApplyUpdateCore(options, initialSharedProperties, false);
        }

        /// <summary>
        /// Verifies the selection, picks the elevation mode and hands off to runUpdate. The finally
        /// block resets the state and raises the install notifier when nothing started or when
        /// NoShutdown was requested; after a started update that shuts down, the state stays
        /// Applying because the process is expected to end.
        /// </summary>
        internal bool ApplyUpdateCore(ApplyUpdateOptions options, IDictionary initialSharedProperties, bool interactive) {
            throwIfDisposed();
            validateApplyOptions(ref options);

            Version currentVersion = this.Version;
            Exception exceptionThrownInUpdate = null;
            bool updateStarted = false;
            try {
                currentApplyOptions = options;
                ControllerState = DisplayStyle.Applying;

                Exception innerException;
                IList<UpdateInformation> updates;
                string publicKeyToken;
                if (!updateFilesCheckValidity(out updates, out publicKeyToken, out innerException)) {
                    if (innerException != null) {
                        throw new ValidationException(Properties.Resources.UpdateInformation_UpdaterCouldNotRun, innerException);
                    } else {
                        throw new ValidationException(Properties.Resources.UpdateInformation_UpdaterCouldNotRun);
                    }
                }

                // Updates apply in order, so only the first one needs to accept the running
                // version; each later one was chosen against its predecessor's version.
                if (!updates[0].AppliesToVersion(currentVersion)) {
                    throw new InvalidOperationException(Properties.Resources.UpdateInformation_ApplyingUpdateToAppWrongVersion);
                }

                // A per-update override on the first update wins over the ElevationType property.
                // addUpdates keeps every chain member on the same override, so the first one
                // stands for all of them.
                UpdateElevationType? overrideElevationType = updates[0].OverrideElevationType;

                updateStarted = runUpdate(this, ApplicationId, options, updates, currentVersion,
                    overrideElevationType.HasValue ?
                    overrideElevationType.GetValueOrDefault() : this.ElevationType,
                    this.AutoCopyCommandLine, retrieveHostAssemblyLocation(),
                    this.CustomIpcData, IsIpcEnabled, initialSharedProperties, interactive);

                return updateStarted;
            } catch (Exception e) {
                exceptionThrownInUpdate = e;
                throw;
            } finally {
                if (!updateStarted ||
                    (options & ApplyUpdateOptions.NoShutdown) == ApplyUpdateOptions.NoShutdown) {
                    ControllerState = DisplayStyle.None;
                    RaiseInstallCompleted(new CheckForUpdateCompletedEventArgs(exceptionThrownInUpdate, false, null, updateStarted));
                }
            }
        }

        /// <summary>
        /// Rejects packages that cannot be applied, lets running instances close or cancel, adjusts
        /// the options to the answer, writes the updater executable, and launches it directly or
        /// through the service. If the answer was CloseAndUpdate, it then ends this process.
        /// Returns false only when the update was cancelled.
        /// </summary>
        private static bool runUpdate(
            UpdateController controller, Guid applicationId, ApplyUpdateOptions options, IList<UpdateInformation> updates,
            Version currentVersion,
            UpdateElevationType elevationType, bool copyCommandLine, string exeImagePath, string customIpcData,
            bool ipcEnabled, IDictionary initialSharedProperties, bool interactive) {
            foreach (UpdateInformation oneUpdate in updates) {
                // A Restricted package is accepted only in interactive mode, without service
                // elevation, and with an explicit chaining override of true; each failure raises
                // its own UpdateException.
                if (oneUpdate.DownloadSource == ItemKind.Restricted) {
                    if (!interactive)
                        throw new UpdateException(string.Format(CultureInfo.CurrentCulture, Properties.Resources.UpdateInformation_ApplyingUpdateWithSignatureError, oneUpdate.Version));

                    if (elevationType == UpdateElevationType.LannoRexUpdateService)
                        throw new UpdateException(string.Format(CultureInfo.CurrentCulture, Properties.Resources.UpdateInformation_ApplyingUpdateWithSignatureErrorServiceElevation, oneUpdate.Version));

                    if (oneUpdate.AllowChainingOverride != true)
                        throw new UpdateException(string.Format(CultureInfo.CurrentCulture, Properties.Resources.UpdateInformation_ApplyingUpdateWithSignatureErrorNotNecessaryRevocation, oneUpdate.Version));
                }
            }

            foreach (UpdateInformation oneUpdate in updates) {
                if (oneUpdate.DownloadSource == ItemKind.Blocked) {
                    throw new InvalidOperationException(
                        "Cannot apply the update, because it unexpectedly changed after verification and elevation is not possible.");
                }
            }

            // shutdown is true unless NoShutdown is set. Cancellation by any instance returns
            // CancelUpdate, while time-outs and instances that keep running throw
            // InstanceShutdownException.
            UpdateStartingResponse response = waitForShutdownOfCurrentInstance(controller, applicationId, customIpcData,
                (options & ApplyUpdateOptions.NoShutdown) != ApplyUpdateOptions.NoShutdown, ipcEnabled);
            if (response == UpdateStartingResponse.CancelUpdate) {
                return false;
            }

            // If the application keeps running, the updater must not start it again, so NoRestart
            // is added.
            if (response == UpdateStartingResponse.UpdateWithoutClosing &&
                (options & ApplyUpdateOptions.NoRestart) != ApplyUpdateOptions.NoRestart) {
                options |= ApplyUpdateOptions.NoRestart;
            }

            bool shutdownClean = response == UpdateStartingResponse.CloseAndUpdate;

            // On a clean shutdown the updater is given this process ID to wait for, so this
            // process must not also block waiting for the updater; WaitForCompletion is removed.
            if (shutdownClean && (options & ApplyUpdateOptions.WaitForCompletion) == ApplyUpdateOptions.WaitForCompletion) {
                options &= ~ApplyUpdateOptions.WaitForCompletion;
            }

            // The folder comes from the machine install path or a versioned temp folder and is
            // created if missing; the updater executable is written inside it.
            string lannoRexDataPath = constructLocalLannoRexDataPath(updates[0].ApplicationId);
            if (!Directory.Exists(lannoRexDataPath)) {
                Directory.CreateDirectory(lannoRexDataPath);
            }
            lannoRexDataPath = Path.Combine(lannoRexDataPath, "LannoRexUpdater.exe");
            try {
                // The executable is rewritten only when it differs from the embedded copy. A
                // config file is written when either trace switch is set; otherwise a leftover
                // config is deleted, and errors during that deletion are ignored.
                saveEmbeddedResourceToExternalFile(lannoRexDataPath, ResourceStrings.GetString("", 60309));
                if (useLannoRexUpdaterTrace() || useLannoRexControllerTrace()) {
                    saveEmbeddedResourceToExternalFile(lannoRexDataPath + ".config", ResourceStrings.GetString("", 62830));
                } else {
                    string configFile = lannoRexDataPath + ".config";
                    if (File.Exists(configFile)) {
                        try {
                            internalDeleteFile(configFile);
                        } catch (IOException) {
                        } catch (SecurityException) {
                        } catch (UnauthorizedAccessException) { }
                    }
                }
            } catch (SecurityException se) {
                throw new UpdateException(Properties.Resources.UpdateInformation_UpdateFailedCouldntMakeUpdaterCopy, se);
            } catch (UnauthorizedAccessException uae) {
                throw new UpdateException(Properties.Resources.UpdateInformation_UpdateFailedCouldntMakeUpdaterCopy, uae);
            } catch (IOException ioe) {
                throw new UpdateException(Properties.Resources.UpdateInformation_UpdateFailedCouldntMakeUpdaterCopy, ioe);
            }

            string commandLine;
            if (copyCommandLine) {
                // The current arguments, without the program name, are re-quoted so the updater
                // can pass them on when it restarts the application.
                commandLine = quoteCommandLineArguments(getCommandLineArgumentsExceptProgram(Environment.CommandLine));
            } else {
                commandLine = string.Empty;
            }

            // Null when no shared properties were given; otherwise the serialized dictionary
            // encrypted with a key derived from the application ID and the update versions.
            byte[] encryptedSerializedData = buildSerializedDictionaryWithUpdateInformation(initialSharedProperties, updates, applicationId);

            if (isServiceElevation(elevationType)) {
                runUpdaterProcessThroughService(updates, lannoRexDataPath, options, commandLine,
                    shutdownClean, exeImagePath, applicationId, currentVersion, encryptedSerializedData);
            } else {
                runUpdaterProcess(updates, lannoRexDataPath, options, commandLine,
                    useUacElevation(elevationType),
                    shutdownClean, exeImagePath, applicationId, currentVersion, encryptedSerializedData);
            }

            foreach (UpdateInformation oneUpdate in updates)
                oneUpdate.CustomOptions = null;

            if (response == UpdateStartingResponse.CloseAndUpdate) {
                // Environment.Exit ends the process here, so the return below runs only when the
                // application keeps running.
                Environment.Exit(Environment.ExitCode);
            }

            return true;
        }

        /// <summary>
        /// The encryption key comes from constructServiceAccessKey, so the receiving side needs the
        /// same application ID and ordered version list to rebuild it.
        /// </summary>
        private static byte[] buildSerializedDictionaryWithUpdateInformation(
            IDictionary initialSharedProperties, IList<UpdateInformation> updates, Guid applicationId) {
            if (initialSharedProperties == null) {
                return null;
            }

            using (MemoryStream ms = new MemoryStream()) {
                BinaryFormatter bf = new BinaryFormatter();
                bf.Serialize(ms, initialSharedProperties);

                using (PasswordCipher encryptor = new PasswordCipher(constructServiceAccessKey(updates, applicationId))) {
                    return encryptor.EncryptBytes(ms.ToArray());
                }
            }
        }

        private static string constructServiceAccessKey(IList<UpdateInformation> updates, Guid applicationId) {
            StringBuilder serviceAccessKey = new StringBuilder();
            serviceAccessKey.Append(applicationId.ToString(null, CultureInfo.InvariantCulture));
            for (int i = 0; i < updates.Count; i++) {
                serviceAccessKey.Append(updates[i].Version);
            }
            return serviceAccessKey.ToString();
        }

        /// <summary>
        /// Under a machine key named in the resource table, the first value must be the integer 1
        /// and the second at least 1. A missing key, other value types and access errors all yield
        /// false.
        /// </summary>
        private static bool useLannoRexUpdaterTrace() {
            try {
                using (RegistryKey traceKey = Registry.LocalMachine.OpenSubKey(ResourceStrings.GetString("", 62440), false)) {
                    if (traceKey != null) {
                        object traceValue = traceKey.GetValue(ResourceStrings.GetString("", 60965));
                        if (traceValue is int && ((int)traceValue) == 1) {
                            traceValue = traceKey.GetValue(ResourceStrings.GetString("", 58492));
                            if (traceValue is int && ((int)traceValue) >= 1) {
                                return true;
                            }
                        }
                    }
                }
            } catch (SecurityException) {
            } catch (IOException) {
            } catch (UnauthorizedAccessException) { }

            return false;
        }

        /// <summary>
        /// Two machine keys are tried in order, and either one holding the integer 1 in the named
        /// value enables tracing. Access errors yield false.
        /// </summary>
        private static bool useLannoRexControllerTrace() {
            try {
                using (RegistryKey traceKey = Registry.LocalMachine.OpenSubKey(ResourceStrings.GetString("", 63123), false)) {
                    if (traceKey != null) {
                        object traceValue = traceKey.GetValue(ResourceStrings.GetString("", 62993));
                        if (traceValue is int && ((int)traceValue) == 1) {
                            return true;
                        }
                    }
                }

                using (RegistryKey alternateTraceKey = Registry.LocalMachine.OpenSubKey(ResourceStrings.GetString("", 62860), false)) {
                    if (alternateTraceKey != null) {
                        object traceValue = alternateTraceKey.GetValue(ResourceStrings.GetString("", 62993));
                        if (traceValue is int && ((int)traceValue) == 1) {
                            return true;
                        }
                    }
                }
            } catch (SecurityException) {
            } catch (IOException) {
            } catch (UnauthorizedAccessException) { }

            return false;
        }

        private static string constructLocalLannoRexDataPath(Guid applicationId) {
            string lannoRexDataPath;

            try {
                using (RegistryKey applicationKey = Registry.LocalMachine.OpenSubKey(
                    string.Format(CultureInfo.InvariantCulture, registryLannoRexAppInstallPath,
                    applicationId), false)) {
                    if (applicationKey != null) {
                        string appInstallPath = applicationKey.GetValue(registryLannoRexAppInstallKey, null) as string;
                        if (!string.IsNullOrEmpty(appInstallPath)) {
                            return appInstallPath;
                        }
                    }
                }
            } catch (SecurityException) {
            } catch (IOException) {
            } catch (UnauthorizedAccessException) { }

            lannoRexDataPath = Path.Combine(Path.GetTempPath(), "LannoRex");

            FileVersionInfo fileVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
            return Path.Combine(lannoRexDataPath,
                fileVersion.FileVersion.ToString());
        }

        /// <summary>
        /// Removes the program part of a raw command line and returns the rest trimmed at the
        /// start, or an empty string when there are no arguments. Both quoted and bare program
        /// names are handled.
        /// </summary>
        private static string getCommandLineArgumentsExceptProgram(string commandLineIncludingProgram) {
            if (string.IsNullOrEmpty(commandLineIncludingProgram)) return string.Empty;

            int indexOfArgsStart;
            if (commandLineIncludingProgram[0] == '"') {
                // With a quoted program, the search starts after the opening quote and looks for a
                // quote followed by whitespace or the end. For "C:\App\a.exe" -x the closing quote
                // is at index 13, the arguments start at 14, and the result is -x.
                Regex findRegex = new Regex(@"""(?:\s+|$)", RegexOptions.CultureInvariant);
                Match afterClosingQuote = findRegex.Match(commandLineIncludingProgram, 1);
                if (afterClosingQuote.Success) {
                    indexOfArgsStart = afterClosingQuote.Index + 1;
                } else {
                    indexOfArgsStart = -1;
                }
            } else {
                //  Space or TAB
                indexOfArgsStart = commandLineIncludingProgram.IndexOfAny(new char[] { ' ', '\t' });
            }

            // A start at the last character means only whitespace follows; "a.exe " gives index 5
            // with length 6 and returns empty.
            if (indexOfArgsStart > 0 && indexOfArgsStart < commandLineIncludingProgram.Length - 1) {
                return commandLineIncludingProgram.Substring(indexOfArgsStart).TrimStart();
            } else {
                return string.Empty;
            }
        }

        /// <summary>
        /// Rewrites each run of backslashes, plus an optional quote right after it, according to
        /// the branches below; a run of two or more with no quote is doubled, so two backslashes
        /// become four. ExplicitCapture leaves the groups uncaptured, and the evaluator uses only
        /// the match's Index and Length.
        /// </summary>
        private static string quoteCommandLineArguments(string commandLineJustArguments) {
            return Regex.Replace(commandLineJustArguments, @"(\\+)(""?)", new MatchEvaluator((match) => {
                if (match.Length == 1) {
                    if (commandLineJustArguments[match.Index] == '"') {
                        return @"""\""";
                    } else {
                        return @"""\";
                    }
                } else if (commandLineJustArguments[match.Index + match.Length - 1] == '"') {
                    return new string('\\', ((match.Length - 1) * 2) + 1) + "\\\"";
                } else {
                    return new string('\\', match.Length * 2);
                }
            }), RegexOptions.ExplicitCapture);
        }

        /// <summary>
        /// Allows values from 0 to 0x3F and rejects NoUpdateWindow combined with AutoClose. The
        /// value is only checked; the ref parameter is never changed.
        /// </summary>
        private static void validateApplyOptions(ref ApplyUpdateOptions options) {
            if (options < 0 || (int)options > AllApplyUpdateOptionFlags) {
                throw new InvalidEnumArgumentException("options", (int)options, typeof(ApplyUpdateOptions));
            }

            if ((options & (ApplyUpdateOptions.NoUpdateWindow | ApplyUpdateOptions.AutoClose)) == (ApplyUpdateOptions.NoUpdateWindow | ApplyUpdateOptions.AutoClose)) {
                throw new ArgumentException(Properties.Resources.UpdateInformation_NoUpdateWindowWithOtherOptions, "options");
            }
        }

        /// <summary>
        /// Builds the update list from a copy of the chain or from the current update alone, then
        /// requires the controller to be idle, the list to be non-empty and every update to be
        /// downloaded. Each file's signature is verified against the public key token and
        /// application ID, stopping at the first failure with its reason in innerException.
        /// </summary>
        private bool updateFilesCheckValidity(out IList<UpdateInformation> updates, out string publicKeyToken, out Exception innerException) {
            if (chain != null) {
                updates = new List<UpdateInformation>(chain);
            } else {
                updates = new UpdateInformation[] { currentUpdate };
            }

            publicKeyToken = this.publicKeyToken;

            Guid applicationId = this.ApplicationId;
            if (asyncOperation != null) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterIsBusy);
            }

            // With no chain and no selection, the list holds a single null entry, which is treated
            // the same as an empty list.
            if (updates == null || updates.Count == 0 || (updates.Count == 1 && updates[0] == null)) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterMissingCommand);
            }

            foreach (UpdateInformation update in updates) {
                if (!update.IsDownloaded) {
                    throw new InvalidOperationException(string.Format(CultureInfo.CurrentCulture, Properties.Resources.UpdateInformation_UpdaterNotReadyToBeCalled, update.Version));
                }
            }

            innerException = null;
            foreach (UpdateInformation update in updates) {
                if (!SignatureVerifier.TryVerifyFile(update.DownloadedFilePath, update.Signature, publicKeyToken, applicationId, out innerException)) {
                    return false;
                }
            }

            return true;
        }

        public LastUpdate ReadLastUpdateInformation() {
            return LastUpdate.Load(applicationId);
        }

        /// <summary>
        /// Empties the cached ClientId so the next read uses the new location. The location also
        /// wins over the entry assembly in retrieveHostAssemblyLocation.
        /// </summary>
        public void OverrideAssemblyLocation(string assemblyLocation) {
            if (assemblyLocation == null) throw new ArgumentNullException("assemblyLocation");

            if (overrideAssemblyLocation != assemblyLocation) {
                clientId = string.Empty;
                overrideAssemblyLocation = assemblyLocation;
            }
        }

        /// <summary>
        /// Takes the override first, then the entry assembly, then the main module of the process,
        /// and throws UpdateException if none yields a path. A suffix from the resource table is
        /// then replaced with "exe", so the updater receives an executable path.
        /// </summary>
        private string retrieveHostAssemblyLocation() {
            if (!string.IsNullOrEmpty(overrideAssemblyLocation)) {
                return overrideAssemblyLocation;
            }

            string assemblyLocation = string.Empty;

            Assembly entryAssembly = Assembly.GetEntryAssembly();
            if (entryAssembly != null) {
                assemblyLocation = entryAssembly.Location;
            } else {
                string mainModuleLocation = Process.GetCurrentProcess().MainModule.FileName;
                if (!string.IsNullOrEmpty(mainModuleLocation)) {
                    assemblyLocation = mainModuleLocation;
                } else {
                    throw new UpdateException(Properties.Resources.UpdateInformation_OverrideAssemblyLocationLannoRexHostPath,
                        new InvalidOperationException(Properties.Resources.UpdateInformation_OverrideAssemblyLocationLannoRexHostLoop));
                }
            }

            if (assemblyLocation.EndsWith(ResourceStrings.GetString("", 60332))) {
                assemblyLocation = assemblyLocation.Replace(ResourceStrings.GetString("", 60332), "exe");
            }

            return assemblyLocation;
        }

        /// <summary>
        /// Parks the caller's three public completion and progress handlers in savedEvents and puts
        /// the routed handlers (or nothing) into Events. The controller's own dialogs then receive
        /// notifications without the caller's handlers firing. leaveEventSection must run
        /// afterwards, as the finally blocks of the dialog methods do.
        /// </summary>
        private void enterEventSection() {
            savedEvents = new EventHandlerList();
            savedEvents[EventDownloadProgressChanged] = Events[EventDownloadProgressChanged];
            savedEvents[EventCheckForUpdateCompleted] = Events[EventCheckForUpdateCompleted];
            savedEvents[EventDownloadCompleted] = Events[EventDownloadCompleted];
            if (routedEvents != null) {
                Events[EventDownloadProgressChanged] = routedEvents[EventDownloadProgressChanged];
                Events[EventCheckForUpdateCompleted] = routedEvents[EventCheckForUpdateCompleted];
                Events[EventDownloadCompleted] = routedEvents[EventDownloadCompleted];
            } else {
                Events[EventDownloadProgressChanged] = null;
                Events[EventCheckForUpdateCompleted] = null;
                Events[EventDownloadCompleted] = null;
            }
        }

        /// <summary>
        /// Copies the parked handlers back and clears savedEvents, which sends public subscriptions
        /// to Events again.
        /// </summary>
        private void leaveEventSection() {
            if (savedEvents != null) {
                EventHandlerList events = Events;
                events[EventDownloadProgressChanged] = savedEvents[EventDownloadProgressChanged];
                events[EventCheckForUpdateCompleted] = savedEvents[EventCheckForUpdateCompleted];
                events[EventDownloadCompleted] = savedEvents[EventDownloadCompleted];
                savedEvents = null;
            }
        }

        /// <summary>
        /// CompareExchange stores a new operation only when none exists, so two threads cannot both
        /// start one. CreateOperation captures the current synchronization context, which later
        /// receives the posted progress and completion callbacks.
        /// </summary>
        private void beginAsyncOperation() {
            AsyncOperation previousOperation = Interlocked.CompareExchange(ref asyncOperation, AsyncOperationManager.CreateOperation(null), null);
            if (previousOperation != null) {
                throw new InvalidOperationException(Properties.Resources.UpdateInformation_UpdaterIsBusy);
            }

            initializeSynchronousEventRegistration();
            cancellationRequested = false;
        }

        private void initializeSynchronousEventRegistration() {
            if (checkCompletedCallback == null) {
                checkCompletedCallback = new SendOrPostCallback(checkForUpdateCompletedBackgroundCallback);
                progressChangedCallback = new SendOrPostCallback(downloadUpdateProgressChangedBackgroundCallback);
                downloadCompletedCallback = new SendOrPostCallback(downloadUpdateCompletedBackgroundCallback);
            }
        }

        /// <summary>
        /// Freeing the busy slot before the completed event is raised lets a handler start another
        /// operation straight away.
        /// </summary>
        private void resetAsyncOperation() {
            this.asyncOperation = null;

            this.ControllerState = DisplayStyle.None;
        }

        private void verifyNotBusy() {
            if (IsBusy) throw new InvalidOperationException(Properties.Resources.UpdateInformation_NotVerifying);
        }

        /// <summary>
        /// Runs on a pool thread. It starts the feed load on another task and blocks on waitEvent,
        /// which either that task's continuation or CancelAsync signals. After waking, a
        /// cancellation cancels the downloader and discards the result; otherwise the result is
        /// cached. Completion is then posted to the captured context.
        /// </summary>
        private void checkForUpdateWorker(bool offlineCheck, bool requireDownloaded) {
            bool hadUpdateAvailable = false;
            Exception ex = null;
            bool userCancelled = false;
            UpdateInformation oldCurrentUpdate = this.CurrentUpdate;

            try {
                try {
                    UpdateCheckRunner runner = new UpdateCheckRunner(this);
                    UpdateDownloader2 downloader = runner.Downloader;
                    ThreadStart workerStart = new ThreadStart(runner.RunCheck);
                    // The field is published before the task starts, so CancelAsync can signal the
                    // same event the worker is waiting on.
                    using (ManualResetEvent completedEvent = this.waitEvent = new ManualResetEvent(false)) {
                        Task.Run(() => workerStart()).ContinueWith((t) => {
                            // Exceptions inside RunCheck are already captured there; this records
                            // anything that escapes the task itself.
                            if (t.IsFaulted) runner.checkException = t.Exception;
                            this.waitEvent.Set();
                        });
                        this.waitEvent.WaitOne();
                    }
                    this.waitEvent = null;

                    userCancelled = this.cancellationRequested;

                    if (userCancelled) {
                        downloader.Cancel();
                    }

                    if (!this.cancellationRequested) {
                        if (runner.checkException == null) {
                            hadUpdateAvailable = cacheUpdateInfo(runner.checkResult, offlineCheck, requireDownloaded, ref ex);
                        } else {
                            ex = runner.checkException;
                        }
                    }
                } catch (Exception e) {
                    // An unexpected failure leaves neither a selection nor a catalog, so callers
                    // do not act on stale data.
                    currentUpdate = null;
                    catalog = null;
                    ex = e;
                }
            } finally {
                if (!ReferenceEquals(this.CurrentUpdate, oldCurrentUpdate)) RaiseCurrentUpdateChanged(EventArgs.Empty);
            }

            CheckForUpdateCompletedEventArgs completedEventArgs = new CheckForUpdateCompletedEventArgs(
                ex, userCancelled, null, hadUpdateAvailable);
            // PostOperationCompleted ends the AsyncOperation. Its callback frees the busy slot and
            // then raises the public completed event on the captured context.
            this.asyncOperation.PostOperationCompleted(checkCompletedCallback, completedEventArgs);
        }

        /// <summary>
        /// Returns true when an update ends up selected. A restricted catalog is refused unless the
        /// check is offline. Chaining picks the last chain element; otherwise UpdateFound handlers
        /// may replace the default first visible update. If a load error occurred without a
        /// fallback to a cached catalog, ex receives it. Every failure path clears the catalog and
        /// the selection.
        /// </summary>
        private bool cacheUpdateInfo(UpdateCatalogLoader loader, bool offlineCheck, bool requireDownloaded, ref Exception ex) {
            if (loader != null) {
                if (loader.LoadError == null) {
                    UpdateCatalog loadedCatalog = loader.GetCatalog();
                    if (!offlineCheck && loadedCatalog.CatalogKind == ItemKind.Restricted) {
                        ex = new ValidationException(Properties.Resources.ValidationException_UpdateFeedNotAllowed);
                    } else {
                        UpdateInformation candidateUpdate;
                        if (enableAutoChaining) {
                            ChainedUpdates = buildChainCollection(loadedCatalog);
                            // Reads the field just assigned through ChainedUpdates. The last
                            // element is the highest version reached, which becomes the current
                            // update.
                            if (chain.Count > 0) {
                                candidateUpdate = chain[chain.Count - 1];
                            } else {
                                candidateUpdate = null;
                            }
                        } else {
                            ChainedUpdates = null;
                            loadedCatalog.RefreshUpdates(Version, EnableTestUpdates, ControlledRolloutEnabled, ControlledRolloutHours, RolloutBucket);
                            if (loadedCatalog.VisibleUpdates.Count > 0) {
                                // The default selection is the first visible update, and a handler
                                // may set SelectedUpdate to another one or to null.
                                UpdateFoundEventArgs e = new UpdateFoundEventArgs(Version, loadedCatalog.VisibleUpdates, loadedCatalog.VisibleUpdates[0]);
                                OnUpdateFound(e);
                                candidateUpdate = e.SelectedUpdate;
                            } else {
                                candidateUpdate = null;
                            }
                        }

                        catalog = loadedCatalog;
                        currentUpdate = candidateUpdate;

                        // Each chosen update is matched against an earlier download. With
                        // requireDownloaded, any missing package empties the result so an offline
                        // check never offers something it cannot apply.
                        if (chain != null) {
                            foreach (UpdateInformation chained in chain) {
                                findDownloadedUpdate(chained);
                                if (requireDownloaded && !chained.IsDownloaded) {
                                    chain = null;
                                    return false;
                                }
                            }
                        } else if (currentUpdate != null) {
                            findDownloadedUpdate(currentUpdate);
                            if (requireDownloaded && !currentUpdate.IsDownloaded) {
                                currentUpdate = null;
                                return false;
                            }
                        }

                        return currentUpdate != null;
                    }
                } else if (!loader.UsesCachedCatalog) {
                    ex = loader.LoadError;
                }
            }

            currentUpdate = null;
            catalog = null;
            return false;
        }

        /// <summary>
        /// Repeatedly filters the catalog for the version reached so far, lets UpdateFound pick the
        /// next step, and advances to that step's version while the picked update allows chaining.
        /// Along the way, each step's summary is prepended to the accumulated summaries, so later
        /// updates carry the combined notes, newest first.
        /// </summary>
        private List<UpdateInformation> buildChainCollection(UpdateCatalog updateCatalog) {
            List<UpdateInformation> candidatePathCollection = new List<UpdateInformation>();

            Dictionary<UpdateInformation, string> recordedHistoricalSummaries = new Dictionary<UpdateInformation, string>();
            Dictionary<UpdateInformation, string> recordedSummaries = new Dictionary<UpdateInformation, string>();

            string previousHistoricalSummary = null;
            string previousReleaseSummary = null;

            Version _version = Version;
            bool allowChaining;

            do {
                allowChaining = false;
                updateCatalog.RefreshUpdates(_version, EnableTestUpdates,
                    ControlledRolloutEnabled, ControlledRolloutHours, RolloutBucket);

                // A step is taken only when updates are visible and all of them share the chain's
                // elevation override; otherwise the loop ends with the chain built so far.
                if (updateCatalog.VisibleUpdates.Count > 0 && addUpdates(candidatePathCollection, updateCatalog.VisibleUpdates)) {
                    UpdateFoundEventArgs e = new UpdateFoundEventArgs(_version, updateCatalog.VisibleUpdates, updateCatalog.VisibleUpdates[0]);
                    OnUpdateFound(e);
                    UpdateInformation candidateUpdate = e.SelectedUpdate;
                    if (candidateUpdate != null) {
                        bool definedSummary = false;
                        string mergedReleaseSummary;
                        // The markup summary is merged only when the catalog has highlights and an
                        // earlier step produced markup; the current markup is placed above an
                        // <hr/> before the older text.
                        if (updateCatalog.HasHighlights && !string.IsNullOrEmpty(previousReleaseSummary)) {
                            if (!string.IsNullOrEmpty(candidateUpdate.HistoricalSummaryMarkup)) {
                                mergedReleaseSummary = candidateUpdate.HistoricalSummaryMarkup + "<hr/>" + previousReleaseSummary;
                                definedSummary = true;
                            } else {
                                mergedReleaseSummary = previousReleaseSummary;
                            }
                        } else {
                            mergedReleaseSummary = null;
                        }

                        string mergedHistoricalSummary;
                        if (!string.IsNullOrEmpty(previousHistoricalSummary)) {
                            if (!string.IsNullOrEmpty(candidateUpdate.HistoricalSummary)) {
                                mergedHistoricalSummary =
                                    candidateUpdate.HistoricalSummary + Environment.NewLine + Environment.NewLine + previousHistoricalSummary;

                                // When the current update has plain text but no markup, its text
                                // is HTML-encoded with line breaks and placed after the catalog's
                                // formatted header, followed by a rule and the older markup.
                                if (updateCatalog.HasHighlights && !definedSummary) {
                                    string horizontalRule = ResourceStrings.GetString("", 61912);
                                    // The capacity is an estimate: header length, 110% of the
                                    // summary length to allow for encoding growth, the rule, and
                                    // the previous markup. A 200-character summary reserves 220.
                                    StringBuilder releaseSummaryBuilder = new StringBuilder(
                                        HtmlTextFormatter.MeasureTextLength(updateCatalog)
                                        + candidateUpdate.HistoricalSummary.Length * 11 / 10
                                        + horizontalRule.Length
                                        + (previousReleaseSummary ?? string.Empty).Length);

                                    releaseSummaryBuilder.Append(HtmlTextFormatter.GetFormattedText(updateCatalog));
                                    HtmlTextFormatter.AppendEncodedWithBreaks(candidateUpdate.HistoricalSummary, releaseSummaryBuilder);
                                    releaseSummaryBuilder.Append(horizontalRule);
                                    releaseSummaryBuilder.Append(previousReleaseSummary ?? string.Empty);

                                    mergedReleaseSummary = releaseSummaryBuilder.ToString();
                                }
                            } else {
                                mergedHistoricalSummary = previousHistoricalSummary;
                            }
                        } else {
                            mergedHistoricalSummary = null;
                        }

                        if (mergedHistoricalSummary != null || mergedReleaseSummary != null) candidateUpdate.SetHistoricalSummaries(
                            mergedHistoricalSummary ?? candidateUpdate.HistoricalSummary,
                            mergedReleaseSummary ?? candidateUpdate.HistoricalSummaryMarkup);

                        candidatePathCollection.Add(candidateUpdate);
                        // Advancing the version means the next RefreshUpdates offers only updates
                        // that apply on top of this step.
                        _version = candidateUpdate.Version;
                        previousHistoricalSummary = candidateUpdate.HistoricalSummary;
                        previousReleaseSummary = candidateUpdate.HistoricalSummaryMarkup;

                        recordedHistoricalSummaries[candidateUpdate] = previousHistoricalSummary;
                        recordedSummaries[candidateUpdate] = previousReleaseSummary;
                        // Chaining continues only if this update allows it; a null selection also
                        // ends the loop because allowChaining stays false.
                        allowChaining = candidateUpdate.AllowChaining;
                    }
                }
            } while (allowChaining);

            // Writes back, for each chain member, the summaries recorded when it was added,
            // falling back to its current values when none were recorded.
            foreach (UpdateInformation oneUpdate in candidatePathCollection) {
                string rawHistoricalSummary;
                if (!recordedHistoricalSummaries.TryGetValue(oneUpdate, out rawHistoricalSummary)) {
                    rawHistoricalSummary = null;
                }
                string rawReleaseSummary;
                if (!recordedSummaries.TryGetValue(oneUpdate, out rawReleaseSummary)) {
                    rawReleaseSummary = null;
                }

                oneUpdate.SetHistoricalSummaries(
                    rawHistoricalSummary ?? oneUpdate.HistoricalSummary,
                    rawReleaseSummary ?? oneUpdate.HistoricalSummaryMarkup);
            }

            return candidatePathCollection;
        }

        /// <summary>
        /// The first step is always allowed. Later steps require every visible update to have the
        /// same OverrideElevationType as the first chain member, with null counting as a value,
        /// because apply uses the first update's override for the whole chain.
        /// </summary>
        private bool addUpdates(List<UpdateInformation> candidatePathCollection,
            AvailableUpdateCollection availableUpdates) {
            if (candidatePathCollection.Count == 0) return true;

            UpdateElevationType? elevationType = candidatePathCollection[0].OverrideElevationType;

            foreach (UpdateInformation oneUpdate in availableUpdates) {
                UpdateElevationType? compareElevationType = oneUpdate.OverrideElevationType;
                if (elevationType != compareElevationType) {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Predicts where an earlier download of this version would be, from the preferred folder,
        /// application ID and version. If the file exists and its signature verifies, it is marked
        /// downloaded and its package state is read.
        /// </summary>
        private void findDownloadedUpdate(UpdateInformation candidateUpdate) {
            if (candidateUpdate == null || candidateUpdate.IsDownloaded) return;

            string possibleDownloadPath = UpdateDownloader2.BuildTempFilePath(preferredDownloadPath, ApplicationId,
                candidateUpdate.Version);

            if (!File.Exists(possibleDownloadPath)) return;

            Exception invalidCertificateOrBase64Decoding;
            bool isCorrectDownload = SignatureVerifier.TryVerifyFile(possibleDownloadPath, candidateUpdate.Signature, PublicKeyToken, ApplicationId,
                out invalidCertificateOrBase64Decoding);
            // A corrupt signing XML aborts with ValidationException. Other verification failures
            // only leave the update marked as not downloaded.
            if (invalidCertificateOrBase64Decoding != null) {
                if (invalidCertificateOrBase64Decoding is XmlSyntaxException) {
                    throw new ValidationException(Properties.Resources.ValidationFailedUpdateFileCorruptXmlMissing,
                        invalidCertificateOrBase64Decoding);
                }
            }

            if (isCorrectDownload) {
                candidateUpdate.DownloadedFilePath = possibleDownloadPath;
                readDownloadedPackageState(possibleDownloadPath, candidateUpdate);
            }
        }

        /// <summary>
        /// Runs on the captured context; the busy slot is freed before the public completion
        /// handlers run.
        /// </summary>
        private void checkForUpdateCompletedBackgroundCallback(object state) {
            resetAsyncOperation();
            OnCheckForUpdateCompleted((CheckForUpdateCompletedEventArgs)state);
        }

        /// <summary>
        /// Pool-thread body of DownloadUpdateAsync. It clears the previous paths, hooks progress,
        /// runs the download on another task and blocks on waitEvent. After waking, it cancels if
        /// asked, reads the package states when the download succeeded, unhooks progress, and posts
        /// completion with the error or cancelled flag.
        /// </summary>
        private void downloadInternal() {
            Exception ex = null;
            bool cancelled = false;
            UpdateInformation oldCurrentUpdate = this.CurrentUpdate;

            try {
                try {
                    if (chain != null) {
                        foreach (UpdateInformation oneInChain in chain) {
                            oneInChain.DownloadedFilePath = null;
                            oneInChain.DownloadSource = ItemKind.None;
                        }
                    } else {
                        currentUpdate.DownloadedFilePath = null;
                        currentUpdate.DownloadSource = ItemKind.None;
                    }

                    currentDownloader = createDownloader();
                    currentDownloader.TempDirectory = preferredDownloadPath;
                    try {
                        currentDownloader.DownloadProgress += downloader_DownloadProgress;
                        DownloadStartHandler downloadStart = new DownloadStartHandler(runDownloader);
                        using (ManualResetEvent completedEvent = this.waitEvent = new ManualResetEvent(false)) {
                            Task.Run(() => downloadStart(currentDownloader)).ContinueWith(signalWaitEvent);
                            this.waitEvent.WaitOne();
                        }
                        this.waitEvent = null;

                        // CancelAsync can release the wait while the download is still running;
                        // cancelling the downloader here stops it and makes IsCancelled report the
                        // cancellation below.
                        if (cancellationRequested && !currentDownloader.IsCancelled) {
                            currentDownloader.Cancel();
                        }

                        if (!currentDownloader.IsCancelled) {
                            if (currentDownloader.Error == null) {
                                if (chain != null) {
                                    foreach (UpdateInformation oneInChain in chain) {
                                        readDownloadedPackageState(oneInChain.DownloadedFilePath, oneInChain);
                                    }
                                } else {
                                    readDownloadedPackageState(currentUpdate.DownloadedFilePath, currentUpdate);
                                }
                            } else {
                                ex = currentDownloader.Error;
                            }
                        } else {
                            cancelled = true;
                        }
                    } finally {
                        // The field is cleared before the handler is removed, so a late progress
                        // event from this downloader fails the sender check and is dropped.
                        UpdateDownloader2 finishedDownloader = currentDownloader;
                        currentDownloader = null;
                        finishedDownloader.DownloadProgress -= downloader_DownloadProgress;
                    }
                } catch (Exception e) {
                    // A failure outside the downloader also clears the selection, and the finally
                    // block below raises CurrentUpdateChanged for it.
                    currentUpdate = null;
                    ex = e;
                }
            } finally {
                if (!ReferenceEquals(this.CurrentUpdate, oldCurrentUpdate)) RaiseCurrentUpdateChanged(EventArgs.Empty);
            }

            AsyncCompletedEventArgs completedEventArgs = new AsyncCompletedEventArgs(ex, cancelled, null);
            asyncOperation.PostOperationCompleted(downloadCompletedCallback, completedEventArgs);
        }

        /// <summary>
        /// Downloads the whole chain when one exists, otherwise just the current update. The proxy
        /// comes from EffectiveProxy at the moment of creation.
        /// </summary>
        private UpdateDownloader2 createDownloader() {
            if (chain != null)
                return UpdateDownloader2.Create(this, updateLocationUserName, updateLocationPassword, updateLocationDomain,
                    useDefaultCredentialsOverHttp, ScaleMode.Full, EffectiveProxy, null, chain);

            return UpdateDownloader2.Create(this, updateLocationUserName, updateLocationPassword, updateLocationDomain,
                useDefaultCredentialsOverHttp, ScaleMode.Full, EffectiveProxy, null, new UpdateInformation[] { currentUpdate });
        }

        private void runDownloader(UpdateDownloader2 downloader) {
            downloader.Download();
        }

        /// <summary>
        /// Converts byte counts to a percentage clamped to 0–100, with 0 when the total is unknown;
        /// 512 of 2048 bytes gives 25. The event arguments are posted to the captured context.
        /// </summary>
        private void downloader_DownloadProgress(object sender, DownloadProgressEventArgs e) {
            if (!ReferenceEquals(sender, currentDownloader)) return;

            int progressPercentage;
            if (e.TotalBytes > 0L) {
                progressPercentage = (int)Math.Min(Math.Max(e.BytesDownloaded * 100L / e.TotalBytes, 0L), 100L);
            } else {
                progressPercentage = 0;
            }

            DownloadUpdateProgressChangedEventArgs progressEventArgs = new DownloadUpdateProgressChangedEventArgs(progressPercentage, e.BytesDownloaded, e.TotalBytes, null);
            asyncOperation.Post(progressChangedCallback, progressEventArgs);
        }

        private void downloadUpdateProgressChangedBackgroundCallback(object state) {
            OnDownloadUpdateProgressChanged((DownloadUpdateProgressChangedEventArgs)state);
        }

        private void downloadUpdateCompletedBackgroundCallback(object state) {
            resetAsyncOperation();
            OnDownloadUpdateCompleted((AsyncCompletedEventArgs)state);
        }

        /// <summary>
        /// Packs the updates and launch data into an UpdaterChannel and opens it under a unique
        /// endpoint name. The updater is then started with the endpoint ID and port as quoted
        /// arguments, and the caller blocks until the updater either exits or signals its named
        /// ready event. With a clean shutdown, the channel carries this process ID.
        /// </summary>
        private static void runUpdaterProcess(IList<UpdateInformation> updates, string lannoRexDataPath,
            ApplyUpdateOptions options, string commandLine, bool useUac, bool shutdownClean, string exeImagePath,
            Guid applicationId, Version customerVersion, byte[] encryptedSerData) {
            int? waitForProcessId;
            if (shutdownClean) {
                waitForProcessId = Process.GetCurrentProcess().Id;
            } else {
                waitForProcessId = null;
            }

            ProcessStartInfo startInfo = new ProcessStartInfo(lannoRexDataPath);
            UpdaterChannel channel = new UpdaterChannel(useUac ? LayoutMode.Elevated : LayoutMode.Standard, waitForProcessId, options,
                customerVersion, exeImagePath, commandLine, null, null, applicationId, encryptedSerData);
            foreach (UpdateInformation oneUpdate in updates) {
                channel.AddUpdate(oneUpdate.DownloadedFilePath, oneUpdate.Signature, oneUpdate.InstallerLocation, oneUpdate.Version, oneUpdate.SimpleSummary, oneUpdate.CustomData);
            }

            string portId = Guid.NewGuid().ToString("D");
            string portName = string.Format(CultureInfo.InvariantCulture, @"LannoRexController.{0}", portId);

            try {
                int port;
                // The channel stays open only inside this using block, which spans the wait for
                // the ready signal, so the updater can still reach it until it reports ready.
                using (channel.Open(portName, out port)) {
                    startInfo.Arguments = string.Format(CultureInfo.InvariantCulture, @"""{0}"" ""{1}""",
                        escapeTrailingBackslashes(portId), escapeTrailingBackslashes(XmlConvert.ToString(port)));
                    startInfo.UseShellExecute = false;

                    EventWaitHandle serviceReady = new EventWaitHandle(false,
                        EventResetMode.AutoReset, string.Format(CultureInfo.InvariantCulture, @"LannoRex_UpdaterServiceReady_{0}", portId));

                    Process process;
                    IntPtr[] waitHandles;
                    try {
                        process = Process.Start(startInfo);
                        // WaitForMultipleObjects reports the lowest signalled index, and the
                        // process handle is placed first. A result of WaitObject0 therefore means
                        // the updater exited before signalling ready.
                        waitHandles = new IntPtr[] { process.Handle, serviceReady.SafeWaitHandle.DangerousGetHandle() };
                    } catch (Win32Exception wex) {
                        throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessWin32Error, wex);
                    }

                    // uint.MaxValue requests no time limit, so the call returns only when one of
                    // the two handles is signalled.
                    uint eventNum = NativeMethods.WaitForMultipleObjects(2u, waitHandles, false, uint.MaxValue);
                    // the updater process terminated before signalling that it is ready
                    if (eventNum == WaitObject0) {
                        throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessNotResponding);
                    }
                    if (eventNum == WaitTimeout) {
                        throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessNotResponding);
                    }

                    // Blocks until the updater exits. runUpdate removes this flag on a clean
                    // shutdown, because the updater is waiting for this process to end.
                    if ((options & ApplyUpdateOptions.WaitForCompletion) == ApplyUpdateOptions.WaitForCompletion) {
                        try {
                            process.WaitForExit();
                        } catch (Win32Exception w) {
                            throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessUnknownWaitingForExit, w);
                        } catch (SystemException s) {
                            throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessUnknownWaitingForExit, s);
                        }
                    }
                }
            } catch (Win32Exception channelException) {
                throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterChannelWin32Error, channelException);
            }
        }

        /// <summary>
        /// Service counterpart of runUpdaterProcess. It uses LayoutMode.Service, passes the current
        /// culture and UI culture names, and first swaps the host path for the spelling registered
        /// in the machine key. Launch, wait and error handling are otherwise the same.
        /// </summary>
        private static void runUpdaterProcessThroughService(IList<UpdateInformation> updates, string lannoRexDataPath,
            ApplyUpdateOptions options, string commandLine, bool shutdownClean, string exeImagePath,
            Guid applicationId, Version customerVersion, byte[] encryptedSerData) {
            int? waitForProcessId;
            if (shutdownClean) {
                waitForProcessId = Process.GetCurrentProcess().Id;
            } else {
                waitForProcessId = null;
            }

            exeImagePath = findRegisteredApplicationPath(exeImagePath);
            ProcessStartInfo startInfo = new ProcessStartInfo(lannoRexDataPath);
            UpdaterChannel channel = new UpdaterChannel(LayoutMode.Service, waitForProcessId, options, customerVersion, exeImagePath, commandLine,
                CultureInfo.CurrentCulture.Name, CultureInfo.CurrentUICulture.Name, applicationId, encryptedSerData);
            foreach (UpdateInformation oneUpdate in updates) {
                channel.AddUpdate(oneUpdate.DownloadedFilePath, oneUpdate.Signature, oneUpdate.InstallerLocation, oneUpdate.Version, oneUpdate.SimpleSummary, oneUpdate.CustomData);
            }

            string portId = Guid.NewGuid().ToString("D");
            string portName = string.Format(CultureInfo.InvariantCulture, @"LannoRexController.{0}", portId);

            try {
                int port;
                using (channel.Open(portName, out port)) {
                    startInfo.Arguments = string.Format(CultureInfo.InvariantCulture, @"""{0}"" ""{1}""",
                        escapeTrailingBackslashes(portId), escapeTrailingBackslashes(XmlConvert.ToString(port)));
                    startInfo.UseShellExecute = false;

                    EventWaitHandle serviceReady = new EventWaitHandle(false,
                        EventResetMode.AutoReset, string.Format(CultureInfo.InvariantCulture, @"LannoRex_UpdaterServiceReady_{0}", portId));

                    Process process;
                    IntPtr[] waitHandles;
                    try {
                        process = Process.Start(startInfo);
                        waitHandles = new IntPtr[] { process.Handle, serviceReady.SafeWaitHandle.DangerousGetHandle() };
                    } catch (Win32Exception wex) {
                        throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessWin32Error, wex);
                    }

                    uint eventNum = NativeMethods.WaitForMultipleObjects(2u, waitHandles, false, uint.MaxValue);
                    // the updater process terminated before signalling that it is ready
                    if (eventNum == WaitObject0) {
                        throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessNotResponding);
                    }
                    if (eventNum == WaitTimeout) {
                        throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessNotResponding);
                    }

                    if ((options & ApplyUpdateOptions.WaitForCompletion) == ApplyUpdateOptions.WaitForCompletion) {
                        try {
                            process.WaitForExit();
                        } catch (Win32Exception w) {
                            throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessUnknownWaitingForExit, w);
                        } catch (SystemException s) {
                            throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterProcessUnknownWaitingForExit, s);
                        }
                    }
                }
            } catch (Win32Exception channelException) {
                throw new UpdateException(Properties.Resources.UpdateInformation_UpdaterChannelWin32Error, channelException);
            }
        }

        /// <summary>
        /// Counts the backslashes at the end of the argument; an odd count gets a suffix from the
        /// resource table appended. For example, "a\" has one trailing backslash and is extended,
        /// while "a\\" is returned unchanged.
        /// </summary>
        private static string escapeTrailingBackslashes(string argument) {
            int trailingBackslashes = 0;
            for (int i = argument.Length - 1; i >= 0; i--) {
                if (argument[i] != '\\') break;
                trailingBackslashes++;
            }

            if (trailingBackslashes % 2 == 1) {
                return argument + ResourceStrings.GetString("", 61777);
            }

            return argument;
        }

        /// <summary>
        /// Compares the full host path, ignoring case, with the path value stored under each subkey
        /// of a machine key: first as written, then after normalizing the registered path. It
        /// returns the registered spelling on a match and the input unchanged otherwise. Registered
        /// paths that cannot be normalized are skipped.
        /// </summary>
        private static string findRegisteredApplicationPath(string exeImagePath) {
            string fullPath = Path.GetFullPath(exeImagePath);
            using (RegistryKeyWrapper applicationsKey = RegistryKeyWrapper.LocalMachine.OpenSubKey(ResourceStrings.GetString("", 58666), false)) {
                if (applicationsKey != null) {
                    foreach (string subKeyName in applicationsKey.GetSubKeyNames()) {
                        using (RegistryKeyWrapper applicationKey = applicationsKey.OpenSubKey(subKeyName, false)) {
                            if (applicationKey != null) {
                                string registeredPath = applicationKey.GetValue(ResourceStrings.GetString("", 59120)) as string;
                                if (registeredPath != null) {
                                    if (string.Compare(registeredPath, fullPath, StringComparison.OrdinalIgnoreCase) == 0) {
                                        return registeredPath;
                                    }

                                    string registeredFullPath = null;
                                    try {
                                        registeredFullPath = Path.GetFullPath(registeredPath);
                                    } catch (ArgumentException) {
                                    } catch (SecurityException) {
                                    } catch (NotSupportedException) {
                                    } catch (PathTooLongException) { }

                                    if (registeredFullPath != null) {
                                        if (string.Compare(registeredFullPath, fullPath, StringComparison.OrdinalIgnoreCase) == 0) {
                                            return registeredPath;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return exeImagePath;
        }

        /// <summary>
        /// A time-out throws, and a cancellation returns CancelUpdate. Otherwise it polls the
        /// process list every 500 ms, up to 120 times (about 60 seconds), until none of the
        /// instances that agreed to close is still running; if one remains,
        /// InstanceShutdownException is thrown.
        /// </summary>
        private static UpdateStartingResponse waitForShutdownOfCurrentInstance(UpdateController controller, Guid applicationId, string customIpcData, bool shutdown, bool ipcEnabled) {
            ShutdownWaitResult shutdownResult = requestShutdownOfInstances(controller, applicationId, customIpcData, shutdown, ipcEnabled);
            if (shutdownResult.isTimedOut) {
                throw new InstanceShutdownException(Properties.Resources.InstanceShutdown_TimedOut);
            }

            if (shutdownResult.isCancelled) {
                return UpdateStartingResponse.CancelUpdate;
            }

            int attempts = 0;
            bool stillRunning = false;
            // With no blocking instances the loop is skipped, and stillRunning stays false.
            if (shutdownResult.blockingProcessIds.Count > 0) {
                while (attempts < 120) {
                    stillRunning = false;
                    Process[] processes = Process.GetProcesses();
                    Dictionary<int, object> runningProcessIds = new Dictionary<int, object>(processes.Length);
                    foreach (Process process in processes) {
                        runningProcessIds.Add(process.Id, null);
                    }

                    foreach (int processId in shutdownResult.blockingProcessIds) {
                        if (runningProcessIds.ContainsKey(processId)) {
                            stillRunning = true;
                        }
                    }

                    if (stillRunning) {
                        Thread.Sleep(500);
                        attempts++;
                    } else {
                        break;
                    }
                }
            }

            if (stillRunning) {
                throw new InstanceShutdownException(Properties.Resources.InstanceShutdown_InstancesStillRunning);
            }

            return shutdownResult.response;
        }

        /// <summary>
        /// When IPC is enabled, other instances are notified with priority 0 and a proposed
        /// CloseAndUpdate. Any cancel or IPC time-out ends the request at once, and the IDs of
        /// instances agreeing to close (other than this one) are collected. This instance's
        /// ShutdownRequested and UpdateStarting handlers then run, and the last of them decides the
        /// response.
        /// </summary>
        private static ShutdownWaitResult requestShutdownOfInstances(UpdateController controller, Guid applicationId, string customIpcData, bool shutdown, bool ipcEnabled) {
            List<int> blockingProcessIds = new List<int>();
            if (ipcEnabled) {
                Dictionary<int, object> responses = UpdateIpcHub.NotifyOtherInstances(controller, applicationId, customIpcData, 0, UpdateStartingResponse.CloseAndUpdate);
                int currentProcessId = Process.GetCurrentProcess().Id;
                foreach (KeyValuePair<int, object> instanceResponse in responses) {
                    object responseValue = instanceResponse.Value;
                    if (responseValue is UpdateStartingResponse) {
                        UpdateStartingResponse instanceAnswer = (UpdateStartingResponse)responseValue;
                        if (instanceAnswer == UpdateStartingResponse.CancelUpdate) {
                            return new ShutdownWaitResult(true, false);
                        }
                        if (instanceAnswer == UpdateStartingResponse.CloseAndUpdate) {
                            if (instanceResponse.Key != currentProcessId) {
                                blockingProcessIds.Add(instanceResponse.Key);
                            }
                        }
                    } else if (responseValue is LannoRex.Api.Internal.IpcTimeout) {
                        return new ShutdownWaitResult(false, true);
                    }
                }
            }

            CancelEventArgs shutdownArgs = new CancelEventArgs(false);
            controller.OnShutdownRequested(shutdownArgs);
            UpdateStartingResponse response;
            if (shutdownArgs.Cancel) {
                response = UpdateStartingResponse.CancelUpdate;
            } else if (shutdown) {
                response = UpdateStartingResponse.CloseAndUpdate;
            } else {
                response = UpdateStartingResponse.UpdateWithoutClosing;
            }

            // The flag true marks this instance as the one starting the update, and the handler
            // may change the proposed response.
            UpdateStartingEventArgs updateStarting = new UpdateStartingEventArgs(Process.GetCurrentProcess().MainModule.FileName, customIpcData, true, response);
            controller.OnUpdateStarting(updateStarting);
            if (updateStarting.Response == UpdateStartingResponse.CancelUpdate) {
                return new ShutdownWaitResult(true, false);
            }

            return new ShutdownWaitResult(blockingProcessIds, updateStarting.Response);
        }

        /// <summary>
        /// Unregisters under the current ApplicationId, so it must run before that ID changes, as
        /// the ApplicationId setter does.
        /// </summary>
        private void unregisterIpc() {
            if (ipcRegistered) {
                UpdateIpcHub.Unregister(this, ApplicationId);
                ipcRegistered = false;
            }
        }

        /// <summary>
        /// No registration is made for an empty GUID or while IPC is disabled, in the designer or
        /// after disposal.
        /// </summary>
        private void registerIpc() {
            if (!ipcRegistered && ApplicationId != Guid.Empty && IsIpcEnabled) {
                UpdateIpcHub.Register(this, ApplicationId);
                ipcRegistered = true;
            }
        }

        internal UpdateStartingResponse RequestUpdateStart(string exePath, string customData, int priority, object proposedResponse) {
            return HandleUpdateStarting(exePath, customData, priority, proposedResponse);
        }

        /// <summary>
        /// Answers another instance's update announcement. Only priority 0 is handled: a proposed
        /// cancel pre-sets Cancel, any outcome that is not a cancel becomes CloseAndUpdate, and
        /// UpdateStarting handlers have the final say. Other priorities get Unknown.
        /// </summary>
        internal UpdateStartingResponse HandleUpdateStarting(string exePath, string customData, int priority, object proposedResponse) {
            if (priority == 0) {
                UpdateStartingResponse response = (UpdateStartingResponse)proposedResponse;
                CancelEventArgs shutdownArgs = new CancelEventArgs(response == UpdateStartingResponse.CancelUpdate);
                OnShutdownRequested(shutdownArgs);
                if (shutdownArgs.Cancel) {
                    response = UpdateStartingResponse.CancelUpdate;
                } else {
                    response = UpdateStartingResponse.CloseAndUpdate;
                }

                UpdateStartingEventArgs updateStarting = new UpdateStartingEventArgs(exePath, customData, false, response);
                OnUpdateStarting(updateStarting);
                return updateStarting.Response;
            }

            return UpdateStartingResponse.Unknown;
        }

        private static bool isServiceElevation(UpdateElevationType elevationType) {
            return elevationType == UpdateElevationType.LannoRexUpdateService;
        }

        /// <summary>
        /// UAC elevation is requested only when the Uac type is chosen, the OS is 6.0 or later, and
        /// the process is not already elevated.
        /// </summary>
        private static bool useUacElevation(UpdateElevationType elevationType) {
            if (elevationType == UpdateElevationType.Uac && isWindowsVistaOrLater()) {
                return !isProcessElevated();
            }

            return false;
        }

        /// <summary>
        /// Asks VerifyVersionInfo whether both the major and minor versions are at least 6 and 0.
        /// The structure size must be set before the call.
        /// </summary>
        private static bool isWindowsVistaOrLater() {
            NativeMethods.OSVERSIONINFOEX versionInfo = default(NativeMethods.OSVERSIONINFOEX);
            versionInfo.dwOSVersionInfoSize = Marshal.SizeOf<NativeMethods.OSVERSIONINFOEX>(versionInfo);
            versionInfo.dwMajorVersion = 6;
            versionInfo.dwMinorVersion = 0;
            ulong conditionMask = 0ul;
            conditionMask = NativeMethods.VerSetConditionMask(conditionMask, NativeMethods.VersionTypeMask.MajorVersion, NativeMethods.VersionCondition.GreaterEqual);
            conditionMask = NativeMethods.VerSetConditionMask(conditionMask, NativeMethods.VersionTypeMask.MinorVersion, NativeMethods.VersionCondition.GreaterEqual);
            return NativeMethods.VerifyVersionInfo(ref versionInfo, NativeMethods.VersionTypeMask.MajorVersion | NativeMethods.VersionTypeMask.MinorVersion, conditionMask);
        }

        /// <summary>
        /// An existing file is kept if it matches the resource byte for byte. Otherwise it is
        /// deleted, and the resource is copied in 4096-byte chunks. Errors during comparison count
        /// as a mismatch, while a failed delete propagates.
        /// </summary>
        private static void saveEmbeddedResourceToExternalFile(string filePath, string resourceName) {
            if (File.Exists(filePath)) {
                bool isSameFile = false;
                try {
                    isSameFile = embeddedResourceEqualsFile(filePath, resourceName);
                } catch (ArgumentException) {
                } catch (IOException) {
                } catch (UnauthorizedAccessException) {
                } catch (SecurityException) {
                } catch (InvalidOperationException) {
                } catch (NotSupportedException) { }

                if (!isSameFile) {
                    internalDeleteFile(filePath);
                }
            }

            if (File.Exists(filePath)) {
                return;
            }

            byte[] buffer = new byte[4096];
            using (Stream resourceStream = typeof(UpdateController).Assembly.GetManifestResourceStream(resourceName)) {
                using (FileStream fileStream = new FileStream(filePath, FileMode.Create, FileAccess.Write)) {
                    int bytesRead;
                    while ((bytesRead = resourceStream.Read(buffer, 0, buffer.Length)) > 0) {
                        fileStream.Write(buffer, 0, bytesRead);
                    }
                }
            }
        }

        /// <summary>
        /// A length mismatch returns false right away; otherwise the two streams are compared one
        /// byte at a time until the resource ends.
        /// </summary>
        private static bool embeddedResourceEqualsFile(string filePath, string resourceName) {
            using (Stream resourceStream = typeof(UpdateController).Assembly.GetManifestResourceStream(resourceName)) {
                using (FileStream fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read)) {
                    if (resourceStream.Length != fileStream.Length) {
                        return false;
                    }

                    int resourceByte;
                    while ((resourceByte = resourceStream.ReadByte()) != -1) {
                        if (fileStream.ReadByte() != resourceByte) {
                            return false;
                        }
                    }
                    return true;
                }
            }
        }

        /// <summary>
        /// A missing file or folder means there is nothing to delete. A read-only attribute is
        /// cleared first; after an access or security error, the attribute is cleared once more and
        /// the delete retried, and a second failure propagates.
        /// </summary>
        private static void internalDeleteFile(string filePath) {
            FileInfo fileInfo = new FileInfo(filePath);
            bool isReadOnly = false;
            try {
                isReadOnly = (fileInfo.Attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly;
            } catch (FileNotFoundException) {
                return;
            } catch (DirectoryNotFoundException) {
                return;
            } catch (IOException) { }

            if (isReadOnly) {
                clearReadOnlyAttribute(fileInfo);
            }

            try {
                fileInfo.Delete();
            } catch (UnauthorizedAccessException) {
                clearReadOnlyAttribute(fileInfo);
                fileInfo.Delete();
            } catch (SecurityException) {
                clearReadOnlyAttribute(fileInfo);
                fileInfo.Delete();
            }
        }

        private static void clearReadOnlyAttribute(FileInfo fileInfo) {
            try {
                fileInfo.Attributes = fileInfo.Attributes & ~FileAttributes.ReadOnly;
            } catch (FileNotFoundException) {
            } catch (DirectoryNotFoundException) {
            } catch (IOException) { }
        }

        private void throwIfDisposed() {
            if (isDisposed) throw new ObjectDisposedException(this.GetType().FullName);
        }

        /// <summary>
        /// Without an owner, or when the owner window is minimized, the dialog is centred on the
        /// screen; otherwise the form's own StartPosition is kept. The length field must be set
        /// before GetWindowPlacement is called.
        /// </summary>
        private static void prepareDialogBoxOwner(Form form, IWin32Window owner) {
            if (owner == null) {
                form.StartPosition = FormStartPosition.CenterScreen;
                return;
            }

            NativeMethods.WINDOWPLACEMENT placement = default(NativeMethods.WINDOWPLACEMENT);
            placement.length = (ushort)Marshal.SizeOf<NativeMethods.WINDOWPLACEMENT>(placement);
            if (NativeMethods.GetWindowPlacement(owner.Handle, ref placement)) {
                if (placement.showCmd == NativeMethods.ShowWindowCommand.ShowMinimized) {
                    form.StartPosition = FormStartPosition.CenterScreen;
                }
            }
        }

        /// <summary>
        /// UpdateDialogShowing handlers can supply the summary text and HTML the dialog displays,
        /// based on the current catalog and selection.
        /// </summary>
        internal void GetDialogSummary(out string summaryText, out string summaryHtml) {
            UpdateDialogShowingEventArgs dialogShowing = new UpdateDialogShowingEventArgs(catalog, currentUpdate);
            OnUpdateDialogShowing(dialogShowing);
            summaryText = dialogShowing.DialogSummaryText;
            summaryHtml = dialogShowing.DialogSummaryHtml;
        }

        /// <summary>
        /// Opens the package, finds an entry named in the resource table, and reads the first
        /// element of a given name from it. The element's kind attribute maps to Blocked,
        /// Restricted or Standard. The chaining override is set only for Restricted and is false
        /// unless the attribute matches the resource value. I/O and format errors leave None and
        /// null.
        /// </summary>
        private static void readDownloadedPackageState(string downloadPath, UpdateInformation update) {
            ItemKind downloadSource = ItemKind.None;
            bool? allowChainingOverride = null;
            try {
                using (Stream packageStream = File.Open(downloadPath, FileMode.Open, FileAccess.Read, FileShare.Read)) {
                    using (IndexedStreamReader packageReader = new IndexedStreamReader(packageStream)) {
                        packageReader.EnsureIndex();
                        string chainingValue = null;
                        using (Stream entryStream = openPackageEntry(packageReader, ResourceStrings.GetString("", 59942))) {
                            if (entryStream != null) {
                                XmlReaderSettings settings = new XmlReaderSettings();
                                using (XmlReader reader = XmlReader.Create(entryStream, settings)) {
                                    if (reader.ReadToFollowing(ResourceStrings.GetString("", 60992))) {
                                        string kind = reader.GetAttribute(ResourceStrings.GetString("", 59694));
                                        if (string.Compare(kind, ResourceStrings.GetString("", 60539), StringComparison.OrdinalIgnoreCase) == 0) {
                                            downloadSource = ItemKind.Blocked;
                                        } else if (string.Compare(kind, ResourceStrings.GetString("", 62932), StringComparison.OrdinalIgnoreCase) == 0) {
                                            downloadSource = ItemKind.Restricted;
                                        } else {
                                            downloadSource = ItemKind.Standard;
                                        }
                                        chainingValue = reader.GetAttribute(ResourceStrings.GetString("", 59739));
                                    }
                                }
                            }
                        }

                        if (downloadSource == ItemKind.Restricted) {
                            allowChainingOverride = false;
                            // The resource value is compared ignoring case; any other value, or a
                            // missing attribute, keeps the override at false.
                            if (chainingValue != null && string.Compare(ResourceStrings.GetString("", 58745), chainingValue, StringComparison.OrdinalIgnoreCase) == 0) {
                                allowChainingOverride = true;
                            }
                        }
                    }
                }
            } catch (IOException) {
            } catch (UnauthorizedAccessException) {
            } catch (ArgumentException) {
            } catch (NotSupportedException) {
            } catch (BadImageFormatException) { }

            update.DownloadSource = downloadSource;
            update.AllowChainingOverride = allowChainingOverride;
        }

        /// <summary>
        /// Returns the stream of the first entry whose relative path matches, ignoring case, or
        /// null when none does.
        /// </summary>
        private static Stream openPackageEntry(IndexedStreamReader packageReader, string relativePath) {
            foreach (PackageEntry entry in packageReader.Entries) {
                if (string.Compare(relativePath, entry.RelativePath, StringComparison.OrdinalIgnoreCase) == 0) {
                    return entry.OpenStream();
                }
            }
            return null;
        }

        /// <summary>
        /// Reads the last update time from the machine and user keys as UTC XML dates and keeps the
        /// later one. When an update time exists, it records now as the last run under the user key
        /// and reports a first run if the previous last run was earlier than that update. The next
        /// run then reads a newer last run time and reports false.
        /// </summary>
        private void detectFirstRun() {
            firstRunAfterUpdate = false;
            string applicationKeyName = string.Format(CultureInfo.InvariantCulture, ResourceStrings.GetString("", 57572), applicationId);
            DateTime machineUpdateTime = DateTime.MinValue;
            try {
                using (RegistryKeyWrapper machineKey = RegistryKeyWrapper.LocalMachine.OpenSubKey(applicationKeyName, false)) {
                    if (machineKey != null) {
                        try {
                            string updateTimeValue = machineKey.GetValue(ResourceStrings.GetString("", 59925), null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
                            if (!string.IsNullOrEmpty(updateTimeValue)) {
                                machineUpdateTime = XmlConvert.ToDateTime(updateTimeValue, XmlDateTimeSerializationMode.Utc);
                            }
                        } catch (SecurityException) {
                        } catch (IOException) {
                        } catch (UnauthorizedAccessException) {
                        } catch (ArgumentException) {
                        } catch (FormatException) {
                        } catch (OverflowException) { }
                    }
                }
            } catch (SecurityException) {
            } catch (UnauthorizedAccessException) { }

            DateTime userUpdateTime = DateTime.MinValue;
            DateTime lastRunTime = DateTime.MinValue;
            try {
                DateTime latestUpdateTime;
                using (RegistryKey userKey = Registry.CurrentUser.OpenSubKey(applicationKeyName)) {
                    if (userKey != null) {
                        try {
                            string timeValue = userKey.GetValue(ResourceStrings.GetString("", 59925), null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
                            if (!string.IsNullOrEmpty(timeValue)) {
                                userUpdateTime = XmlConvert.ToDateTime(timeValue, XmlDateTimeSerializationMode.Utc);
                            }
                            timeValue = userKey.GetValue(ResourceStrings.GetString("", 58549), null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
                            if (!string.IsNullOrEmpty(timeValue)) {
                                lastRunTime = XmlConvert.ToDateTime(timeValue, XmlDateTimeSerializationMode.Utc);
                            }
                        } catch (SecurityException) {
                        } catch (IOException) {
                        } catch (UnauthorizedAccessException) {
                        } catch (ArgumentException) {
                        } catch (FormatException) {
                        } catch (OverflowException) { }
                    }
                }

                if (userUpdateTime >= machineUpdateTime) {
                    latestUpdateTime = userUpdateTime;
                } else {
                    latestUpdateTime = machineUpdateTime;
                }

                // With no recorded update time in either key, nothing is written and the flag
                // stays false.
                if (latestUpdateTime > DateTime.MinValue) {
                    using (RegistryKey writableUserKey = Registry.CurrentUser.CreateSubKey(applicationKeyName, RegistryKeyPermissionCheck.ReadWriteSubTree)) {
                        if (writableUserKey != null) {
                            try {
                                writableUserKey.SetValue(ResourceStrings.GetString("", 58549), XmlConvert.ToString(DateTime.UtcNow, XmlDateTimeSerializationMode.Utc), RegistryValueKind.String);
                            } catch (SecurityException) {
                            } catch (IOException) {
                            } catch (UnauthorizedAccessException) {
                            } catch (ArgumentException) {
                            } catch (FormatException) {
                            } catch (OverflowException) { }
                        }
                    }

                    if (lastRunTime < latestUpdateTime) {
                        firstRunAfterUpdate = true;
                    }
                } else {
                    firstRunAfterUpdate = false;
                }
            } catch (SecurityException) {
            } catch (UnauthorizedAccessException) { }
        }

        private void NotifyPropertyChanged(string propertyName) {
            onPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        private void onPropertyChanged(PropertyChangedEventArgs e) {
            PropertyChangedEventHandler handler = (PropertyChangedEventHandler)Events[EventPropertyChanged];
            if (handler != null) handler(this, e);
        }

        /// <summary>
        /// The handler is read from Events, not activeEventHandlers, so during a dialog section the
        /// routed handlers fire while the parked caller handlers do not.
        /// </summary>
        protected virtual void OnDownloadUpdateProgressChanged(DownloadUpdateProgressChangedEventArgs e) {
            DownloadUpdateProgressChangedEventHandler handler = (DownloadUpdateProgressChangedEventHandler)Events[EventDownloadProgressChanged];
            if (handler != null) handler(this, e);
        }

        protected virtual void OnCheckForUpdateCompleted(CheckForUpdateCompletedEventArgs e) {
            CheckForUpdateCompletedEventHandler handler = (CheckForUpdateCompletedEventHandler)Events[EventCheckForUpdateCompleted];
            if (handler != null) handler(this, e);
        }

        protected virtual void OnDownloadUpdateCompleted(AsyncCompletedEventArgs e) {
            AsyncCompletedEventHandler handler = (AsyncCompletedEventHandler)Events[EventDownloadCompleted];
            if (handler != null) handler(this, e);
        }

        protected virtual void OnShutdownRequested(CancelEventArgs e) {
            CancelEventHandler handler = (CancelEventHandler)Events[EventShutdownRequested];
            if (handler != null) handler(this, e);
        }

        protected virtual void OnUpdateStarting(UpdateStartingEventArgs e) {
            UpdateStartingEventHandler handler = (UpdateStartingEventHandler)Events[EventUpdateStarting];
            if (handler != null) handler(this, e);
        }

        protected virtual void OnUpdateFound(UpdateFoundEventArgs e) {
            UpdateFoundEventHandler handler = (UpdateFoundEventHandler)Events[EventUpdateFound];
            if (handler != null) handler(this, e);
        }

        protected virtual void OnUpdateDialogShowing(UpdateDialogShowingEventArgs e) {
            UpdateDialogShowingEventHandler handler = (UpdateDialogShowingEventHandler)Events[EventUpdateDialogShowing];
            if (handler != null) handler(this, e);
        }

        /// <summary>
        /// These internal notifications go straight through Events; the dialog section never swaps
        /// them.
        /// </summary>
        internal virtual void RaiseUpdatesChanged(EventArgs e) {
            EventHandler handler = (EventHandler)Events[EventUpdatesChanged];
            if (handler != null) handler(this, e);
        }

        internal virtual void RaiseCurrentUpdateChanged(EventArgs e) {
            EventHandler handler = (EventHandler)Events[EventCurrentUpdateChanged];
            if (handler != null) handler(this, e);
        }

        internal virtual void RaiseStateChanged(EventArgs e) {
            EventHandler handler = (EventHandler)Events[EventStateChanged];
            if (handler != null) handler(this, e);
        }

        internal virtual void RaiseCheckCompleted(CheckForUpdateCompletedEventArgs e) {
            CheckForUpdateCompletedEventHandler handler = (CheckForUpdateCompletedEventHandler)Events[EventCheckCompletedNotifier];
            if (handler != null) handler(this, e);
        }

        internal virtual void RaiseDownloadCompleted(AsyncCompletedEventArgs e) {
            AsyncCompletedEventHandler handler = (AsyncCompletedEventHandler)Events[EventDownloadCompletedNotifier];
            if (handler != null) handler(this, e);
        }

        internal virtual void RaiseInstallCompleted(CheckForUpdateCompletedEventArgs e) {
            CheckForUpdateCompletedEventHandler handler = (CheckForUpdateCompletedEventHandler)Events[EventInstallCompletedNotifier];
            if (handler != null) handler(this, e);
        }

        [
        LocalizedDescription("Event_DownloadUpdateProgressChanged")
        ]
        public event DownloadUpdateProgressChangedEventHandler DownloadUpdateProgressChanged {
            // Goes through activeEventHandlers, so a subscription made while a dialog runs is
            // parked with the others and becomes active when the section ends.
            add {
                activeEventHandlers.AddHandler(EventDownloadProgressChanged, value);
            }
            remove {
                activeEventHandlers.RemoveHandler(EventDownloadProgressChanged, value);
            }
        }

        [
        LocalizedDescription("Event_CheckForUpdateCompleted")
        ]
        public event CheckForUpdateCompletedEventHandler CheckForUpdateCompleted {
            add {
                activeEventHandlers.AddHandler(EventCheckForUpdateCompleted, value);
            }
            remove {
                activeEventHandlers.RemoveHandler(EventCheckForUpdateCompleted, value);
            }
        }

        [
        LocalizedDescription("Event_DownloadUpdateCompleted")
        ]
        public event AsyncCompletedEventHandler DownloadUpdateCompleted {
            add {
                activeEventHandlers.AddHandler(EventDownloadCompleted, value);
            }
            remove {
                activeEventHandlers.RemoveHandler(EventDownloadCompleted, value);
            }
        }

        [
        LocalizedDescription("Event_UpdateStarting"),
        ]
        public event UpdateStartingEventHandler UpdateStarting {
            // Stored directly in Events, because apply-time events are not part of the dialog
            // swap.
            add {
                Events.AddHandler(EventUpdateStarting, value);
            }
            remove {
                Events.RemoveHandler(EventUpdateStarting, value);
            }
        }

        [
        LocalizedDescription("Event_UpdateFound"),
        ]
        public event UpdateFoundEventHandler UpdateFound {
            add {
                Events.AddHandler(EventUpdateFound, value);
            }
            remove {
                Events.RemoveHandler(EventUpdateFound, value);
            }
        }

        [
        LocalizedDescription("Event_UpdateDialogShowing")
        ]
        public event UpdateDialogShowingEventHandler UpdateDialogShowing {
            add {
                Events.AddHandler(EventUpdateDialogShowing, value);
            }
            remove {
                Events.RemoveHandler(EventUpdateDialogShowing, value);
            }
        }

        /// <summary>
        /// Uses the same key as the public event but adds directly to Events. A handler added here
        /// during a dialog section is overwritten when leaveEventSection restores the parked entry.
        /// </summary>
        internal event CheckForUpdateCompletedEventHandler CheckForUpdateCompletedInternal {
            add {
                Events.AddHandler(EventCheckForUpdateCompleted, value);
            }
            remove {
                Events.RemoveHandler(EventCheckForUpdateCompleted, value);
            }
        }

        /// <summary>
        /// Adds the handler to Events, to the parked list when a section is active, and to
        /// routedEvents. It therefore survives both the swap into a dialog section and the restore
        /// afterwards.
        /// </summary>
        internal event CheckForUpdateCompletedEventHandler CheckForUpdateCompletedRouted {
            add {
                Events.AddHandler(EventCheckForUpdateCompleted, value);
                if (savedEvents != null) savedEvents.AddHandler(EventCheckForUpdateCompleted, value);
                if (routedEvents == null) routedEvents = new EventHandlerList();
                routedEvents.AddHandler(EventCheckForUpdateCompleted, value);
            }
            remove {
                Events.RemoveHandler(EventCheckForUpdateCompleted, value);
                if (savedEvents != null) savedEvents.RemoveHandler(EventCheckForUpdateCompleted, value);
                if (routedEvents != null)
                    routedEvents.RemoveHandler(EventCheckForUpdateCompleted, value);
            }
        }

        internal event AsyncCompletedEventHandler DownloadUpdateCompletedInternal {
            add {
                Events.AddHandler(EventDownloadCompleted, value);
            }
            remove {
                Events.RemoveHandler(EventDownloadCompleted, value);
            }
        }

        internal event AsyncCompletedEventHandler DownloadUpdateCompletedRouted {
            add {
                Events.AddHandler(EventDownloadCompleted, value);
                if (savedEvents != null) savedEvents.AddHandler(EventDownloadCompleted, value);
                if (routedEvents == null) routedEvents = new EventHandlerList();
                routedEvents.AddHandler(EventDownloadCompleted, value);
            }
            remove {
                Events.RemoveHandler(EventDownloadCompleted, value);
                if (savedEvents != null) savedEvents.RemoveHandler(EventDownloadCompleted, value);
                if (routedEvents != null)
                    routedEvents.RemoveHandler(EventDownloadCompleted, value);
            }
        }

        internal event DownloadUpdateProgressChangedEventHandler DownloadProgressInternal {
            add {
                Events.AddHandler(EventDownloadProgressChanged, value);
            }
            remove {
                Events.RemoveHandler(EventDownloadProgressChanged, value);
            }
        }

        internal event DownloadUpdateProgressChangedEventHandler DownloadProgressRouted {
            add {
                Events.AddHandler(EventDownloadProgressChanged, value);
                if (savedEvents != null) savedEvents.AddHandler(EventDownloadProgressChanged, value);
                if (routedEvents == null) routedEvents = new EventHandlerList();
                routedEvents.AddHandler(EventDownloadProgressChanged, value);
            }
            remove {
                Events.RemoveHandler(EventDownloadProgressChanged, value);
                if (savedEvents != null) savedEvents.RemoveHandler(EventDownloadProgressChanged, value);
                if (routedEvents != null)
                    routedEvents.RemoveHandler(EventDownloadProgressChanged, value);
            }
        }

        internal event PropertyChangedEventHandler PropertyChangedInternal {
            add {
                Events.AddHandler(EventPropertyChanged, value);
            }
            remove {
                Events.RemoveHandler(EventPropertyChanged, value);
            }
        }

        internal event EventHandler UpdatesChangedInternal {
            add {
                Events.AddHandler(EventUpdatesChanged, value);
            }
            remove {
                Events.RemoveHandler(EventUpdatesChanged, value);
            }
        }

        internal event EventHandler CurrentUpdateChangedInternal {
            add {
                Events.AddHandler(EventCurrentUpdateChanged, value);
            }
            remove {
                Events.RemoveHandler(EventCurrentUpdateChanged, value);
            }
        }

        internal event EventHandler StateChangedInternal {
            add {
                Events.AddHandler(EventStateChanged, value);
            }
            remove {
                Events.RemoveHandler(EventStateChanged, value);
            }
        }

        internal event CheckForUpdateCompletedEventHandler CheckCompletedNotifier {
            add {
                Events.AddHandler(EventCheckCompletedNotifier, value);
            }
            remove {
                Events.RemoveHandler(EventCheckCompletedNotifier, value);
            }
        }

        internal event AsyncCompletedEventHandler DownloadCompletedNotifier {
            add {
                Events.AddHandler(EventDownloadCompletedNotifier, value);
            }
            remove {
                Events.RemoveHandler(EventDownloadCompletedNotifier, value);
            }
        }

        internal event CheckForUpdateCompletedEventHandler InstallCompletedNotifier {
            add {
                Events.AddHandler(EventInstallCompletedNotifier, value);
            }
            remove {
                Events.RemoveHandler(EventInstallCompletedNotifier, value);
            }
        }

        /// <summary>
        /// Continuation of the download task. An event already disposed by the waiting using block
        /// is ignored.
        /// </summary>
        private void signalWaitEvent(Task task) {
            try {
                waitEvent.Set();
            } catch (ObjectDisposedException) { }
        }
    }
}
