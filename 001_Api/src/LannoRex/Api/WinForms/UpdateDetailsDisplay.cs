/*
 * Hosts an update notification panel inside a user control and drives an automatic update check
 * through an UpdateController. The constructor wires a view model, a status button and the inner
 * panel, then listens to view model property changes to raise UpdateReady or to start or stop a
 * periodic recheck timer. Several triggers call PerformInitialUpdateCheck: handle creation,
 * visibility changes, EndInit, and the AutoStart and UpdateController setters. The first check
 * starts only once the control is out of BeginInit/EndInit, outside design mode, with a handle,
 * visible, and with an idle controller. Appearance properties are forwarded to the inner panel or
 * status button, and its change events are re-raised as this control's own.
 */
namespace LannoRex.Api.WinForms
{
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Diagnostics.CodeAnalysis;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Globalization;
    using System.Windows.Forms;
    using LannoRex.Api.Properties;

    /// <summary>
    /// Represents a user control that displays whether new updates are available to the application.
    /// </summary>
    [DefaultEvent(nameof(CloseRequested)), LocalizedDescription("UpdateDetailsDisplay_ToolboxDescription")]
    [ToolboxBitmap(typeof(UpdateDetailsDisplay), "UpdateDetailsDisplayIcon.png")]
    public class UpdateDetailsDisplay : UserControl, IUpdateApplication, ISupportInitialize
    {
        /// <summary>
        /// Converts RecheckDelayMinutes to the millisecond Interval of the WinForms Timer: 5
        /// minutes becomes 5 * 60000 = 300000 ms.
        /// </summary>
        private const Int32 RecheckDelayTimeScale = 60000;

        /// <summary>
        /// Keys into the Component.Events handler list; each event's add, remove and raise code
        /// must use the same key object.
        /// </summary>
        private static readonly Object EventUpdateReady;
        private static readonly Object EventCloseRequested;
        private static readonly Object EventUpdateManagerChanged;

        private readonly UpdateViewModel viewModel;
        private readonly StatusButton statusButton;
        private Boolean autoStart;
        private Timer? recheckTimer;
        /// <summary>
        /// Sentinel object kept in step with recheckTimer.Tag; RecheckTimer_Tick only acts when the
        /// raising timer's Tag is this exact object.
        /// </summary>
        private Object? recheckTimerTag;
        private ApplyUpdateOptions applyUpdateOptions;
        /// <summary>
        /// Created lazily by InitialSharedProperties; ApplyUpdate reads the field directly, so it
        /// stays null if the property was never read.
        /// </summary>
        private IDictionary? initialSharedProperties;
        private String applicationName;
        private Boolean initializing;
        /// <summary>
        /// Set once the first automatic check has started and never cleared here, so
        /// PerformInitialUpdateCheck starts at most one check per instance.
        /// </summary>
        private Boolean initialCheckPerformed;
        /// <summary>
        /// Inner panel minimum size plus this control's border, computed by SetupMinimumSize and
        /// enforced by SetBoundsCore; it is 0 x 0 until first computed, so no clamping happens
        /// before then.
        /// </summary>
        private Size minimumExtendedSize;
        private readonly UpdateNotificationPanel contentDisplay;
        /// <summary>
        /// Re-entrancy flags for the four forwarded change handlers, set only while the matching
        /// base event is being raised.
        /// </summary>
        private Boolean raisingContextMenuStripChanged;
        private Boolean raisingContextMenuStripChangedAgain;
        private Boolean raisingBackgroundImageChanged;
        private Boolean raisingBackgroundImageLayoutChanged;
        private Int32 preferredContentWidth;

        /// <summary>
        /// Creates the event keys and registers DesignTimeDescriptionProvider for this type,
        /// wrapping whatever provider is registered when the type is first used.
        /// </summary>
        [SuppressMessage("Performance", "CA1810:Initialize reference type static fields inline", Justification = "Events are keyed, so must be instantiated in the constructor.")]
        static UpdateDetailsDisplay()
        {
            EventUpdateReady = new Object();
            EventCloseRequested = new Object();
            EventUpdateManagerChanged = new Object();

            // AddProvider places the new provider on top for this type, so later TypeDescriptor
            // queries on this control pass through it.
            TypeDescriptor.AddProvider(new DesignTimeDescriptionProvider(TypeDescriptor.GetProvider(typeof(UpdateDetailsDisplay))), typeof(UpdateDetailsDisplay));
        }

