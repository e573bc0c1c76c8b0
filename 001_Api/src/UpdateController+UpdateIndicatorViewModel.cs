/*
 * Keeps a bindable snapshot of an UpdateController's progress for a UI. The Controller setter
 * subscribes to the controller's events, and each handler maps check, download and install
 * outcomes onto an UpdateState2 value, an optional error and downloaded/total byte counts, raising
 * PropertyChanged for what changed. Status changes go through UpdateStatus and byte counts through
 * UpdateProgress, and both notify only on change. When the controller is idle with an undownloaded
 * current update, the view model starts the download itself. A second type, used at design time,
 * swaps designer attributes whose designer type cannot be resolved for the standard control
 * designer.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using LannoRex.Api;

internal sealed class UpdateViewModel : INotifyPropertyChanged
{
    /// <summary>
    /// Minimum milliseconds between two reported download progress updates; see
    /// UpdateController_DownloadProgressChanged.
    /// </summary>
    private const int ProgressDelay = 100;
    private UpdateController? updateController;
    private UpdateInformation? currentUpdate;
    /// <summary>
    /// Never reassigned, so the read-only adapter built over it in the constructor keeps reflecting
    /// each Clear and AddRange.
    /// </summary>
    private readonly List<UpdateInformation> availableUpdates;
    private ReadOnlyCollection<UpdateInformation> availableUpdatesAdapter;
    private UpdateState2 status;
    private Exception? exception;
    private long downloadedBytes;
    private long totalBytes;
    /// <summary>
    /// Times the gap since the last reported progress; null means nothing has been reported yet for
    /// the current download, so the next change is shown at once.
    /// </summary>
    private Stopwatch? sw;

    public UpdateViewModel()
    {
        this.availableUpdates = new List<UpdateInformation>();
        this.availableUpdatesAdapter = new ReadOnlyCollection<UpdateInformation>(this.availableUpdates);
    }

    public UpdateController? Controller
    {
        get
        {
            return this.updateController;
        }
        // Order matters: handlers are detached from the old controller before the field is
        // replaced, because UnsubscribeUpdateEvents works on the field.
        set
        {
            if (this.updateController == value)
            {
                return;
            }

            if (this.updateController != null)
            {
                this.UnsubscribeUpdateEvents();
            }

            this.updateController = value;

            // The update list, current update, byte counts and status are all rebuilt from the new
            // controller, so nothing from the previous one survives.
            this.availableUpdates.Clear();

            if (this.updateController is not null)
            {
                if (this.updateController.ChainedUpdates is not null)
                {
                    this.availableUpdates.AddRange(this.updateController.ChainedUpdates);
                }

                this.SubscribeUpdateEvents();
                this.currentUpdate = this.updateController.CurrentUpdate;
            }
            else
            {
                this.currentUpdate = null;
            }

            this.UpdateProgress(0, null);

            // May start a download when the new controller is idle with an undownloaded current
            // update.
            this.EvalRunningOperation();

            this.UpdateNotify(string.Empty);
        }
    }

    public Version? ControllerVersion
    {
        get
        {
            if (this.updateController is not null)
            {
                return this.updateController.Version;
            }
            else
            {
                return null;
            }
        }
    }

    public UpdateInformation? CurrentUpdate => this.currentUpdate;

    public ReadOnlyCollection<UpdateInformation> Updates => this.availableUpdatesAdapter;

    public UpdateState2 State => this.status;

    public Exception? LastError => this.exception;

    public long DownloadedBytes => this.downloadedBytes;

    public long TotalBytes => this.totalBytes;

    /// <summary>
    /// True only when an update is downloaded, no error is pending, a controller is set and its
    /// ApplyOptions lack NoShutdown; for example, ReadyToApply with NoShutdown set still gives
    /// false.
    /// </summary>
    public bool CanApplyUpdate()
    {
        if ((this.State == UpdateState2.ReadyToApply) && this.LastError is null)
        {
            if (this.Controller is null)
            {
                return false;
            }

            return ((this.Controller.ApplyOptions & ApplyUpdateOptions.NoShutdown) == 0);
        }
        else
        {
            return false;
        }
    }

    /// <summary>
    /// Derives the status from the controller's current state instead of from events, for use when
    /// a controller is attached; it clears the error without a notification, and the setter's final
    /// notification covers it.
    /// </summary>
    private void EvalRunningOperation()
    {
        this.exception = null;

        if (this.updateController is null)
        {
            this.status = UpdateState2.Idle;
        }
        else
        {
            switch (this.updateController.ControllerState)
            {
                // An idle controller is split by its current update: none gives Idle, an
                // undownloaded one starts a download under the Checking status, and a downloaded
                // one gives ReadyToApply.
                case DisplayStyle.None:
                    {
                        if ((this.updateController is null) || (this.updateController.CurrentUpdate is null))
                        {
                            this.status = UpdateState2.Idle;
                        }
                        else if (!this.updateController.CurrentUpdate.IsDownloaded)
                        {
                            this.status = UpdateState2.Checking;
                            this.DownloadCurrentUpdate();
                        }
                        else
                        {
                            this.status = UpdateState2.ReadyToApply;
                        }
                        break;
                    }

                case DisplayStyle.CheckingForUpdate:
                    {
                        this.status = UpdateState2.Checking;
                        break;
                    }

                case DisplayStyle.DownloadingUpdate:
                    {
                        this.status = UpdateState2.Downloading;
                        break;
                    }

                case DisplayStyle.ApplyingUpdate:
                    {
                        this.status = UpdateState2.Updating;
                        break;
                    }
            }
        }
    }

    /// <summary>
    /// Starts a check only when the controller is idle and not disposed; a call during a check,
    /// download or install does nothing.
    /// </summary>
    internal void StartCheck()
    {
        UpdateController? controller = this.updateController;
        if ((controller is not null) && (controller.ControllerState == DisplayStyle.None))
        {
            if (!this.updateController!.IsDisposed)
            {
                this.updateController.BeginCheckForUpdate(true);
            }
        }
    }

    /// <summary>
    /// Same guard as StartCheck; byte counts are reset first, so the new download's progress starts
    /// from zero against the recomputed total.
    /// </summary>
    private void DownloadCurrentUpdate()
    {
        UpdateController? updateController = this.updateController;
        if ((updateController is not null) && (updateController.ControllerState == DisplayStyle.None))
        {
            if (!this.updateController!.IsDisposed)
            {
                this.UpdateProgress(0, null);

                this.updateController.DownloadUpdateAsync();
            }
        }
    }

    private void UpdateController_UpdatesChanged(object? sender, EventArgs e)
    {
        this.UpdateNotify(ResourceStrings.GetString("", 60343));
    }

    /// <summary>
    /// Acts on a new current update only when the controller is idle and this view model is in a
    /// settled state (Idle, NoUpdateAvailable or ReadyToApply), so a change during a running check
    /// or download does not override that status.
    /// </summary>
    private void UpdateController_CurrentUpdateChanged(object? sender, EventArgs e)
    {
        UpdateInformation? previousUpdate = this.currentUpdate;
        this.currentUpdate = this.updateController!.CurrentUpdate;
        if (!ReferenceEquals(previousUpdate, this.currentUpdate))
        {
            this.UpdateNotify(ResourceStrings.GetString("", 60101));
        }

        if (this.updateController.ControllerState == DisplayStyle.None)
        {
            if (this.status is UpdateState2.Idle or UpdateState2.NoUpdateAvailable or UpdateState2.ReadyToApply)
            {
                if (this.currentUpdate is not null)
                {
                    if (this.currentUpdate.IsDownloaded)
                    {
                        this.UpdateStatus(UpdateState2.ReadyToApply, null);
                    }
                    else
                    {
                        this.UpdateStatus(UpdateState2.Checking, null);
                        this.DownloadCurrentUpdate();
                    }
                }
                else if (this.status == UpdateState2.ReadyToApply)
                {
                    // A removed update takes a ReadyToApply view back to Idle; Idle and
                    // NoUpdateAvailable stay as they are.
                    this.UpdateStatus(UpdateState2.Idle, null);
                }
            }
        }

        this.UpdateProgress(0, null);
    }

    /// <summary>
    /// Only the three busy controller states are mapped; a return to None is left to the completion
    /// handlers, which set the final status and error.
    /// </summary>
    private void UpdateController_StateChanged(object? sender, EventArgs e)
    {
        DisplayStyle state = this.updateController!.ControllerState;
        if (state == DisplayStyle.CheckingForUpdate)
        {
            this.UpdateStatus(UpdateState2.Checking, null);
        }
        else if (state == DisplayStyle.DownloadingUpdate)
        {
            this.UpdateStatus(UpdateState2.Downloading, null);
        }
        else if (state == DisplayStyle.ApplyingUpdate)
        {
            this.UpdateStatus(UpdateState2.Updating, null);
        }
    }

    private void UpdateController_CheckForUpdateCompleted(object? sender, CheckForUpdateCompletedEventArgs e)
    {
        UpdateInformation? previousUpdate = this.currentUpdate;
        this.currentUpdate = this.updateController!.CurrentUpdate;
        if (!ReferenceEquals(previousUpdate, this.currentUpdate))
        {
            this.UpdateNotify(ResourceStrings.GetString("", 59954));
        }

        // A check error is kept under status Checking; a found update (Result true) goes straight
        // to download, whose completion handler later sets the final status.
        if (e.Error is not null)
        {
            this.UpdateStatus(UpdateState2.Checking, e.Error);
        }
        else if (e.Cancelled)
        {
            this.UpdateStatus(UpdateState2.Idle, null);
        }
        else if (e.Result)
        {
            this.DownloadCurrentUpdate();
        }
        else
        {
            this.UpdateStatus(UpdateState2.NoUpdateAvailable, null);
        }
        this.UpdateProgress(0, null);
    }

    private void UpdateController_DownloadingCompleted(object? sender, System.ComponentModel.AsyncCompletedEventArgs e)
    {
        // Dropping the stopwatch makes the first progress event of the next download report at
        // once.
        this.sw = null;

        if (e.Error is not null)
        {
            // A DownloadException wrapping an IOException whose HResult equals one specific value
            // is shown as NoUpdateAvailable with no error. HResult is read by reflection,
            // including non-public members. Any other error keeps status Downloading and stores
            // the error.
            if ((e.Error is DownloadException) && ((e.Error.InnerException as IOException) is not null))
            {
                var hResultProperty = typeof(IOException).GetProperty(
                    "HResult",
                    BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.GetProperty);

                if (hResultProperty is not null)
                {
                    var hrObject = hResultProperty.GetValue(e.Error.InnerException, null);
                    if ((hrObject is int hr) && (hr == unchecked((int)0x80070020)))
                    {
                        UpdateStatus(UpdateState2.NoUpdateAvailable, null);
                        return;
                    }
                }
            }

            this.UpdateStatus(UpdateState2.Downloading, e.Error);
        }
        else if (e.Cancelled)
        {
            this.UpdateStatus(UpdateState2.Idle, null);
        }
        else
        {
            this.UpdateStatus(UpdateState2.ReadyToApply, null);
        }
    }

    /// <summary>
    /// A failed install keeps ReadyToApply but stores the error, which makes CanApplyUpdate false;
    /// a successful one clears the controller's current update and returns to Idle.
    /// </summary>
    private void OnInstallCompleted(object? sender, CheckForUpdateCompletedEventArgs e)
    {
        if (e.Error is not null)
        {
            this.UpdateStatus(UpdateState2.ReadyToApply, e.Error);
        }
        else if (e.Result)
        {
            this.updateController!.CurrentUpdate = null;

            this.UpdateStatus(UpdateState2.Idle, null);
        }
        else
        {
            this.UpdateStatus(UpdateState2.ReadyToApply, null);
        }
    }

    /// <summary>
    /// Throttles progress: an event with an unchanged byte count is ignored, and one arriving less
    /// than ProgressDelay ms after the last reported event is dropped; for example, events at 0, 40
    /// and 120 ms report the first and third.
    /// </summary>
    private void UpdateController_DownloadProgressChanged(object? sender, DownloadUpdateProgressChangedEventArgs e)
    {
        if (e.DownloadedBytes != this.downloadedBytes)
        {
            bool doUpdate = ((this.sw is null) || (this.sw.ElapsedMilliseconds >= ProgressDelay));
            if (doUpdate)
            {
                if (this.sw is null)
                {
                    this.sw = new Stopwatch();
                }

                // Restarting the clock here measures the next gap from this reported event rather
                // than from the first one.
                this.sw.Reset();
                this.sw.Start();

                // The event's own total is passed, so the sum over chained updates is not used
                // while a download reports progress.
                this.UpdateProgress(e.DownloadedBytes, e.TotalBytes);
            }
        }
    }

    /// <summary>
    /// A change to Chain rebuilds the update list and recomputes the total size before the name is
    /// forwarded; every other name is only forwarded.
    /// </summary>
    private void UpdateController_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName == "Chain")
        {
            this.availableUpdates.Clear();
            if (this.updateController!.ChainedUpdates is not null)
            {
                this.availableUpdates.AddRange(this.updateController!.ChainedUpdates);
            }

            this.UpdateProgress(0, null);
        }

        this.UpdateNotify(e.PropertyName);
    }

    /// <summary>
    /// Only CloseAndUpdate marks the view as Updating; the stored error is left untouched because
    /// UpdateStatus is bypassed.
    /// </summary>
    private void UpdateController_UpdateStarting(object? sender, UpdateStartingEventArgs e)
    {
        if (e.Response == UpdateStartingResponse.CloseAndUpdate)
        {
            this.status = UpdateState2.Updating;
            this.UpdateNotify("UpdateState");
        }
    }

    /// <summary>
    /// Must remove exactly the handlers SubscribeUpdateEvents adds, so a replaced controller stops
    /// changing this view model; both need a non-null controller field.
    /// </summary>
    private void UnsubscribeUpdateEvents()
    {
        this.updateController!.CheckForUpdateCompletedRouted -= this.UpdateController_CheckForUpdateCompleted;
        this.updateController.DownloadUpdateCompletedRouted -= this.UpdateController_DownloadingCompleted;
        this.updateController.UpdatesChangedInternal -= this.UpdateController_UpdatesChanged;
        this.updateController.CurrentUpdateChangedInternal -= this.UpdateController_CurrentUpdateChanged;
        this.updateController.DownloadProgressRouted -= this.UpdateController_DownloadProgressChanged;
        this.updateController.StateChangedInternal -= this.UpdateController_StateChanged;
        this.updateController.CheckCompletedNotifier -= this.UpdateController_CheckForUpdateCompleted;
        this.updateController.DownloadCompletedNotifier -= this.UpdateController_DownloadingCompleted;
        this.updateController.InstallCompletedNotifier -= this.OnInstallCompleted;
        this.updateController.PropertyChangedInternal -= this.UpdateController_PropertyChanged;
        this.updateController.UpdateStarting -= this.UpdateController_UpdateStarting;
    }

    private void SubscribeUpdateEvents()
    {
        this.updateController!.CheckForUpdateCompletedRouted += this.UpdateController_CheckForUpdateCompleted;
        this.updateController.DownloadUpdateCompletedRouted += this.UpdateController_DownloadingCompleted;
        this.updateController.UpdatesChangedInternal += this.UpdateController_UpdatesChanged;
        this.updateController.CurrentUpdateChangedInternal += this.UpdateController_CurrentUpdateChanged;
        this.updateController.DownloadProgressRouted += this.UpdateController_DownloadProgressChanged;
        this.updateController.StateChangedInternal += this.UpdateController_StateChanged;
        this.updateController.CheckCompletedNotifier += this.UpdateController_CheckForUpdateCompleted;
        this.updateController.DownloadCompletedNotifier += this.UpdateController_DownloadingCompleted;
        this.updateController.InstallCompletedNotifier += this.OnInstallCompleted;
        this.updateController.PropertyChangedInternal += this.UpdateController_PropertyChanged;
        this.updateController.UpdateStarting += this.UpdateController_UpdateStarting;
    }

    /// <summary>
    /// With no total given, the total is the sum of FileSize over the chained updates, else the
    /// current update's FileSize, else 0; for example, chained updates of 3000 and 2000 bytes give
    /// 5000.
    /// </summary>
    private void UpdateProgress(long downloadedBytes, long? totalBytes)
    {
        if (!totalBytes.HasValue)
        {
            long ttlBytes = 0;
            if (this.updateController is not null)
            {
                if (this.updateController.ChainedUpdates is not null)
                {
                    foreach (UpdateInformation ui in this.updateController.ChainedUpdates)
                    {
                        ttlBytes += ui.FileSize;
                    }
                }
                else if (this.currentUpdate is not null)
                {
                    ttlBytes = this.currentUpdate.FileSize;
                }
            }

            totalBytes = ttlBytes;
        }

        // Each count is stored and announced only when it differs, so repeated resets to 0 raise
        // nothing.
        if (downloadedBytes != this.downloadedBytes)
        {
            this.downloadedBytes = downloadedBytes;
            this.UpdateNotify("BytesDownloaded");
        }

        if (totalBytes != this.totalBytes)
        {
            this.totalBytes = totalBytes.Value;
            this.UpdateNotify("TotalBytes");
        }
    }

    private void UpdateNotify(string propertyName)
    {
        this.OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    /// <summary>
    /// Replaces status and error together and announces each only if it changed; the error is
    /// compared by reference, so a new exception object counts as a change.
    /// </summary>
    void UpdateStatus(UpdateState2 newStatus, Exception? ex)
    {
        Exception? oldException = this.exception;
        UpdateState2 oldStatus = this.status;

        this.exception = ex;
        this.status = newStatus;

        if (this.status != oldStatus)
        {
            this.UpdateNotify("UpdateState");
        }

        if (this.exception != oldException)
        {
            this.UpdateNotify("Error");
        }
    }

    private void OnPropertyChanged(PropertyChangedEventArgs e)
    {
        // Copying the delegate first means a handler removed on another thread between the check
        // and the call cannot leave a null delegate to invoke.
        PropertyChangedEventHandler? eh = this.PropertyChanged;
        if (eh is not null)
        {
            eh(this, e);
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;

}

/// <summary>
/// Hands the design-time descriptor only to sited controls from UpdateController's assembly; other
/// types and unsited controls get the parent provider's descriptor.
/// </summary>
internal class DesignTimeDescriptionProvider : TypeDescriptionProvider
{
    internal DesignTimeDescriptionProvider(TypeDescriptionProvider parent)
        : base(parent)
    {
    }

    public override ICustomTypeDescriptor GetTypeDescriptor(Type objectType, object? instance)
    {
        if (objectType.Assembly == typeof(UpdateController).Assembly)
        {
            Control? control = instance as Control;
            if (control is not null && control.Site is not null)
            {
                // At design time
                return new DesignTimeTypeDescriptor(base.GetTypeDescriptor(objectType, instance), control);
            }
        }

        return base.GetTypeDescriptor(objectType, instance);
    }

    sealed class DesignTimeTypeDescriptor : CustomTypeDescriptor
    {
        /// <summary>
        /// Static, so the lookup results and their lock are shared by every descriptor; the cache
        /// maps a designer type name to whether the site could resolve it.
        /// </summary>
        private static object syncLock = new object();
        private static Dictionary<string, bool> typeCache = new Dictionary<string, bool>();

        IServiceProvider? site;
        internal DesignTimeTypeDescriptor(ICustomTypeDescriptor parent, IComponent control)
            : base(parent)
        {
            if (control is null)
                return;

            this.site = control.Site;
        }

        /// <summary>
        /// Keeps each attribute except IDesigner-based DesignerAttributes whose designer type the
        /// site's type resolution service cannot load; those are replaced by the standard
        /// ControlDesigner.
        /// </summary>
        public override AttributeCollection GetAttributes()
        {
            AttributeCollection baseAttrs = base.GetAttributes();
            List<Attribute> attrs = new List<Attribute>();
            foreach (Attribute attr in baseAttrs)
            {
                DesignerAttribute? dsa = attr as DesignerAttribute;
                if (dsa is not null && dsa.DesignerBaseTypeName.StartsWith("System.ComponentModel.Design.IDesigner", StringComparison.Ordinal))
                {
                    lock (syncLock)
                    {
                        bool hasType;

                        if (!typeCache.ContainsKey(dsa.DesignerTypeName))
                        {
                            ITypeResolutionService? trs = null;
                            if (this.site is not null)
                            {
                                trs = this.site.GetService(typeof(ITypeResolutionService)) as ITypeResolutionService;
                            }
                            else
                            {
                                trs = null;
                            }

                            // Without a type resolution service nothing is cached, so the name is
                            // retried on the next call and the original attribute is kept
                            // meanwhile.
                            if (trs is not null)
                            {
                                typeCache[dsa.DesignerTypeName] = (trs.GetType(dsa.DesignerTypeName) is not null);
                            }
                        }

                        if (typeCache.TryGetValue(dsa.DesignerTypeName, out hasType) && !hasType)
                        {
                            DesignerAttribute nattr =
                                new DesignerAttribute("System.Windows.Forms.Design.ControlDesigner, System.Design");

                            attrs.Add(nattr);
                            continue;
                        }
                    }
                }

                attrs.Add(attr);
            }

            return new AttributeCollection(attrs.ToArray());
        }
    }
}
