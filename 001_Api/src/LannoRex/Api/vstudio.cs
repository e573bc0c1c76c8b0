using System.Windows.Forms;

internal static class AssemblyIdentity
{
    public const string ProductVersion = "6.0.0.105";
    public const string AssemblyVersion = "6.0.0.105";
    public const string PublicKeyToken = "28aeef7cc998407d";
    public const string PublicKeyData = "002400000480000094000000060200000024000052534131000400000100010093679691a4d8dfebd47976ff509ca18de09b2260c02c3c35773ea48dc489f66ff3ffc2679254978cecc378e3a79d3eaa0ba24418ab5b18cf0c25622875473f197b6403448a371c28c4aa6a5247b590921fb279fe784232ae26b4bce8644199f8da13fe0a6acacadc9cc13e83f80678c0b08e1fc600b1858b6de7e946f511d4bc";
}

[System.Flags]
internal enum ModeFlags
{
    None = 0,
    ReadOnly = 1,
    Hidden = 2,
}

internal enum AlignmentMode
{
    CloseCalled = 0,
    AppFocusChange = 1,
    Keyboard = 2,
}

internal delegate bool ChildWindowCallback(Control control, System.Drawing.Point point, nint lParam);

internal enum DisplayStyle
{
    None = 0, Idle = None, NoAction = None,
    Checking = 1, CheckingForUpdate = Checking,
    Downloading = 2, DownloadingUpdate = Downloading,
    Applying = 3, ApplyingUpdate = Applying,
}

internal enum ScaleMode
{
    File = 0,
    Memory = 1, Catalog = Memory,
    Update = 2, Full = Update,
}

internal interface IControlInvoker
{
    bool HasBeenDisposed { get; }

    bool Visible { get; }

    bool CanInvoke { get; }

    bool InvokeRequired { get; }

    System.IAsyncResult BeginInvoke(System.Delegate method, params object[] args);
}

internal enum LayoutMode
{
    Standard = 0,
    Elevated = 1,
    Service = 2,
}

internal enum ItemKind
{
    None = 0,
    Standard = 1,
    Restricted = 2,
    Blocked = 3,
    Full = 4,
    Snapshot = 5,
    Local = 6,
}

internal interface IPipeService
{
    void Start();
    void Stop();
}

internal interface IUpdateChecker : IPipeService
{
    System.Threading.Tasks.Task<PipeResponse> SendAsync(string request);
}

internal interface IUpdateNotifier : IPipeService
{
    string Id { get; }
    event System.EventHandler<ResultEventArgs> MessageReceived;

    event System.EventHandler<StatusEventArgs> Connected;

    event System.EventHandler<MessageEventArgs> Closed;
}

internal enum ProgressStage
{
    Preparing = 0,
    Transferring = 1,
    Verifying = 2,
    Finished = 3,
}

internal enum ErrorSeverity
{
    Info = 0,
    Warning = 1,
    Error = 2,
    File = 3,
}

internal enum UpdateState2
{
    Idle = 0,
    Checking = 1,
    NoUpdateAvailable = 2,
    Downloading = 3,
    ReadyToApply = 4,
    Updating = 5,
    Unchecked = 6,
    TerminatingInstance = 7,
}

internal interface IUpdateApplication
{
    string ApplicationName { get; }

    void ShowDetails();
    void StartCheck();
    void Cancel();
    void ApplyUpdate();
    event System.EventHandler StateChanged;
}

namespace LannoRex.Api
{
    /// <summary>
    /// Specifies how to apply the available update to the application.
    /// </summary>
    [System.Flags]
#pragma warning disable CA1714 // Flags enums should have plural names
    public enum ApplyUpdateOptions
#pragma warning restore CA1714 // Flags enums should have plural names
    {
        /// <summary>
        /// Do not use any options.
        /// </summary>
        None = 0,
        /// <summary>
        /// Update should <b>not</b> restart the original executable file when finished.
        /// </summary>
        NoRestart = 1,
        /// <summary>
        /// Do <b>not</b> display the update window when updating the application.
        /// </summary>
        NoUpdateWindow = 2,
        /// <summary>
        /// Do <b>not</b> shutdown the host application before updating.
        /// </summary>
        NoShutdown = 8,
        /// <summary>
        /// Automatically close the update window when the application finishes updating.
        /// </summary>
        AutoClose = 4,
        /// <summary>
        /// Wait until the update has completed before continuing.
        /// </summary>
        WaitForCompletion = 16,
        /// <summary>
        /// Do not delete the downloaded update file.
        /// </summary>
        KeepUpdateFile = 32,
    }

    /// <summary>
    /// Specifies the behavior of an <see cref="UpdateController"/> when used for UI binding.
    /// </summary>
    public enum ControllerDisplayMode
    {
        /// <summary>
        /// Indicates the <see cref="UpdateController"/> is bound to nothing.
        /// </summary>
        None,
        /// <summary>
        /// Indicates the <see cref="UpdateController"/> is bound to an image and a short status description.
        /// </summary>
        ImageAndShortText,
        /// <summary>
        /// Indicates the <see cref="UpdateController"/> is bound to an image.
        /// </summary>
        ImageOnly,
        /// <summary>
        /// Indicates the <see cref="UpdateController"/> is bound to a status description.
        /// </summary>
        LongTextOnly,
        /// <summary>
        /// Indicates the <see cref="UpdateController"/> is bound to a short status description.
        /// </summary>
        ShortTextOnly,
        /// <summary>
        /// Indicates the <see cref="UpdateController"/> is bound to an image and a status description.
        /// </summary>
        ImageAndLongText,
        /// <summary>
        /// Same as <see cref="ImageAndLongText"/> (the image sits before the text).
        /// </summary>
        LongTextAndTimer = ImageAndLongText,
        /// <summary>
        /// Same as <see cref="ImageAndShortText"/> (the image sits before the text).
        /// </summary>
        ShortTextAndTimer = ImageAndShortText,
        /// <summary>
        /// Same as <see cref="LongTextOnly"/>.
        /// </summary>
        TextOnly = LongTextOnly
    }