        private IContainer? components = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="UpdateDetailsDisplay"/> class.
        /// </summary>
        public UpdateDetailsDisplay()
        {
            this.applicationName = String.Empty;
            // The view model, status button and inner panel are built before InitializeComponent,
            // because the designer code sets Size, which runs SetBoundsCore and DefaultSize, and
            // those read contentDisplay.
            this.viewModel = new UpdateViewModel();
            this.statusButton = new StatusButton();
            this.contentDisplay = new UpdateNotificationPanel(this.viewModel, this.statusButton, this);
            this.contentDisplay.PrimaryButtonVisible = false;
            // The panel owns the background image and context menu, so its change events are
            // forwarded as this control's events through the handlers below.
            this.contentDisplay.BackgroundImageLayoutChanged += this.ContentDisplay_BackgroundImageLayoutChanged;
            this.contentDisplay.BackgroundImageChanged += this.ContentDisplay_BackgroundImageChanged;
            this.contentDisplay.ContextMenuStripChanged += this.ContentDisplay_ContextMenuStripChanged;
            this.contentDisplay.ContextMenuStripChanged += this.ContentDisplay_ContextMenuStripChangedAgain;
            this.contentDisplay.WidthChanged += this.ContentDisplay_PreferredWidthChanged;
            // Seeds the stored width before any WidthChanged notification arrives.
            this.preferredContentWidth = this.contentDisplay.Width;
            this.contentDisplay.CloseRequested += this.ContentDisplay_CloseRequested;

            this.InitializeComponent();
            // The panel is added and docked before SetupMinimumSize, which measures the border as
            // Width minus ClientSize.Width.
            this.Controls.Add(this.contentDisplay);
            this.contentDisplay.Dock = DockStyle.Fill;
            this.SetupMinimumSize();

            this.autoStart = true;
            // Subscribed last, so view model changes are handled only once every field is
            // assigned.
            this.viewModel.PropertyChanged += this.ApplicationUpdate_PropertyChanged;
        }

        /// <summary>
        /// Keeps the latest width value reported by the inner panel.
        /// </summary>
        private void ContentDisplay_PreferredWidthChanged(Object? sender, ValueEventArgs e) =>
            this.preferredContentWidth = e.Value;

        private void ContentDisplay_CloseRequested(Object? sender, EventArgs e) =>
            this.OnCloseRequested(EventArgs.Empty);

        /// <summary>
        /// Re-raises the panel's ContextMenuStripChanged as this control's event; the flag drops
        /// any nested call made while the event is being raised.
        /// </summary>
        private void ContentDisplay_ContextMenuStripChanged(Object? sender, EventArgs e)
        {
            if (this.raisingContextMenuStripChanged == true)
            {
                return;
            }

            try
            {
                this.raisingContextMenuStripChanged = true;
                this.OnContextMenuStripChanged(e);
            }
            finally
            {
                // Cleared in finally, so an exception thrown by a subscriber does not leave the
                // event suppressed for good.
                this.raisingContextMenuStripChanged = false;
            }
        }

        private void ContentDisplay_ContextMenuStripChangedAgain(Object? sender, EventArgs e)
        {
            if (this.raisingContextMenuStripChangedAgain == true)
            {
                return;
            }

            try
            {
                this.raisingContextMenuStripChangedAgain = true;
                this.OnContextMenuStripChanged(e);
            }
            finally
            {
                this.raisingContextMenuStripChangedAgain = false;
            }
        }

        /// <summary>
        /// Same guarded forwarding as the context menu handler, for the BackgroundImage property
        /// that lives on the panel.
        /// </summary>
        private void ContentDisplay_BackgroundImageChanged(Object? sender, EventArgs e)
        {
            if (this.raisingBackgroundImageChanged == true)
            {
                return;
            }

            try
            {
                this.raisingBackgroundImageChanged = true;
                this.OnBackgroundImageChanged(e);
            }
            finally
            {
                this.raisingBackgroundImageChanged = false;
            }
        }

