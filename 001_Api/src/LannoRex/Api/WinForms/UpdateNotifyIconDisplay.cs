/*
 * Puts an update-status icon in the Windows notification area, driven by an UpdateViewModel that
 * wraps the assigned UpdateController. Each view model property change flows through
 * HandleViewModelPropertyChanged. That refreshes the tooltip, icon frames and visibility, raises a
 * balloon and UpdateReady when an update is ready, and arms or cancels the recheck timer. Clicks
 * on the icon or its balloon go to PerformClickAction, which starts a check, applies an update or
 * toggles the details form, placed beside the taskbar using SHAppBarMessage. Automatic checks wait
 * for EndInit and never run in design mode. The recheck timer exists only while
 * RecheckDelayMinutes is nonzero, and a cookie object kept in its Tag lets stale ticks be ignored.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Drawing;
using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Globalization;

namespace LannoRex.Api.WinForms
{
    /// <summary>
    /// A Component rather than a Control: it owns no window of its own and acts as its own
    /// IControlInvoker, passing itself to the helpers it builds in the constructor.
    /// </summary>
    [ToolboxBitmap(typeof(UpdateDisplay), "UpdateNotifyIconDisplayIcon.png")]
    [LocalizedDescription("UpdateNotifyIconDisplay_ToolboxDescription")]
    [DefaultEvent(nameof(Click))]
    public class UpdateNotifyIconDisplay : Component, IUpdateApplication, ISupportInitialize, IControlInvoker
    {
        #region Private fields

        /// <summary>
        /// Converts RecheckDelayMinutes to Timer.Interval and back; it also caps the accepted
        /// minutes at Int32.MaxValue / 60000 = 35791, so the product never overflows an int.
        /// </summary>
        private const int MillisecondsPerMinute = 60000;

        /// <summary>
        /// Source of all displayed state; its PropertyChanged event drives icon, tooltip, balloon
        /// and timer updates.
        /// </summary>
        private UpdateViewModel viewModel;
        private StatusButton statusButton;
        private FormHost formHost;
        /// <summary>
        /// Default menu built from the view model; ContextMenuStrip and ContextMenu fall back to it
        /// when set to null while no menu is assigned.
        /// </summary>
        private UpdateContextMenu2 contextMenu;
        private System.Windows.Forms.NotifyIcon iconNotifyArea;
        /// <summary>
        /// Kept within Update..None by the ClickAction setter; PerformClickAction branches on it.
        /// </summary>
        private LannoRex.Api.Wpf.UpdateControlClickAction clickAction;
        private bool showBalloonNotifications;
        private bool autoStart;
        private System.Windows.Forms.Timer recheckTimer;
        /// <summary>
        /// Replaced with a new object whenever the timer is cancelled and copied into the timer's
        /// Tag, so a tick already queued for an older cookie is ignored.
        /// </summary>
        private object recheckTimerCookie; // object to differentiate
        /// <summary>
        /// The visibility the user asked for; the NotifyIcon's actual visibility is derived from it
        /// in UpdateIconVisibility.
        /// </summary>
        private bool visible;
        private bool hideWhenUpToDate;
        private ApplyUpdateOptions applyUpdateOptions;
        /// <summary>
        /// Created on first read of InitialSharedProperties; ApplyUpdate passes it on only when it
        /// holds at least one entry.
        /// </summary>
        private IDictionary initialSharedProperties;
        private string applicationName;

        /// <summary>
        /// True between BeginInit and EndInit; while set, StartAutoCheck and the timer start are
        /// suppressed.
        /// </summary>
        private bool isInitializing;
        /// <summary>
        /// Set when the first automatic check starts and never cleared in this class, so
        /// StartAutoCheck starts at most one check per instance.
        /// </summary>
        private bool showPending;
        /// <summary>
        /// Set only by Dispose(true) and reported through IControlInvoker.HasBeenDisposed.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Holds the current set of icon frames; its FrameChanged event pushes each frame to the
        /// NotifyIcon.
        /// </summary>
        private Carousel<Icon> icon;

        #endregion // Private fields

        #region Constructors

        public UpdateNotifyIconDisplay()
            : this(null)
        { }

        /// <summary>
        /// The helpers are all created before the container registration and event wiring, and
        /// defaults are set before the first appearance refresh. The view model subscription comes
        /// last, so no property change reaches the handler while construction is still under way.
        /// </summary>
        public UpdateNotifyIconDisplay(IContainer container)
        {
            // Empty rather than null, matching ResetApplicationName and the IsNullOrEmpty checks
            // used for serialization and text building.
            this.applicationName = string.Empty;

            this.viewModel = new UpdateViewModel();
            this.statusButton = new StatusButton();
            // The form host shares the same view model and status button, so the details form and
            // the tray icon render the same state.
            this.formHost = new FormHost(this.viewModel, this.statusButton, this);
            this.contextMenu = new UpdateContextMenu2(this.viewModel, this);

            this.iconNotifyArea = new System.Windows.Forms.NotifyIcon();
            this.icon = new Carousel<Icon>(this);
            // Without this subscription only the first frame would ever be shown on the
            // NotifyIcon.
            this.icon.FrameChanged += this.HandleIconImagePropertyValueChanged;

            if (container != null)
                container.Add(this);

            this.iconNotifyArea.MouseClick += this.HandleIconNotifyAreaMouseClick;
            this.iconNotifyArea.BalloonTipClicked += this.HandleIconNotifyAreaBalloonTipClicked;
            // The built-in menu is active by default; right-clicks open it through NotifyIcon's
            // own ContextMenuStrip handling.
            this.iconNotifyArea.ContextMenuStrip = this.contextMenu;

            this.autoStart = true;
            this.showBalloonNotifications = true;
            this.hideWhenUpToDate = true;
            this.clickAction = Wpf.UpdateControlClickAction.ShowDetailsForm;

            // Sets the initial tooltip, icon and visibility from the fresh view model before the
            // component is visible.
            this.UpdateNotifyAreaIconAppearance();

            // Going through the property rather than the field runs UpdateIconVisibility and
            // StartAutoCheck as well.
            this.Visible = true; // apply 'Visible'
            this.viewModel.PropertyChanged += this.HandleViewModelPropertyChanged;
        }

        #endregion // Constructors

        #region Dispose pattern

        /// <summary>
        /// The view model handler is removed first, so events raised while the helpers are torn
        /// down no longer reach code that touches disposed objects.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Dispose managed resources

                this.viewModel.PropertyChanged -= this.HandleViewModelPropertyChanged;
                this.formHost.Dispose();
                this.icon.Dispose();
                this.contextMenu.Dispose();
                this.iconNotifyArea.Dispose();
                // Unhooks Tick before disposing the timer and clears the cookie, so a queued tick
                // cannot call back into the disposed component.
                this.DisposeRecheckTimer();
                this.disposed = true;
            }

            base.Dispose(disposing);
        }

        #endregion // Dispose pattern

        #region Event handlers

        /// <summary>
        /// Every property change refreshes the appearance. For an UpdateState change there are
        /// three outcomes: ready to apply with no error shows the balloon and raises UpdateReady;
        /// otherwise, if CanApplyUpdate holds, the form is closed and the icon hidden; anything
        /// else re-evaluates the recheck timer. Changes to other properties only re-evaluate the
        /// timer. For example, a state change to ReadyToApply with LastError null takes the first
        /// branch and leaves the timer alone.
        /// </summary>
        private void HandleViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            this.UpdateNotifyAreaIconAppearance();

            if (e.PropertyName == "UpdateState")
            {
                if (this.viewModel.LastError == null && this.viewModel.State == UpdateState2.ReadyToApply)
                    this.OnWasUpdated();
                else if (this.viewModel.CanApplyUpdate())
                {
                    if (this.formHost.IsVisible)
                        this.formHost.Close();
                    // Hides the icon directly, bypassing UpdateIconVisibility; the next appearance
                    // refresh recomputes visibility from the view model.
                    this.iconNotifyArea.Visible = false;
                }
                else
                {
                    this.UpdateRecheckTimer();
                }
            }
            else
            {
                this.UpdateRecheckTimer();
            }
        }

        /// <summary>
        /// The balloon is requested before UpdateReady handlers run, so a handler that closes the
        /// application does not prevent the notification call.
        /// </summary>
        private void OnWasUpdated()
        {
            this.UpdateBalloonNotification();
            this.OnUpdateReady(EventArgs.Empty);
        }

        /// <summary>
        /// The order matters: the tooltip uses the new state text, the carousel receives the frames
        /// for the new state, the first frame is shown at once, and visibility is recomputed last.
        /// </summary>
        private void UpdateNotifyAreaIconAppearance()
        {
            this.UpdateToolTip();
            this.icon.CurrentFrames = this.statusButton.GetClassicIcon(this.viewModel);
            // Shows the current frame immediately instead of waiting for the next FrameChanged
            // event.
            this.iconNotifyArea.Icon = this.icon.CurrentFrame;
            this.UpdateIconVisibility();
        }

        /// <summary>
        /// Raised by the carousel for each frame; the NotifyIcon always displays whatever frame the
        /// carousel reports.
        /// </summary>
        private void HandleIconImagePropertyValueChanged(object sender, FrameChangedArgs<Icon> e)
        {
            this.iconNotifyArea.Icon = e.Frame;
        }

        /// <summary>
        /// No balloon is shown while the details form is open or when ShowBalloonNotifications is
        /// false, because the form already displays the result.
        /// </summary>
        private void UpdateBalloonNotification()
        {
            bool canShowBalloonNotification = 
                this.ShowBalloonNotifications
                && !this.formHost.IsVisible;

            if (canShowBalloonNotification)
            {
                this.iconNotifyArea.BalloonTipIcon = ToolTipIcon.Info;

                // With no application name the title is the generic "updated" message. With a
                // name, the name becomes the title and the generic message moves into the body,
                // followed by a blank line. In both cases the closing sentence depends on
                // ClickAction: None gives restart instructions, anything else the "start afresh"
                // text.
                if (String.IsNullOrEmpty(this.ApplicationName))
                {
                    // assume the update is for this executable

                    this.iconNotifyArea.BalloonTipTitle = Properties.Resources.UpdateNotifyIconDisplay_YourAppHasBeenUpdated;
                    if (this.ClickAction != Wpf.UpdateControlClickAction.None)
                        this.iconNotifyArea.BalloonTipText = Properties.Resources.UpdateNotifyIconDisplay_StartAfresh;
                    else
                        this.iconNotifyArea.BalloonTipText = Properties.Resources.UpdateNotifyIconDisplay_RestartInstructions;
                }
                else
                {
                    // identify the update by name

                    this.iconNotifyArea.BalloonTipTitle = this.ApplicationName;
                    this.iconNotifyArea.BalloonTipText = Properties.Resources.UpdateNotifyIconDisplay_YourAppHasBeenUpdated + Environment.NewLine + Environment.NewLine;
                    if (this.ClickAction != Wpf.UpdateControlClickAction.None)
                        this.iconNotifyArea.BalloonTipText += Properties.Resources.UpdateNotifyIconDisplay_StartAfresh;
                    else
                        this.iconNotifyArea.BalloonTipText += Properties.Resources.UpdateNotifyIconDisplay_RestartInstructions;
                }
                // Passes 9000 milliseconds as the balloon timeout.
                this.iconNotifyArea.ShowBalloonTip(9000);
            } 
        }

        private void UpdateToolTip()
        {
            string summaryText = this.GetSummaryText();
            // Skips assignment when the text is unchanged, since this runs on every view model
            // property change.
            if (this.iconNotifyArea.Text != summaryText) // avoid setting the same value
                this.iconNotifyArea.Text = summaryText;
        }

        /// <summary>
        /// Builds the tooltip by trying shorter and shorter candidates until one fits in 64
        /// characters: full status text, alternate text, compact text, compact alternate text, the
        /// static builders with null custom texts, and finally an empty string. For example, a
        /// 40-character name plus a two-character newline plus a 30-character status gives 72,
        /// which is too long, so the alternate text is tried next.
        /// </summary>
        private string GetSummaryText()
        {
            string primaryText;

            if (!String.IsNullOrEmpty(this.applicationName))
            {
                primaryText =
                    this.applicationName
                    + Environment.NewLine
                    + this.statusButton.GetStatusText(this.viewModel, false);
            }
            else 
            {
                primaryText = this.statusButton.GetStatusText(this.viewModel, false);
            }

            // When the view model records an error, a second resource line is appended beneath the
            // status.
            if (this.viewModel.LastError != null)
                primaryText += Environment.NewLine + Properties.Resources.UpdateNotifyIconDisplay_UpdateAvailable;

            // Every candidate below is checked against this same 64-character cap.
            if (primaryText.Length > 64 /* NotifyIcon.Text */)
            {
                if (!String.IsNullOrEmpty(this.applicationName))
                    primaryText = this.applicationName + Environment.NewLine + this.statusButton.GetAltStatusText(this.viewModel, false);
                else
                    primaryText = this.statusButton.GetAltStatusText(this.viewModel, false);

                if (this.viewModel.LastError != null)
                    primaryText += Environment.NewLine + Properties.Resources.UpdateNotifyIconDisplay_Available;

                if (primaryText.Length > 64 /* NotifyIcon.Text */)
                {
                    // From this step on, the application name and the extra error line are dropped
                    // to save space.
                    primaryText = this.statusButton.GetStatusText(this.viewModel, true);

                    if (primaryText.Length > 64 /* NotifyIcon.Text */)
                    {
                        primaryText = this.statusButton.GetAltStatusText(this.viewModel, true);

                        if (primaryText.Length > 64 /* NotifyIcon.Text */)
                        {
                            primaryText = StatusButton.BuildStatusText(this.viewModel, true, null, null);

                            if (primaryText.Length > 64 /* NotifyIcon.Text */)
                            {
                                primaryText = StatusButton.BuildAltStatusText(this.viewModel, true, null, null);

                                // If even the shortest builder output is too long, the tooltip is
                                // left blank.
                                if (primaryText.Length > 64 /* NotifyIcon.Text */)
                                    primaryText = string.Empty;
                            }
                        }
                    }
                }
            }

            return primaryText;
        }

        #endregion // Event handlers

        #region Public properties

        /// <summary>
        /// At run time, assigning a site first hides the NotifyIcon, forwards the site, and then
        /// recomputes visibility from the current state. In design mode UpdateIconVisibility
        /// returns early, so the icon keeps whatever visibility it already had.
        /// </summary>
        public override ISite Site
        {
            get { return base.Site; }
            set
            {
                base.Site = value;

                if (!DesignModeDetector.IsInDesignMode(this))
                    this.iconNotifyArea.Visible = false;

                this.iconNotifyArea.Site = value;
                
                this.UpdateIconVisibility();
            }
        }

        [LocalizedCategory("Category_Behavior")]
        [DefaultValue(typeof(Wpf.UpdateControlClickAction), "ShowDetailsForm")]
        [LocalizedDescription("Description_ClickAction")]
        public LannoRex.Api.Wpf.UpdateControlClickAction ClickAction
        {
            get
            {
                return this.clickAction;
            }
            set
            {
                // Accepts only values between Update and None inclusive; any other cast integer
                // throws InvalidEnumArgumentException.
                if (value < LannoRex.Api.Wpf.UpdateControlClickAction.Update
                    || value > LannoRex.Api.Wpf.UpdateControlClickAction.None)
                    throw new InvalidEnumArgumentException(nameof(value), (int)value, typeof(LannoRex.Api.Wpf.UpdateControlClickAction));

                this.clickAction = value;
            }
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ApplicationName")]
        public string ApplicationName
        {
            get
            {
                return this.applicationName;
            }
            set
            {
                // Raises StateChanged for IUpdateApplication listeners; the tooltip picks up the
                // new name from this field on the next UpdateNotifyAreaIconAppearance call.
                this.applicationName = value;

                this.OnStateChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Designer serialization pattern: an empty or null name counts as the default and is not
        /// written out.
        /// </summary>
        private bool ShouldSerializeApplicationName()
        {
            return !String.IsNullOrEmpty(this.applicationName);
        }

        private void ResetApplicationName()
        {
            this.applicationName = string.Empty;
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_SummaryCustomText")]
        public string SummaryCustomText
        {
            get
            {
                // No local copy is kept; the text lives on the form host, which displays it.
                return this.formHost.SummaryText;
            }
            set
            {
                this.formHost.SummaryText = value;
            }
        }

        private bool ShouldSerializeSummaryCustomText()
        {
            return !String.IsNullOrEmpty(this.formHost.SummaryText);
        }

        private void ResetSummaryCustomText()
        {
            this.formHost.SummaryText = null;
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_SummaryCustomHtml")]
        public string SummaryCustomHtml
        {
            get
            {
                return this.formHost.SummaryHtml;
            }
            set
            {
                this.formHost.SummaryHtml = value;
            }
        }

        private bool ShouldSerializeSummaryCustomHtml()
        {
            return !String.IsNullOrEmpty(this.formHost.SummaryHtml);
        }

        private void ResetSummaryCustomHtml()
        {
            this.formHost.SummaryHtml = null;
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyIcon")]
        public Icon ReadyToApplyIcon
        {
            get
            {
                // Returns the first frame of the effective frames, while
                // ShouldSerializeReadyToApplyIcon checks only the explicitly set icon, so built-in
                // defaults are never serialized.
                return this.statusButton.ReadyToApplyIconFrames.GetFrame(0);
            }
            set
            {
                this.statusButton.ReadyToApplyIcon = value;
                // The tray icon shows this image in the ready state, so its frames are rebuilt at
                // once.
                this.UpdateNotifyAreaIconAppearance();
            }
        }

        private bool ShouldSerializeReadyToApplyIcon()
        {
            return this.statusButton.ReadyToApplyIcon != null;
        }

        private void ResetReadyToApplyIcon()
        {
            this.statusButton.ReadyToApplyIcon = null;
            this.UpdateNotifyAreaIconAppearance();
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateIcon")]
        public Icon NoUpdateIcon
        {
            get
            {
                // Same pattern as ReadyToApplyIcon: the getter reads frame zero, and serialization
                // checks only an explicitly set icon.
                return this.statusButton.NoUpdateIconFrames.GetFrame(0);
            }
            set
            {
                this.statusButton.NoUpdateIcon = value;
                this.UpdateNotifyAreaIconAppearance();
            }
        }

        private bool ShouldSerializeNoUpdateIcon()
        {
            return this.statusButton.NoUpdateIcon != null;
        }

        private void ResetNoUpdateIcon()
        {
            this.statusButton.NoUpdateIcon = null;
            this.UpdateNotifyAreaIconAppearance();
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyImageLarge")]
        public Image ReadyToApplyImageLarge
        {
            get
            {
                return this.statusButton.ReadyToApplyLargeFrames.GetFrame(0);
            }
            set
            {
                this.statusButton.ReadyToApplyImageLarge = value;
                // Large images appear only on the details form, so only the form host is
                // refreshed, not the tray icon.
                this.formHost.Refresh();
            }
        }

        private bool ShouldSerializeReadyToApplyImageLarge()
        {
            return this.statusButton.ReadyToApplyImageLarge != null;
        }

        private void ResetReadyToApplyImageLarge()
        {
            this.statusButton.ReadyToApplyImageLarge = null;
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateImageLarge")]
        public Image NoUpdateImageLarge
        {
            get
            {
                return this.statusButton.NoUpdateLargeFrames.GetFrame(0);
            }
            set
            {
                this.statusButton.NoUpdateImageLarge = value;
                this.formHost.Refresh();
            }
        }

        private bool ShouldSerializeNoUpdateImageLarge()
        {
            return this.statusButton.NoUpdateImageLarge != null;
        }

        private void ResetNoUpdateImageLarge()
        {
            this.statusButton.NoUpdateImageLarge = null;
            this.formHost.Refresh();
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyCustomText")]
        public string ReadyToApplyCustomText
        {
            get
            {
                return this.statusButton.ReadyToApplyCustomText;
            }
            set
            {
                // Custom texts feed both the tooltip and the form, so both are refreshed.
                this.statusButton.ReadyToApplyCustomText = value;
                this.UpdateNotifyAreaIconAppearance();
                this.formHost.Refresh();
            }
        }

        private bool ShouldSerializeReadyToApplyCustomText()
        {
            return !String.IsNullOrEmpty(this.statusButton.ReadyToApplyCustomText);
        }

        private void ResetReadyToApplyCustomText()
        {
            this.statusButton.ReadyToApplyCustomText = null;
            this.UpdateNotifyAreaIconAppearance();
            this.formHost.Refresh();
        }

        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateCustomText")]
        public string NoUpdateCustomText
        {
            get
            {
                return this.statusButton.NoUpdateCustomText;
            }
            set
            {
                this.statusButton.NoUpdateCustomText = value;
                this.UpdateNotifyAreaIconAppearance();
                this.formHost.Refresh();
            }
        }

        private bool ShouldSerializeNoUpdateCustomText()
        {
            return !String.IsNullOrEmpty(this.statusButton.NoUpdateCustomText);
        }

        private void ResetNoUpdateCustomText()
        {
            this.statusButton.NoUpdateCustomText = null;
            this.UpdateNotifyAreaIconAppearance();
            this.formHost.Refresh();
        }

        [LocalizedCategory("Category_Behavior")]
        [DefaultValue(typeof(bool), "true")]
        [LocalizedDescription("Description_AutoStart")]
        public bool AutoStart
        {
            get
            {
                return this.autoStart;
            }
            set
            {
                // Setting it to true can start a check at once through StartAutoCheck; setting it
                // to false stops future automatic checks and timer starts but does not cancel a
                // running check.
                this.autoStart = value;

                this.StartAutoCheck();
            }
        }

        [LocalizedCategory("Category_Behavior")]
        [DefaultValue(0)]
        [LocalizedDescription("Description_RecheckDelayMinutes")]
        public int RecheckDelayMinutes
        {
            get
            {
                // Derived from the timer rather than stored: no timer means 0, and an interval of
                // 1800000 ms reads back as 30 minutes.
                if (this.recheckTimer != null)
                    return this.recheckTimer.Interval / MillisecondsPerMinute;
                else
                    return 0;
            }
            set
            {
                // Assigning the current value does nothing, so an unchanged value never resets a
                // running timer.
                if (value != this.RecheckDelayMinutes)
                {
                    // throw if the value is invalid
                    if (value < 0 || value > Int32.MaxValue / MillisecondsPerMinute)
                        throw new ArgumentOutOfRangeException(nameof(value), value, string.Format(CultureInfo.CurrentCulture, LannoRex.Api.Properties.Resources.UpdateNotifyIconDisplayRecheckDelayMinutesOutOfRange, Int32.MaxValue / MillisecondsPerMinute));

                    // adjust our understanding of the value
                    if (value == 0)
                    {
                        // Zero means no rechecking, so the timer and its cookie are discarded
                        // entirely.
                        if (this.recheckTimer != null)
                            this.DisposeRecheckTimer();
                    }
                    else
                    {
                        if (this.recheckTimer == null)
                        {
                            // Created lazily with a fresh cookie in its Tag, so
                            // HandleRecheckTimerTick accepts its ticks.
                            this.recheckTimerCookie = new object();
                            this.recheckTimer = new System.Windows.Forms.Timer();
                            this.recheckTimer.Tick += this.HandleRecheckTimerTick;
                            this.recheckTimer.Tag = this.recheckTimerCookie;
                        }
                        else
                        {
                            // An existing timer is stopped and its cookie renewed before the
                            // interval changes, so a tick queued under the old interval is
                            // ignored.
                            this.CancelRecheckTimer();
                        }

                        this.recheckTimer.Interval = value * MillisecondsPerMinute;
                        // Restarts the timer only if the controller is idle and no update is
                        // available; otherwise it stays stopped.
                        this.UpdateRecheckTimer();
                    }
                }
            }
        }

        [LocalizedCategory("Category_Behavior")]
        [DefaultValue(typeof(bool), "true")]
        [LocalizedDescription("Description_ShowUpdateSummary")]
        public bool ShowUpdateSummary
        {
            get
            {
                // Stored on the form host as its expanded-layout flag.
                return this.formHost.ExpandedLayout;
            }
            set
            {
                this.formHost.ExpandedLayout = value;
            }
        }

        [LocalizedCategory("Category_Behavior")]
        [DefaultValue(typeof(ApplyUpdateOptions), "None")]
        [LocalizedDescription("Description_ApplyUpdateOptions")]
        [Editor(typeof(ApplyUpdateOptionsEditor), typeof(UITypeEditor))]
        public ApplyUpdateOptions ApplyUpdateOptions
        {
            get
            {
                return this.applyUpdateOptions;
            }
            set
            {
                // Accepts 0 through 63, that is, any combination of the six lowest bits.
                if ((int)value < 0 || (int)value > 63)
                    throw new InvalidEnumArgumentException("value", (int)value, typeof(ApplyUpdateOptions));

                this.applyUpdateOptions = value;
            }
        }
        
        [LocalizedCategory("Category_Behavior")]
        [DefaultValue(typeof(bool), "true")]
        [LocalizedDescription("Description_ShowBalloonNotifications")]
        public bool ShowBalloonNotifications
        {
            get
            {
                return this.showBalloonNotifications;
            }
            set
            {
                this.showBalloonNotifications = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the update controller to use for our internal UI.
        /// </summary>
        [LocalizedCategory("Category_Data")]
        [DefaultValue(null)]
        [LocalizedDescription("Description_UpdateController")]
        public UpdateController UpdateController
        {
            get
            {
                return this.viewModel.Controller;
            }
            set
            {
                // Assigning a controller may start the first automatic check at once if AutoStart
                // is on and the icon is visible.
                this.viewModel.Controller = value;

                this.StartAutoCheck();
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IDictionary InitialSharedProperties
        {
            // Never returns null: a Hashtable is created on first access, and ApplyUpdate treats
            // an empty one like none.
            get
            {
                if (this.initialSharedProperties == null)
                    this.initialSharedProperties = new Hashtable();
                return this.initialSharedProperties;
            }
        }


        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_ContextMenuStrip_Notification")]
        [DefaultValue(null)]
        public ContextMenuStrip ContextMenuStrip
        {
            get
            {
                return this.iconNotifyArea.ContextMenuStrip;
            }
            // Null acts as a toggle. If no menu is assigned, null restores the built-in menu;
            // otherwise null clears the menu. For example, with the default menu active, setting
            // null leaves no menu, and setting null again brings the default back. A non-null
            // value simply replaces the current menu.
            set
            {
                if (value == null && this.iconNotifyArea.ContextMenuStrip == null)
                {
                    this.iconNotifyArea.ContextMenuStrip = this.contextMenu;
                    return;
                }
                else if (value != null && this.iconNotifyArea.ContextMenuStrip == this.contextMenu)
                {
                    this.iconNotifyArea.ContextMenuStrip = null;
                }

                this.iconNotifyArea.ContextMenuStrip = value;
            }
        }

        [Browsable(false)]
        [DefaultValue(null)]
        public ContextMenuStrip ContextMenu
        {
            // Reports null while the built-in menu is active, so only a user-assigned menu is
            // visible through this property; the setter follows the same null toggle as
            // ContextMenuStrip.
            get
            {
                if (this.iconNotifyArea.ContextMenuStrip == this.contextMenu)
                    return null;
                else
                    return this.iconNotifyArea.ContextMenuStrip;
            }
            set
            {
                if (value != null)
                    this.iconNotifyArea.ContextMenuStrip = value;
                else
                {
                    if (this.iconNotifyArea.ContextMenuStrip == null)
                        this.iconNotifyArea.ContextMenuStrip = this.contextMenu;
                    else
                        this.iconNotifyArea.ContextMenuStrip = null;
                }
            }
        }

        [Browsable(true)]
        [DefaultValue(typeof(bool), "true")]
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_Visible_Notification")]
        public bool Visible
        {
            get
            {
                return this.visible;
            }
            set
            {
                // Only records the request; UpdateIconVisibility combines it with state, and it
                // must run before StartAutoCheck, which requires the NotifyIcon to be visible.
                this.visible = value;

                this.UpdateIconVisibility();
                this.StartAutoCheck();
            }
        }

        [Browsable(true)]
        [DefaultValue(typeof(bool), "true")]
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_HideWhenUpToDate")]
        public bool HideWhenUpToDate
        {
            get
            {
                return this.hideWhenUpToDate;
            }
            set
            {
                // Recomputes at once, so turning this off while no update is available shows the
                // icon immediately.
                this.hideWhenUpToDate = value;

                this.UpdateIconVisibility();
            }
        }
        #endregion // Public properties

        #region Private methods

        /// <summary>
        /// The icon is shown only if Visible is true, the application is not terminating for an
        /// update that will shut it down, and it is not the case that HideWhenUpToDate is on and no
        /// update is available. For example, Visible true, HideWhenUpToDate true and state
        /// NoUpdateAvailable hides it. The shutdown test reads the controller's ApplyOptions, not
        /// this component's ApplyUpdateOptions.
        /// </summary>
        private void UpdateIconVisibility()
        {
            if (DesignModeDetector.IsInDesignMode(this))
                return;

            bool isHideByDefault =
                this.viewModel.State == UpdateState2.TerminatingInstance
                && this.viewModel.Controller != null
                && (this.viewModel.Controller.ApplyOptions & LannoRex.Api.ApplyUpdateOptions.NoShutdown) == 0;

            this.iconNotifyArea.Visible =
                !isHideByDefault
                && this.visible
                && (!this.hideWhenUpToDate || this.viewModel.State != UpdateState2.NoUpdateAvailable);
        }

        /// <summary>
        /// Starts the first automatic check only outside initialization and design mode, when
        /// AutoStart is on and the controller is idle with no current update, and only while the
        /// icon is actually visible.
        /// </summary>
        private void StartAutoCheck()
        {
            if (this.isInitializing)
                return;

            if (DesignModeDetector.IsInDesignMode(this))
                return;

            if (this.autoStart)
            {
                if (this.UpdateController != null && this.UpdateController.CurrentUpdate == null && this.UpdateController.ControllerState == DisplayStyle.Idle && this.iconNotifyArea.Visible)
                {
                    if (!this.showPending)
                    {
                        // Set before the call, so a property change raised during StartCheck that
                        // re-enters here does not start a second check.
                        this.showPending = true;
                        ((IUpdateApplication)this).StartCheck();
                    }
                }
            }
        }

        /// <summary>
        /// The timer runs only while rechecking makes sense: AutoStart on, not initializing or
        /// designing, controller idle with no current update, and the view model reporting
        /// NoUpdateAvailable. In every other state an existing timer is cancelled.
        /// </summary>
        private void UpdateRecheckTimer()
        {
            if (!this.isInitializing
                && !DesignModeDetector.IsInDesignMode(this)
                && this.autoStart
                && this.UpdateController != null && this.UpdateController.CurrentUpdate == null && this.UpdateController.ControllerState == DisplayStyle.Idle && this.viewModel.State == UpdateState2.NoUpdateAvailable && this.autoStart
                && this.recheckTimer != null)
            {
                this.recheckTimer.Start();
            }
            else if (this.recheckTimer != null)
            {
                this.CancelRecheckTimer();
            }
        }

        /// <summary>
        /// Stop alone is not enough: a tick already posted to the message queue still arrives, so
        /// the new cookie makes that tick fail the Tag comparison.
        /// </summary>
        private void CancelRecheckTimer()
        {
            // This gets around a race condition that can occur if a timer tick
            // happens right when the timer is stopped.
            this.recheckTimer.Stop();
            this.recheckTimerCookie = new object();
            this.recheckTimer.Tag = this.recheckTimerCookie;
        }

        /// <summary>
        /// Clearing the cookie as well means any late tick from a disposed timer compares unequal.
        /// </summary>
        private void DisposeRecheckTimer()
        {
            if (this.recheckTimer != null)
            {
                this.recheckTimer.Tick -= this.HandleRecheckTimerTick;
                this.recheckTimer.Stop();
                this.recheckTimer.Dispose();

                this.recheckTimer = null;
            }
            this.recheckTimerCookie = null;
        }

        private void HandleRecheckTimerTick(object sender, EventArgs e)
        {
            System.Windows.Forms.Timer t = (System.Windows.Forms.Timer)sender;
            // Ticks from a cancelled or replaced timer carry an old cookie and are dropped here.
            if (t.Tag == this.recheckTimerCookie)
            {
                // A new check starts only from NoUpdateAvailable or Idle, so a tick during a
                // download or while an update is ready does nothing.
                if (this.viewModel.State ==  UpdateState2.NoUpdateAvailable
                    || this.viewModel.State == UpdateState2.Idle)
                    ((IUpdateApplication)this).StartCheck();
            }
        }

        private void HandleIconNotifyAreaBalloonTipClicked(object sender, System.EventArgs e)
        {
            this.PerformClickAction();
        }

        private void HandleIconNotifyAreaMouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // Only the left button runs the click action; the right button is left to the context
            // menu.
            if (e.Button == MouseButtons.Left)
                this.PerformClickAction();
        }

        /// <summary>
        /// With Update, a click does nothing unless a controller is present and not busy; then Idle
        /// starts a check, ReadyToApply applies, and a recorded error retries the check. With
        /// ShowDetailsForm the click toggles the form. With None nothing happens, but Click is
        /// still raised in every case.
        /// </summary>
        private void PerformClickAction()
        {
            IUpdateApplication application = this;

            if (this.clickAction == Wpf.UpdateControlClickAction.Update)
            {
                if (this.viewModel.Controller != null && !this.viewModel.Controller.IsBusy)
                {
                    if (this.viewModel.State == UpdateState2.Idle)
                        application.StartCheck();
                    else if (this.viewModel.State == UpdateState2.ReadyToApply)
                        application.ApplyUpdate();
                    else if (this.viewModel.LastError != null)
                        application.StartCheck();
                }
            }
            else if (this.clickAction ==  Wpf.UpdateControlClickAction.ShowDetailsForm)
            {
                if (this.formHost.IsVisible)
                    this.formHost.Close();
                else
                    application.ShowDetails();
            }

            this.OnClick(EventArgs.Empty);
        }

        #endregion // Private methods

        /// <summary>
        /// Displays the UI for this control popping out from the notification icon.
        /// </summary>
        public void ShowDetailsPopup()
        {
            ((IUpdateApplication)this).ShowDetails();
        }

        #region Events

        #region Click event

        /// <summary>
        /// Static key objects for the inherited EventHandlerList; lookups compare them by identity,
        /// so each event needs its own key object.
        /// </summary>
        private static readonly object EventClick = new object();

        protected virtual void OnClick(EventArgs e)
        {
            EventHandler handler = (EventHandler)this.Events[EventClick];
            if (handler != null)
                handler(this, e);
        }

        [LocalizedCategory("Category_Action")]
        [LocalizedDescription("Description_Click")]
        public event EventHandler Click
        {
            add { this.Events.AddHandler(EventClick, value); }
            remove { this.Events.RemoveHandler(EventClick, value); }
        }

        #endregion // Click event

        #region UpdateReady event

        private static readonly object EventUpdateReady = new object();

        protected virtual void OnUpdateReady(EventArgs e)
        {
            EventHandler handler = (EventHandler)this.Events[EventUpdateReady];
            if (handler != null)
                handler(this, e);
        }

        [LocalizedCategory("Category_Action")]
        [LocalizedDescription("Event_UpdateReady")]
        public event EventHandler UpdateReady
        {
            add { this.Events.AddHandler(EventUpdateReady, value); }
            remove { this.Events.RemoveHandler(EventUpdateReady, value); }
        }

        #endregion // UpdateReady event

        #region StateChanged event

        private static readonly object EventStateChanged = new object();

        /// <summary>
        /// Private and raised only by the ApplicationName setter.
        /// </summary>
        private void OnStateChanged(System.EventArgs e)
        {
            EventHandler handler = (EventHandler)this.Events[EventStateChanged];
            if (handler != null)
                handler(this, e);
        }

        /// <summary>
        /// Exposed only through IUpdateApplication, backed by the same EventHandlerList.
        /// </summary>
        event EventHandler IUpdateApplication.StateChanged
        {
            add { this.Events.AddHandler(EventStateChanged, value); }
            remove { this.Events.RemoveHandler(EventStateChanged, value); }
        }

        #endregion // StateChanged event

        #endregion // Events

        #region IUpdateApplication

        /// <summary>
        /// Opens the form only if it is hidden, topmost and placed against the taskbar near the
        /// notification area. It asks the shell for the taskbar rectangle and edge, corrects the
        /// rectangle for auto-hide, places the form accordingly, and then clamps it to the primary
        /// working area.
        /// </summary>
        void IUpdateApplication.ShowDetails()
        {
            if (!this.formHost.IsVisible)
            {
                var w = this.formHost;

                w.TopMost = true;

                NativeMethods.AppBarData appBarData = default(NativeMethods.AppBarData);
                // The shell call requires the structure size in cbSize.
                appBarData.cbSize = Marshal.SizeOf<NativeMethods.AppBarData>(appBarData);
                // A sentinel edge value: if it survives the call, the shell did not report an
                // edge, and FindAbEdge infers one from the rectangle.
                appBarData.uEdge = (NativeMethods.TaskbarEdge)uint.MaxValue;
                NativeMethods.SHAppBarMessage(NativeMethods.AppBarMessage.GetTaskbarPos, ref appBarData);
                if (appBarData.uEdge == (NativeMethods.TaskbarEdge)uint.MaxValue)
                {
                    appBarData.uEdge = FindAbEdge(appBarData.rc.ToRectangle());
                }

                Rectangle rectangle = appBarData.rc.ToRectangle();

                // GetState returns the taskbar state flags; bit 1 set means auto-hide is on, so
                // the collapsed rectangle must be enlarged.
                if ((NativeMethods.SHAppBarMessage(NativeMethods.AppBarMessage.GetState, ref appBarData).ToInt64() & 1L) == 1)
                {
                    rectangle = AdjustRectForAutoHide(rectangle, appBarData.uEdge);
                }
                int x = 0;
                int y = 0;
                // For a horizontal taskbar the form's right edge meets the taskbar's right edge
                // and the form sits just above or below it. For example, a taskbar at
                // (0,1040,1920,40) and a 400x300 form give x=1520, y=740.
                if (appBarData.uEdge == NativeMethods.TaskbarEdge.Top || appBarData.uEdge == NativeMethods.TaskbarEdge.Bottom)
                {
                    x = rectangle.Right - w.Width;
                    if (appBarData.uEdge == NativeMethods.TaskbarEdge.Bottom)
                    {
                        y = rectangle.Top - w.Height;
                    }
                    else
                    {
                        y = rectangle.Bottom;
                    }
                }
                // For a vertical taskbar the form's bottom meets the taskbar's bottom and the form
                // sits just beside it.
                if (appBarData.uEdge == NativeMethods.TaskbarEdge.Left || appBarData.uEdge == NativeMethods.TaskbarEdge.Right)
                {
                    y = rectangle.Bottom - w.Height;
                    if (appBarData.uEdge == NativeMethods.TaskbarEdge.Left)
                    {
                        x = rectangle.Right;
                    }
                    else
                    {
                        x = rectangle.Left - w.Width;
                    }
                }
                Rectangle workingArea = Screen.PrimaryScreen.WorkingArea;
                // Pulls the form back if it would overrun the working area's width or height; for
                // example x=1600 with width 400 against width 1920 becomes 1520.
                x = ((x + w.Width <= workingArea.Width) ? x : (workingArea.Width - w.Width));
                y = ((y + w.Height <= workingArea.Height) ? y : (workingArea.Height - w.Height));
                w.StartPosition = FormStartPosition.Manual;
                w.Location = new Point(x, y);

                w.Show();
            }
        }

        /// <summary>
        /// An auto-hidden taskbar reports a thin rectangle, so its thickness is rebuilt from the
        /// first screen it touches as bounds size minus working area size. Right and bottom
        /// taskbars are moved to the working area's right or bottom edge. If no screen intersects,
        /// the rectangle is returned unchanged.
        /// </summary>
        static Rectangle AdjustRectForAutoHide(Rectangle rc, NativeMethods.TaskbarEdge uEdge)
        {
            Screen[] allScreens = Screen.AllScreens;
            for (int i = 0; i < allScreens.Length; i++)
            {
                Screen screen = allScreens[i];
                Rectangle bounds = screen.Bounds;
                if (!bounds.IntersectsWith(rc))
                    continue;
                if (uEdge == NativeMethods.TaskbarEdge.Left)
                {
                    return new Rectangle(rc.X, rc.Y, screen.Bounds.Width - screen.WorkingArea.Width, rc.Height);
                }
                if (uEdge == NativeMethods.TaskbarEdge.Top)
                {
                    return new Rectangle(rc.X, rc.Y, rc.Width, screen.Bounds.Height - screen.WorkingArea.Height);
                }
                if (uEdge == NativeMethods.TaskbarEdge.Right)
                {
                    bounds = screen.WorkingArea;
                    return new Rectangle(bounds.Right, rc.Y, screen.Bounds.Width - screen.WorkingArea.Width, rc.Height);
                }
                else
                {
                    return new Rectangle(rc.X, screen.WorkingArea.Height, rc.Width, screen.Bounds.Height - screen.WorkingArea.Height);
                }
            }
            return rc;
        }

        /// <summary>
        /// Infers the edge from where the rectangle touches its screen. Sharing the top-left corner
        /// means Left if it is narrower than the screen, otherwise Top; sharing only the left edge
        /// means Bottom; sharing only the top edge means Right. Bottom is the fallback when nothing
        /// matches.
        /// </summary>
        static NativeMethods.TaskbarEdge FindAbEdge(Rectangle rect)
        {
            Screen[] allScreens = Screen.AllScreens;
            for (int i = 0; i < allScreens.Length; i++)
            {
                Screen screen = allScreens[i];
                if (!screen.Bounds.IntersectsWith(rect))
                    continue;
                if (screen.Bounds.X == rect.X)
                {
                    if (screen.Bounds.Y == rect.Y)
                    {
                        return (rect.Right < screen.Bounds.Right) ? NativeMethods.TaskbarEdge.Left : NativeMethods.TaskbarEdge.Top;
                    }
                    return NativeMethods.TaskbarEdge.Bottom;
                }
                if (screen.Bounds.Y == rect.Y)
                {
                    return NativeMethods.TaskbarEdge.Right;
                }
            }
            return NativeMethods.TaskbarEdge.Bottom;
        }

        void IUpdateApplication.StartCheck()
        {
            // Starts a check only with a live controller that is idle; otherwise the call is
            // silently ignored.
            if (this.UpdateController != null
                && this.UpdateController.ControllerState == DisplayStyle.Idle
                && !this.UpdateController.IsDisposed)
            {
                this.viewModel.StartCheck();
            }
        }

        void IUpdateApplication.Cancel()
        {
            // Does nothing unless the controller is busy, so Cancel is harmless when idle.
            if (this.UpdateController != null && this.UpdateController.IsBusy)
                this.UpdateController.CancelAsync();
        }

        void IUpdateApplication.ApplyUpdate()
        {
            // Applies only a downloaded update on an idle, live controller.
            if (this.UpdateController != null
                && this.UpdateController.CurrentUpdate != null
                && this.UpdateController.CurrentUpdate.IsDownloaded
                && this.UpdateController.ControllerState == DisplayStyle.Idle
                && !this.UpdateController.IsDisposed)
            {
                // hide the icon since we're about to exit
                if ((this.applyUpdateOptions & ApplyUpdateOptions.NoShutdown) == 0)
                    if (this.iconNotifyArea != null)
                        this.iconNotifyArea.Visible = false;

                IDictionary sharedPropertiesArg = this.initialSharedProperties;
                if (sharedPropertiesArg != null)
                {
                    // An empty dictionary is passed as null.
                    if (sharedPropertiesArg.Count == 0)
                        sharedPropertiesArg = null; // no point providing an empty dictionary
                }
                // The four exception types below are swallowed, so a failed apply does not
                // propagate out of the click or balloon handler that called it.
                try
                {
                    this.UpdateController.ApplyUpdateCore(
                        this.applyUpdateOptions,
                        sharedPropertiesArg,
                        true);
                }
                catch (System.InvalidOperationException)
                {
                }
                catch (InstanceShutdownException)
                {
                }
                catch (ValidationException)
                {
                }
                catch (UpdateException)
                {
                }
            }
        }

        #endregion // IUpdateApplication

        #region ISupportInitialize

        /// <summary>
        /// Suppresses StartAutoCheck and the timer start while designer code sets properties in any
        /// order.
        /// </summary>
        public void BeginInit()
        {
            this.isInitializing = true;
        }

        /// <summary>
        /// Clears the flag before the single automatic check so StartAutoCheck is not blocked; the
        /// recheck timer is only re-evaluated on the next view model change.
        /// </summary>
        public void EndInit()
        {
            this.isInitializing = false;
            this.StartAutoCheck();
        }

        #endregion // ISupportInitialize

        #region IControlInvoker

        bool IControlInvoker.HasBeenDisposed
        {
            get { return this.disposed; }
        }

        /// <summary>
        /// Always reports that delegates can be run and that no marshalling is needed, so callers
        /// invoke them directly on the current thread; asynchronous invocation is not offered.
        /// </summary>
        bool IControlInvoker.CanInvoke
        {
            get { return true; }
        }

        bool IControlInvoker.InvokeRequired
        {
            get { return false; }
        }

        IAsyncResult IControlInvoker.BeginInvoke(Delegate method, params object[] args)
        {
            throw new NotSupportedException();
        }

        #endregion // IControlInvoker
    }
}