    /// <summary>
    /// Specifies the level of information to be presented on an <see cref="IUpdateErrorForm"/>.
    /// </summary>
    public enum ErrorDisplayLevel
    {
        /// <summary>
        /// Display a simple Exception.Message or the inner most exception message.
        /// </summary>
        ShowExceptionMessage,
        /// <summary>
        /// Hides all error details such as response text, exception and status text with only a summary message.
        /// </summary>
        HideAllDetails,
    }

    /// <summary>
    /// Represents the method responsible for handling the event that is raised when a check for an update has completed.
    /// </summary>
    /// <param name="sender"> The source of the event. </param>
    /// <param name="e">
    /// A <see cref="CheckForUpdateCompletedEventArgs"/> that contains the event data.
    /// </param>
    public delegate void CheckForUpdateCompletedEventHandler(object sender, CheckForUpdateCompletedEventArgs e);

    /// <summary>
    /// Represents the method responsible for handling the event that is raised when an update has been found to the current application.
    /// </summary>
    /// <param name="sender"> The source of the event. </param>
    /// <param name="e">
    /// A <see cref="UpdateFoundEventArgs"/> that contains the event data.
    /// </param>
    public delegate void UpdateFoundEventHandler(object sender, UpdateFoundEventArgs e);

    /// <summary>
    /// Represents the method responsible for handling the event that is raised prior to displaying the update dialog.
    /// </summary>
    /// <param name="sender"> The source of the event. </param>
    /// <param name="e"> A <see cref="UpdateDialogShowingEventArgs"/> that contains event data. </param>
    public delegate void UpdateDialogShowingEventHandler(object sender, UpdateDialogShowingEventArgs e);

    /// <summary>
    /// Represents the method responsible for handling the event that is raised before an update has been initiated.
    /// </summary>
    /// <param name="sender"> The source of the event. </param>
    /// <param name="e"> A <see cref="UpdateStartingEventArgs"/> that contains the event data. </param>
    public delegate void UpdateStartingEventHandler(object sender, UpdateStartingEventArgs e);

    /// <summary>
    /// Represents the method responsible for handling the event that is raised when the download progress of an update changes.
    /// </summary>
    /// <param name="sender"> The source of the event. </param>
    /// <param name="e"> A <see cref="DownloadUpdateProgressChangedEventArgs"/> that contains the event data. </param>
    public delegate void DownloadUpdateProgressChangedEventHandler(object sender, DownloadUpdateProgressChangedEventArgs e);

    /// <summary>
    /// Specifies the result of an update.
    /// </summary>
    public enum UpdateResult
    {
        /// <summary>
        /// Specifies the update succeeded.
        /// </summary>
        Success,
        /// <summary>
        /// Specifies the update failed.
        /// </summary>
        Failure,
        /// <summary>
        /// Specifies the update was cancelled
        /// </summary>
        Cancellation,
    }

    /// <summary>
    /// Specifies how many elevation steps should be taken to apply an application update.
    /// </summary>
    public enum UpdateElevationType
    {
        /// <summary>
        /// Specifies there should be no elevations while applying the update.
        /// </summary>
        None,
        /// <summary>
        /// Specifies the entire update process should be elevated by communicating with the 'LannoRex update service'.
        /// </summary>
        LannoRexUpdateService,
        /// <summary>
        /// Specifies the update helper should be elevated when starting the update process with a UAC prompt.
        /// </summary>
        Uac
    }

    /// <summary>
    /// Specifies the user's response to an asked question when starting an update.
    /// </summary>
    public enum UpdateStartingResponse
    {
        /// <summary>
        /// Indicates no response was specified.
        /// </summary>
        Unknown,
        /// <summary>
        /// Indicates the user chose to close the host application and continue the update.
        /// </summary>
        CloseAndUpdate,
        /// <summary>
        /// Indicates the user chose to continue the update without closing the host application.
        /// </summary>
        UpdateWithoutClosing,
        /// <summary>
        /// Indicates the user chose to cancel the update process.
        /// </summary>
        CancelUpdate
    }
}

namespace LannoRex.Api.Wpf
{
    /// <summary>
    /// Specifies the behavior of an UpdateControl when clicked.
    /// </summary>
    public enum UpdateControlClickAction
    {
        /// <summary>
        /// Attempt an application update when clicked.
        /// </summary>
        Update,
        /// <summary>
        /// Show windows showing extra details about the current state of the <see cref="UpdateController"/>.
        /// </summary>
        ShowDetailsForm,
        /// <summary>
        /// Do nothing when clicked.
        /// </summary>
        None,
    }

    /// <summary>
    /// Specifies the update state of the application.
    /// </summary>
    public enum UpdateState
    {
        /// <summary>
        /// Indicates there is nothing going on.
        /// </summary>
        Idle,
        /// <summary>
        /// Indicates the application is checking for new updates.
        /// </summary>
        Checking,
        /// <summary>
        /// Indicates there are no new updates for the application.
        /// </summary>
        NoUpdateAvailable,
        /// <summary>
        /// Indicates an update was found for the application and is being downloaded.
        /// </summary>
        Downloading,
        /// <summary>
        /// Indicates an update has been downloaded but is waiting for the apply command to be executed.
        /// </summary>
        ReadyToApply,
        /// <summary>
        /// Indicates an update is currently being applied.
        /// </summary>
        Updating,
    }
}