        /// <summary>
        /// Guarded forwarding for BackgroundImageLayout, which is also stored on the panel.
        /// </summary>
        private void ContentDisplay_BackgroundImageLayoutChanged(Object? sender, EventArgs e)
        {
            if (this.raisingBackgroundImageLayoutChanged == true)
            {
                return;
            }

            try
            {
                this.raisingBackgroundImageLayoutChanged = true;
                this.OnBackgroundImageLayoutChanged(e);
            }
            finally
            {
                this.raisingBackgroundImageLayoutChanged = false;
            }
        }

        /// <summary>
        /// Releases all resources used by this <see cref="UpdateDetailsDisplay"/>.
        /// </summary>
        /// <param name="disposing"><see langword="true"/> to release both managed and unmanaged resources; <see langword="false"/> to release only unmanaged resources.</param>
        protected override void Dispose(Boolean disposing)
        {
            if (disposing == true)
            {
                // The recheck timer is disposed through DisposeRecheckTimer so its Tick handler is
                // detached first.
                this.contentDisplay?.Dispose();
                this.DisposeRecheckTimer();
                this.components?.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Handles every view model property change, choosing between raising UpdateReady and
        /// re-evaluating the recheck timer.
        /// </summary>
        private void ApplicationUpdate_PropertyChanged(Object? sender, PropertyChangedEventArgs e)
        {
            // Marshals to the UI thread with a synchronous Invoke; if no handle exists yet, Invoke
            // cannot be used and the handler runs on the calling thread.
            if (this.InvokeRequired == true && this.IsHandleCreated == true)
            {
                this.Invoke(new PropertyChangedEventHandler(this.ApplicationUpdate_PropertyChanged), sender, e);
                return;
            }

            // UpdateReady is raised only for an UpdateState change that ends in ReadyToApply with
            // no LastError; in that case the timer is not re-evaluated.
            if (e.PropertyName == "UpdateState" && this.viewModel.LastError == null && this.viewModel.State == UpdateState2.ReadyToApply)
            {
                this.OnUpdateReady();
            }
            else
            {
                // Any other property change, including UpdateState changes to other states,
                // decides again whether the timer should run.
                this.EnableOrDisableAutomaticRechecking();
            }
        }

        /// <summary>
        /// Derives the outer minimum from the panel minimum plus the border and grows the control
        /// if it is now smaller.
        /// </summary>
        private void SetupMinimumSize()
        {
            // Example: a panel minimum of 200 x 150 with a 2-pixel border on each side gives Width
            // - ClientSize.Width = 4, so the minimum is 204 x 154.
            this.minimumExtendedSize = new Size(this.contentDisplay.MinimumSize.Width + (this.Width - this.ClientSize.Width), this.contentDisplay.MinimumSize.Height + (this.Height - this.ClientSize.Height));
            var oldHeight = this.Height;
            var newHeight = this.minimumExtendedSize.Height;

            // The control only grows here; a control already larger than the minimum keeps its
            // size.
            if (oldHeight < newHeight || this.Width < this.minimumExtendedSize.Width)
            {
                // SetBounds goes through SetBoundsCore, which clamps to minimumExtendedSize again.
                this.SetBounds(this.Left, this.Top, Math.Max(this.Width, this.minimumExtendedSize.Width), Math.Max(this.Height, this.minimumExtendedSize.Height), BoundsSpecified.Size);
                this.Invalidate();
            }
        }

        #region Shadowed Control Properties

        /// <inheritdoc cref="Control.BackgroundImage"/>
        public override Image BackgroundImage
        {
            // Stored on the panel, so the value and its change events come from the panel, not
            // from this control.
            get => this.contentDisplay.BackgroundImage;
            set => this.contentDisplay.BackgroundImage = value;
        }

        /// <inheritdoc cref="Control.BackgroundImageLayout"/>
        public override ImageLayout BackgroundImageLayout
        {
            get => this.contentDisplay.BackgroundImageLayout;
            set => this.contentDisplay.BackgroundImageLayout = value;
        }

        /// <inheritdoc cref="Control.BackColor"/>
        public override Color BackColor
        {
            get => base.BackColor;

            set
            {
                // Applied to both this control and the panel; the getter reads only this control's
                // value.
                base.BackColor = value;
                this.contentDisplay.BackColor = value;
            }
        }

        /// <inheritdoc cref="Control.ForeColor"/>
        public override Color ForeColor
        {
            get => base.ForeColor;

            set
            {
                base.ForeColor = value;
                this.contentDisplay.ForeColor = value;
            }
        }

        /// <inheritdoc cref="Control.ContextMenuStrip"/>
        public override ContextMenuStrip? ContextMenuStrip
        {
            // The menu belongs to the panel, which fills this control, so right-clicks over the
            // panel show it.
            get => this.contentDisplay.ContextMenuStrip;
            set => this.contentDisplay.ContextMenuStrip = value;
        }

        /// <inheritdoc cref="Control.Font"/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override Font Font { get => base.Font; set => base.Font = value; }

        /// <summary>
        /// Shown as DetailTextColor but stored as the panel's HighlightColor.
        /// </summary>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_DetailTextColor")]
        [DefaultValue(typeof(Color), nameof(SystemColors.Highlight))]
        public Color DetailTextColor
        {
            get => this.contentDisplay.HighlightColor;
            set => this.contentDisplay.HighlightColor = value;
        }

        #endregion

        #region Helper Control Overridden Properties

        /// <inheritdoc cref="UserControl.DefaultSize"/>
        protected override Size DefaultSize => this.contentDisplay is not null ? this.contentDisplay.MinimumSize : base.MinimumSize;

        #endregion

        /// <inheritdoc cref="Control.SetBoundsCore(int, int, int, int, BoundsSpecified)"/>
        protected override void SetBoundsCore(Int32 x, Int32 y, Int32 width, Int32 height, BoundsSpecified specified)
        {
            // Every resize, including those from the designer and docking, is clamped so neither
            // dimension falls below minimumExtendedSize; for example a request for 100 x 300
            // against 204 x 154 becomes 204 x 300.
            base.SetBoundsCore(
                x,
                y,
                Math.Max(this.minimumExtendedSize.Width, width),
                Math.Max(this.minimumExtendedSize.Height, height),
                specified);
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ApplicationName")]
        public String ApplicationName
        {
            get => this.applicationName;
            set
            {
                this.applicationName = value;
                // Raises IUpdateApplication.StateChanged on every assignment, even when the value
                // is unchanged.
                this.OnUpdateManagerChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// ShouldSerializeX and ResetX methods are found by name through reflection by the
        /// designer; here an empty or null name counts as the default and is not written out.
        /// </summary>
        private Boolean ShouldSerializeApplicationName() => !String.IsNullOrEmpty(this.applicationName);

        private void ResetApplicationName() => this.applicationName = String.Empty;

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_SummaryCustomText")]
        public String? SummaryCustomText
        {
            get => this.contentDisplay.SummaryText;
            set => this.contentDisplay.SummaryText = value;
        }

        private Boolean ShouldSerializeSummaryCustomText() => !String.IsNullOrEmpty(this.contentDisplay.SummaryText);

        private void ResetSummaryCustomText() => this.contentDisplay.SummaryText = null;

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_SummaryCustomHtml")]
        public String? SummaryCustomHtml
        {
            get => this.contentDisplay.SummaryHtml;
            set => this.contentDisplay.SummaryHtml = value;
        }

        private Boolean ShouldSerializeSummaryCustomHtml() => !String.IsNullOrEmpty(this.contentDisplay.SummaryHtml);

        private void ResetSummaryCustomHtml() => this.contentDisplay.SummaryHtml = null;

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyImageLarge")]
        public Image? ReadyToApplyImageLarge
        {
            // The getter returns the first frame of the status button's frame set, while the
            // setter assigns the image; the panel is refreshed after each change so it shows the
            // new image.
            get => this.statusButton.ReadyToApplyLargeFrames.GetFrame(0);
            set
            {
                this.statusButton.ReadyToApplyImageLarge = value;
                this.contentDisplay.RefreshContent();
            }
        }

        /// <summary>
        /// Serialized only when an image was explicitly assigned, judged by the stored image rather
        /// than by the frame returned from the getter.
        /// </summary>
        private Boolean ShouldSerializeReadyToApplyImageLarge() => this.statusButton.ReadyToApplyImageLarge is not null;

        private void ResetReadyToApplyImageLarge()
        {
            this.statusButton.ReadyToApplyImageLarge = null;
            this.contentDisplay.RefreshContent();
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateImageLarge")]
        public Image? NoUpdateImageLarge
        {
            // Same pattern as ReadyToApplyImageLarge for the no-update state.
            get => this.statusButton.NoUpdateLargeFrames.GetFrame(0);
            set
            {
                this.statusButton.NoUpdateImageLarge = value;
                this.contentDisplay.RefreshContent();
            }
        }

        private Boolean ShouldSerializeNoUpdateImageLarge() => this.statusButton.NoUpdateImageLarge is not null;

        private void ResetNoUpdateImageLarge()
        {
            this.statusButton.NoUpdateImageLarge = null;
            this.contentDisplay.RefreshContent();
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyCustomText")]
        public String? ReadyToApplyCustomText
        {
            get => this.statusButton.ReadyToApplyCustomText;
            set
            {
                // The text is kept on the status button, and the panel is refreshed so it picks up
                // the change.
                this.statusButton.ReadyToApplyCustomText = value;
                this.contentDisplay.RefreshContent();
            }
        }

        private Boolean ShouldSerializeReadyToApplyCustomText() => !String.IsNullOrEmpty(this.statusButton.ReadyToApplyCustomText);

        private void ResetReadyToApplyCustomText()
        {
            this.statusButton.ReadyToApplyCustomText = null;
            this.contentDisplay.RefreshContent();
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateCustomText")]
        public String? NoUpdateCustomText
        {
            get => this.statusButton.NoUpdateCustomText;
            set
            {
                this.statusButton.NoUpdateCustomText = value;
                this.contentDisplay.RefreshContent();
            }
        }

        private Boolean ShouldSerializeNoUpdateCustomText() => !String.IsNullOrEmpty(this.statusButton.NoUpdateCustomText);

        private void ResetNoUpdateCustomText()
        {
            this.statusButton.NoUpdateCustomText = null;
            this.contentDisplay.RefreshContent();
        }

        [DefaultValue(false)]
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_ShowCloseButton")]
        public Boolean ShowCloseButton
        {
            // The panel's primary button serves as the close button; the constructor hides it,
            // matching the default of false.
            get => this.contentDisplay.PrimaryButtonVisible;
            set => this.contentDisplay.PrimaryButtonVisible = value;
        }

        [DefaultValue(true)]
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_ShowUpdateSummary")]
        public Boolean ShowUpdateSummary
        {
            get => this.contentDisplay.ExpandedLayout;
            set
            {
                this.contentDisplay.ExpandedLayout = value;
                // Switching layout can change the panel minimum size, so the outer minimum is
                // recomputed and the control may grow.
                this.SetupMinimumSize();
            }
        }

        [DefaultValue(true)]
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_AutoStart")]
        public Boolean AutoStart
        {
            get => this.autoStart;
            set
            {
                this.autoStart = value;
                // Turning AutoStart on can start the first check at once if every other condition
                // in PerformInitialUpdateCheck already holds.
                this.PerformInitialUpdateCheck();
            }
        }

        [DefaultValue(0)]
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_RecheckDelayMinutes")]
        public Int32 RecheckDelayMinutes
        {
            get
            {
                if (this.recheckTimer != null)
                {
                    // Derived from the timer interval rather than stored: 300000 ms / 60000 = 5;
                    // integer division drops any partial minute.
                    return this.recheckTimer.Interval / RecheckDelayTimeScale;
                }
                else
                {
                    // No timer means rechecking is off, reported as 0.
                    return 0;
                }
            }

            set
            {
                // Assigning the current value does nothing, so the timer is not restarted.
                if (value != this.RecheckDelayMinutes)
                {
#pragma warning disable CA1508 // Avoid dead conditional code
                    // The upper bound keeps value * 60000 within Int32: Int32.MaxValue / 60000 =
                    // 35791, so 35791 is accepted and 35792 throws.
                    if (value < 0 || value > Int32.MaxValue / RecheckDelayTimeScale)
                    {
                        throw new ArgumentOutOfRangeException(nameof(value), value, String.Format(CultureInfo.CurrentCulture, Resources.RecheckDelayMinutes_MaxValueExceeded, Int32.MaxValue / RecheckDelayTimeScale));
                    }
                    else if (value == 0)
                    {
                        // Zero turns rechecking off by disposing the timer, which also clears the
                        // tag.
                        if (this.recheckTimer is not null)
                        {
                            this.DisposeRecheckTimer();
                        }
                    }
                    else
                    {
                        if (this.recheckTimer == null)
                        {
                            // A new timer gets a fresh tag object shared with recheckTimerTag.
                            this.recheckTimerTag = new Object();
                            this.recheckTimer = new Timer();
                            this.recheckTimer.Tick += this.RecheckTimer_Tick;
                            this.recheckTimer.Tag = this.recheckTimerTag;
                        }
                        else
                        {
                            // An existing timer is stopped before its interval changes;
                            // StopRecheckTimer gives timer and field a new shared tag.
                            this.StopRecheckTimer();
                        }

                        this.recheckTimer.Interval = value * RecheckDelayTimeScale;
                        // The timer is started again only if the current state allows rechecking.
                        this.EnableOrDisableAutomaticRechecking();
                    }
#pragma warning restore CA1508 // Avoid dead conditional code
                }
            }
        } // Property: RecheckDelayMinutes

        [DefaultValue(typeof(ApplyUpdateOptions), nameof(ApplyUpdateOptions.None))]
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_ApplyUpdateOptions")]
        [Editor(typeof(ApplyUpdateOptionsEditor), typeof(UITypeEditor))]
        public ApplyUpdateOptions ApplyUpdateOptions
        {
            get => this.applyUpdateOptions;

            set
            {
#pragma warning disable CA1508 // Avoid dead conditional code
#pragma warning disable CA2265 // Do not compare Enum values to 0
                // Only values from 0 to 63 inclusive are accepted; for example 64 or -1 throws
                // InvalidEnumArgumentException.
                if (value < 0 || (Int32)value > 63)
                {
                    throw new InvalidEnumArgumentException(nameof(value), (Int32)value, typeof(ApplyUpdateOptions));
                }

                this.applyUpdateOptions = value;
#pragma warning restore CA2265 // Do not compare Enum values to 0
#pragma warning restore CA1508 // Avoid dead conditional code
            }
        }

        [DefaultValue(null)]
        [LocalizedCategory("Category_Data")]
        [LocalizedDescription("Description_UpdateController")]
        public UpdateController? UpdateController
        {
            get => this.viewModel.Controller;
            set
            {
                this.viewModel.Controller = value;
                // Setting a controller can start the first check; setting null leaves
                // PerformInitialUpdateCheck doing nothing.
                this.PerformInitialUpdateCheck();
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IDictionary InitialSharedProperties
        {
            get
            {
                // Reading the property creates an empty Hashtable, so callers can add entries
                // without a null check.
                if (this.initialSharedProperties == null)
                {
                    this.initialSharedProperties = new Hashtable();
                }

                return this.initialSharedProperties;
            }
        }

        /// <inheritdoc cref="Control.OnHandleCreated(EventArgs)"/>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            // A handle is one of the conditions for the first check, so creating it may start the
            // check.
            this.PerformInitialUpdateCheck();
        }

        /// <inheritdoc cref="Control.OnVisibleChanged(EventArgs)"/>
        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            // Becoming visible is another condition for the first check.
            this.PerformInitialUpdateCheck();
        }

        /// <summary>
        /// Starts the first automatic check once every condition holds; the callers fire in any
        /// order, and the conditions and initialCheckPerformed make the check start at most once.
        /// </summary>
        private void PerformInitialUpdateCheck()
        {
            // No check during BeginInit/EndInit, in the designer, or with AutoStart off.
            if (this.initializing == true
                || DesignModeDetector.IsInDesignMode(this) == true
                || this.autoStart == false)
            {
                return;
            }

            // The controller must have no current update and be in DisplayStyle.NoAction, and the
            // control needs a handle and must be visible.
            if (this.UpdateController != null
                && this.UpdateController.CurrentUpdate == null
                && this.UpdateController.ControllerState == DisplayStyle.NoAction
                && this.IsHandleCreated == true
                && this.Visible == true
                && this.initialCheckPerformed == false)
            {
                // Set before StartCheck, so a nested trigger during the call does not start a
                // second check.
                this.initialCheckPerformed = true;
                ((IUpdateApplication)this).StartCheck();
            }
        }

        /// <summary>
        /// Runs the timer only while no update is found and the controller is idle; in any other
        /// state an existing timer is stopped.
        /// </summary>
        private void EnableOrDisableAutomaticRechecking()
        {
            // Same gating as the first check, plus the view model must be in NoUpdateAvailable and
            // a timer must exist, that is, RecheckDelayMinutes is not 0.
            if (this.initializing == false
                && DesignModeDetector.IsInDesignMode(this) == false
                && this.autoStart == true
                && this.UpdateController != null
                && this.UpdateController.CurrentUpdate == null
                && this.UpdateController.ControllerState == DisplayStyle.NoAction
                && this.viewModel.State == UpdateState2.NoUpdateAvailable
                && this.recheckTimer is not null)
            {
                // Calling Start on a running WinForms Timer keeps it running.
                this.recheckTimer.Start();
            }
            else if (this.recheckTimer is not null)
            {
                this.StopRecheckTimer();
            }
        }

        #region Timer related methods

        /// <summary>
        /// Callers must ensure recheckTimer exists; the null-forgiving operator only silences the
        /// compiler.
        /// </summary>
        private void StopRecheckTimer()
        {
            this.recheckTimer!.Stop();
            // Timer Tag and recheckTimerTag always get the same new object, so the Tick comparison
            // keeps matching this timer.
            this.recheckTimerTag = new Object();
            this.recheckTimer.Tag = this.recheckTimerTag;
        }

        private void DisposeRecheckTimer()
        {
            if (this.recheckTimer is not null)
            {
                // The handler is detached before Dispose, so the timer no longer calls back into
                // this control.
                this.recheckTimer.Tick -= this.RecheckTimer_Tick;

                // Stop the timer
                this.recheckTimer.Stop();

                // Dispose the timer and set to null
                this.recheckTimer.Dispose();

                this.recheckTimer = null;

                // Clear the tag object
                this.recheckTimerTag = null;
            }
        }

        /// <summary>
        /// Starts a recheck on each tick from the current timer, but only from the
        /// NoUpdateAvailable or Idle state.
        /// </summary>
        private void RecheckTimer_Tick(Object? sender, EventArgs e)
        {
            // Only recheckTimer is subscribed to this handler, so the sender is always a Timer.
            var timer = (Timer)sender!;

            // Reference comparison against the sentinel object; after DisposeRecheckTimer the
            // field is null and matches no live timer's tag.
            if (timer.Tag == this.recheckTimerTag)
            {
                if (this.viewModel.State == UpdateState2.NoUpdateAvailable || this.viewModel.State == UpdateState2.Idle)
                {
                    ((IUpdateApplication)this).StartCheck();
                }
            }
        }

        #endregion

        private void OnUpdateReady() => this.OnUpdateReady(EventArgs.Empty);

        #region IUpdateApplication implementation

        /// <summary>
        /// Left empty; this control already shows the details itself.
        /// </summary>
        void IUpdateApplication.ShowDetails() { }

        /// <summary>
        /// Starts a check through the view model only when the controller exists, is in
        /// DisplayStyle.NoAction, and is not disposed; otherwise the call does nothing.
        /// </summary>
        void IUpdateApplication.StartCheck()
        {
            if (this.UpdateController != null
                && this.UpdateController.ControllerState == DisplayStyle.NoAction
                && this.UpdateController.IsDisposed == false)
            {
                this.viewModel.StartCheck();
            }
        }

        /// <summary>
        /// Cancels only while the controller reports it is busy.
        /// </summary>
        void IUpdateApplication.Cancel()
        {
            if (this.UpdateController != null
                && this.UpdateController.IsBusy == true)
            {
                this.UpdateController.CancelAsync();
            }
        }

        /// <summary>
        /// Applies a downloaded update with the configured options, only when the controller is
        /// idle and not disposed.
        /// </summary>
        void IUpdateApplication.ApplyUpdate()
        {
            if (this.UpdateController != null
                && this.UpdateController.CurrentUpdate != null
                && this.UpdateController.CurrentUpdate.IsDownloaded == true
                && this.UpdateController.ControllerState == DisplayStyle.NoAction
                && this.UpdateController.IsDisposed == false)
            {
                var sharedProperties = this.initialSharedProperties;
                // An empty dictionary is passed as null, so reading InitialSharedProperties
                // without adding entries sends nothing.
                if (sharedProperties != null && sharedProperties.Count == 0)
                {
                    sharedProperties = null;
                }

                // These four exception types are caught and ignored, so the call returns without
                // reporting them; other exceptions propagate to the caller.
                try
                {
                    this.UpdateController.ApplyUpdateCore(this.applyUpdateOptions, sharedProperties, true);
                }
                catch (InvalidOperationException) { }
                catch (InstanceShutdownException) { }
                catch (ValidationException) { }
                catch (UpdateException) { }
            }
        }

        #endregion

        /// <summary>
        /// Raises IUpdateApplication.StateChanged, whose handlers are stored under
        /// EventUpdateManagerChanged.
        /// </summary>
        private void OnUpdateManagerChanged(EventArgs e)
        {
            var handler = (EventHandler?)this.Events[EventUpdateManagerChanged];

            if (handler != null)
            {
                handler(this, e);
            }
        }

        /// <summary>
        /// Explicit interface event backed by the same key as OnUpdateManagerChanged.
        /// </summary>
        event EventHandler IUpdateApplication.StateChanged
        {
            add => this.Events.AddHandler(EventUpdateManagerChanged, value);
            remove => this.Events.RemoveHandler(EventUpdateManagerChanged, value);
        }

        #region ISupportInitialize Members

        /// <inheritdoc cref="ISupportInitialize.BeginInit"/>
        public void BeginInit() => this.initializing = true;

        /// <inheritdoc cref="ISupportInitialize.EndInit"/>
        public void EndInit()
        {
            // Leaving initialization can start the first check, since earlier triggers returned
            // early while initializing was true.
            this.initializing = false;
            this.PerformInitialUpdateCheck();
        }

        #endregion

        #region Events

        [LocalizedCategory("Category_Action")]
        [LocalizedDescription("Event_UpdateReady")]
        public event EventHandler? UpdateReady
        {
            add => this.Events.AddHandler(EventUpdateReady, value);
            remove => this.Events.RemoveHandler(EventUpdateReady, value);
        }

        /// <summary>
        /// Raises the <see cref="UpdateReady"/> event.
        /// </summary>
        /// <param name="e">The event data, an <see cref="EventArgs"/> object containing no event data.</param>
        protected virtual void OnUpdateReady(EventArgs e)
        {
            // Handlers come from the keyed list; a null handler means no subscribers.
            var handler = (EventHandler?)this.Events[EventUpdateReady];

            if (handler != null)
            {
                handler(this, e);
            }
        }

        [LocalizedCategory("Category_Action")]
        [LocalizedDescription("Event_CloseRequested")]
        public event EventHandler? CloseRequested
        {
            add => this.Events.AddHandler(EventCloseRequested, value);
            remove => this.Events.RemoveHandler(EventCloseRequested, value);
        }

        /// <summary>
        /// Raises the <see cref="CloseRequested"/> event.
        /// </summary>
        /// <param name="e">The event data, an <see cref="EventArgs"/> object containing no event data.</param>
        protected virtual void OnCloseRequested(EventArgs e)
        {
            // Raised when the inner panel requests closing, through ContentDisplay_CloseRequested.
            var handler = (EventHandler?)this.Events[EventCloseRequested];

            if (handler != null)
            {
                handler(this, e);
            }
        }

        #endregion

        /// <summary>
        /// Designer-style setup; the 234 x 212 size is set before SetupMinimumSize runs, so it is
        /// not yet clamped by the panel minimum.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Name = "UpdateDetailsDisplay";
            this.Size = new Size(234, 212);
            this.ResumeLayout(false);
        }
    }
}
