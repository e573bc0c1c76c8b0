using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.Windows.Forms;
using LannoRex.Api.Properties;
using LannoRex.Api.Wpf;
using Timer = System.Windows.Forms.Timer;

namespace LannoRex.Api.WinForms
{
    [DefaultEvent("Click")]
    [ToolboxBitmap(typeof(UpdateDisplay), "UpdateDisplayIcon.png")]
    [LocalizedDescription("UpdateDisplay_ToolboxDescription")]
    public class UpdateDisplay : Control, IUpdateApplication, ISupportInitialize, IControlInvoker
    {
        private const int MillisecondsPerMinute = 60000;
        private const int MillisecondsPerSecond = 1000;
        private const double FadeSpeed = 2000d;

        private static readonly object UpdateReadyEvent;
        private static readonly object StateChangedEvent;

        private readonly UpdateViewModel viewModel;
        private readonly StatusButton statusButton;
        private readonly FormHost formHost;
        private readonly UpdateContextMenu2 contextMenu;
        private readonly ToolTip toolTip;
        private UpdateControlClickAction clickAction;
        private bool autoStart;
        private Timer? recheckTimer;
        private object? recheckObject;
        private Timer? autoHideTimer;
        private object? autoHideObject;
        private DateTime? fadeOutStart;
        private readonly Timer fadeOutTimer;
        private ApplyUpdateOptions applyUpdateOptions;
        private IDictionary? initialSharedProperties;
        private string? applicationName;
        private int fixedWidth;
        private int fixedHeight;
        private bool wasMouseDown;
        private bool mouseDown;
        private bool isKeyDown;
        private bool isMouseOverControl;
        private bool isInResizeControl;
        private bool performingClick;
        private bool isInitializing;
        private bool recheckTimerQueued;
        private readonly Carousel<Image> carousel;

        static UpdateDisplay()
        {
            UpdateReadyEvent = new object();
            StateChangedEvent = new object();
            TypeDescriptor.AddProvider(new DesignTimeDescriptionProvider(TypeDescriptor.GetProvider(typeof(UpdateDisplay))), typeof(UpdateDisplay));
        }

        public UpdateDisplay()
        {
            this.applicationName = string.Empty;
            this.viewModel = new UpdateViewModel();
            this.statusButton = new StatusButton();
            this.formHost = new (this.viewModel, this.statusButton, this);
            this.contextMenu = new (this.viewModel, this);
            this.carousel = new (this);
            this.carousel.FrameChanged += this.OnCarouselFrameChanged;

            this.AutoSize = true;
            this.Padding = this.statusButton.ContentPadding;
            this.ContextMenuStrip = this.contextMenu;
            this.fadeOutTimer = new Timer();
            this.fadeOutTimer.Interval = 30;
            this.fadeOutTimer.Tick += this.OnFadeOutTimerTick;
            this.autoStart = true;
            this.SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.SupportsTransparentBackColor | ControlStyles.Selectable | ControlStyles.ResizeRedraw, true);
            this.viewModel.PropertyChanged += this.OnViewModelPropertyChanged;
            this.statusButton.ContentPadding = this.Padding;
            this.toolTip = new ();
            this.UpdateDisplayToolTip();
        }

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    this.formHost?.Dispose();
                    this.contextMenu?.Dispose();
                    this.toolTip?.Dispose();
                    this.carousel.Dispose();
                    this.ExitRecheckMode();
                    this.ExitAutoHideMode();
                    this.fadeOutTimer?.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        private void OnViewModelPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (this.InvokeRequired && this.IsHandleCreated)
                this.Invoke(new PropertyChangedEventHandler(this.OnViewModelPropertyChanged), new object?[] { sender, e });
            else
            {
                this.FadeInStart();
                if (this.AutoHideDelaySeconds != 0)
                    this.Visible = true;
                this.UpdateDisplayToolTip();
                this.Invalidate();

                if (e.PropertyName == "UpdateState")
                {
                    if (this.viewModel.LastError == null && this.viewModel.State == UpdateState2.ReadyToApply)
                        this.RaiseOnUpdateReady();
                    else if (this.viewModel.CanApplyUpdate())
                    {
                        if (this.formHost.IsVisible)
                            this.formHost.Close();
                    }
                    else
                        this.StartRecheckTimerIfNeeded();
                }
                else
                    this.StartRecheckTimerIfNeeded();
            }
        }

        /// <summary>
        /// Gets or sets whether the control should be automatically sized and positioned to fit its content.
        /// </summary>
        /// <returns>
        /// <c>true</c> if the size of the control should automatically adjust to fit the control's content; otherwise, <c>false</c>. The default is <c>true</c>.
        /// </returns>
        [DefaultValue(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Browsable(true)]
        public override bool AutoSize
        {
            get => base.AutoSize;
            set
            {
                base.AutoSize = value;
                this.ResizeControl();
            }
        }

        /// <summary>
        /// Specifies the border style for the control.
        /// </summary>
        /// <returns>
        /// One of the <see cref="System.Windows.Forms.BorderStyle"/> values.
        /// The default is <see cref="System.Windows.Forms.BorderStyle.FixedSingle"/>.
        /// </returns>
        /// <exception cref="System.ComponentModel.InvalidEnumArgumentException">
        /// The assigned value is not one of the border styles specified in <see cref="System.Windows.Forms.BorderStyle"/>.
        /// </exception>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_BorderStyle")]
        [DefaultValue(typeof(System.Windows.Forms.BorderStyle), "FixedSingle")]
        public System.Windows.Forms.BorderStyle BorderStyle
        {
            get => this.statusButton.Border;
            set
            {
                if (value is < System.Windows.Forms.BorderStyle.None or > System.Windows.Forms.BorderStyle.Fixed3D)
                    throw new InvalidEnumArgumentException("value", (int)value, typeof(System.Windows.Forms.BorderStyle));
                this.statusButton.Border = value;
                this.ResizeControl();
            }
        }

        /// <summary>
        /// Gets or sets determines what will happen when the user clicks the control.
        /// </summary>
        /// <returns>
        /// One of the <see cref="LannoRex.Api.Wpf.UpdateControlClickAction"/> values.
        /// The default is <see cref="LannoRex.Api.Wpf.UpdateControlClickAction.Update"/>.
        /// </returns>
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_ClickAction")]
        [DefaultValue(typeof(UpdateControlClickAction), "Update")]
        public UpdateControlClickAction ClickAction
        {
            get => this.clickAction;
            set
            {
                if (value is < UpdateControlClickAction.Update or > UpdateControlClickAction.None)
                    throw new InvalidEnumArgumentException("value", (int)value, typeof(UpdateControlClickAction));
                this.clickAction = value;
            }
        }

        /// <summary>
        /// Gets or sets the text describing the application. For example: "To update Sample Application, click here: {0}".
        /// </summary>
        /// <returns>
        /// Contains text describing the application.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ApplicationName")]
        public string ApplicationName
        {
            get => this.applicationName!;
            set
            {
                this.applicationName = value;
                this.OnApplicationNameChanged(EventArgs.Empty);
            }
        }

        private bool ShouldSerializeApplicationName() => !string.IsNullOrEmpty(this.applicationName);

        private void ResetApplicationName() => this.applicationName = string.Empty;

        /// <summary>
        /// Text describing the update summary
        /// </summary>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_SummaryCustomText")]
        public string SummaryCustomText
        {
            get => this.formHost.SummaryText!;
            set => this.formHost.SummaryText = value;
        }

        private bool ShouldSerializeSummaryCustomText() => !string.IsNullOrEmpty(this.formHost.SummaryText);

        private void ResetSummaryCustomText() => this.formHost.SummaryText = null!;

        /// <summary>
        /// Html describing the update summary
        /// </summary>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_SummaryCustomHtml")]
        public string SummaryCustomHtml
        {
            get => this.formHost.SummaryHtml!;
            set => this.formHost.SummaryHtml = value;
        }

        private bool ShouldSerializeSummaryCustomHtml() => !string.IsNullOrEmpty(this.formHost.SummaryHtml);

        private void ResetSummaryCustomHtml() => this.formHost.SummaryHtml = null!;

        /// <summary>
        /// Gets or sets the image that should be displayed when an update is ready to be applied and the control is small.
        /// </summary>
        /// <returns>
        /// The image that should be displayed when an update is ready to be applied and the control is small.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyImageSmall")]
        public Image ReadyToApplyImageSmall
        {
            get => this.statusButton.ReadyToApplyFrames.GetFrame(0)!;
            set
            {
                this.statusButton.ReadyToApplyImage = value;
                this.Invalidate();
            }
        }

        /// <summary>
        /// Gets a value that determines whether the <see cref="ReadyToApplyImageSmall"/> property needs to be persisted.
        /// </summary>
        private bool ShouldSerializeReadyToApplyImageSmall() => this.statusButton.ReadyToApplyImage != null;

        /// <summary>
        /// Resets the <see cref="ReadyToApplyImageSmall"/> property to its default value.
        /// </summary>
        private void ResetReadyToApplyImageSmall()
        {
            this.statusButton.ReadyToApplyImage = null!;
            this.Invalidate();
        }

        /// <summary>
        /// Gets or sets the image that should be displayed when an update is ready to be applied and the control is large.
        /// </summary>
        /// <returns>
        /// The image that should be displayed when an update is ready to be applied and the control is large.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyImageLarge")]
        public Image ReadyToApplyImageLarge
        {
            get => this.statusButton.ReadyToApplyLargeFrames.GetFrame(0)!;
            set
            {
                this.statusButton.ReadyToApplyImageLarge = value;
                this.formHost.Refresh();
            }
        }

        /// <summary>
        /// Gets a value that determines whether the <see cref="ReadyToApplyImageLarge"/> property needs to be persisted.
        /// </summary>
        private bool ShouldSerializeReadyToApplyImageLarge() => this.statusButton.ReadyToApplyImageLarge != null;

        /// <summary>
        /// Resets the <see cref="ReadyToApplyImageLarge"/> property to its default value.
        /// </summary>
        private void ResetReadyToApplyImageLarge()
        {
            this.statusButton.ReadyToApplyImageLarge = null!;
            this.formHost.Refresh();
        }

        /// <summary>
        /// Gets or sets the image that should be displayed when no update is available and the control is small.
        /// </summary>
        /// <returns>
        /// The image that should be displayed when no update is available and the control is small.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateImageSmall")]
        public Image NoUpdateImageSmall
        {
            get => this.statusButton.NoUpdateSmallFrames.GetFrame(0)!;
            set
            {
                this.statusButton.NoUpdateImageSmall = value;
                this.Invalidate();
            }
        }

        /// <summary>
        /// Gets a value that determines whether the <see cref="NoUpdateImageSmall"/> property needs to be persisted.
        /// </summary>
        private bool ShouldSerializeNoUpdateImageSmall() => this.statusButton.NoUpdateImageSmall != null;

        /// <summary>
        /// Resets the <see cref="NoUpdateImageSmall"/> property to its default value.
        /// </summary>
        private void ResetNoUpdateImageSmall()
        {
            this.statusButton.NoUpdateImageSmall = null!;
            this.Invalidate();
        }

        /// <summary>
        /// Gets or sets the image that should be displayed when no update is available and the control is large.
        /// </summary>
        /// <returns>
        /// The image that should be displayed when no update is available and the control is large.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateImageLarge")]
        public Image NoUpdateImageLarge
        {
            get => this.statusButton.NoUpdateLargeFrames.GetFrame(0)!;
            set
            {
                this.statusButton.NoUpdateImageLarge = value;
                this.formHost.Refresh();
            }
        }

        /// <summary>
        /// Gets a value that determines whether the <see cref="NoUpdateImageLarge"/> property needs to be persisted.
        /// </summary>
        private bool ShouldSerializeNoUpdateImageLarge() => this.statusButton.NoUpdateImageLarge != null;

        /// <summary>
        /// Resets the <see cref="NoUpdateImageLarge"/> property to its default value.
        /// </summary>
        private void ResetNoUpdateImageLarge()
        {
            this.statusButton.NoUpdateImageLarge = null!;
            this.formHost.Refresh();
        }

        /// <summary>
        /// Gets or sets the description that should be displayed when an update is ready to be applied.
        /// </summary>
        /// <returns>
        /// The text that should be displayed when an update is ready to be applied.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_ReadyToApplyCustomText")]
        public string ReadyToApplyCustomText
        {
            get => this.statusButton.ReadyToApplyCustomText!;
            set
            {
                this.statusButton.ReadyToApplyCustomText = value;
                this.ResizeControl();
                this.UpdateDisplayToolTip();
                this.Invalidate();
                this.formHost.Refresh();
            }
        }

        private bool ShouldSerializeReadyToApplyCustomText() => !string.IsNullOrEmpty(this.statusButton.ReadyToApplyCustomText);

        private void ResetReadyToApplyCustomText()
        {
            this.statusButton.ReadyToApplyCustomText = null!;
            this.ResizeControl();
            this.UpdateDisplayToolTip();
            this.Invalidate();
            this.formHost.Refresh();
        }

        /// <summary>
        /// Gets or sets the description that should be displayed when no update is available.
        /// </summary>
        /// <returns>
        /// The text that should be displayed when no update is available.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_NoUpdateCustomText")]
        public string NoUpdateCustomText
        {
            get => this.statusButton.NoUpdateCustomText!;
            set
            {
                this.statusButton.NoUpdateCustomText = value;
                this.ResizeControl();
                this.UpdateDisplayToolTip();
                this.Invalidate();
                this.formHost.Refresh();
            }
        }

        private bool ShouldSerializeNoUpdateCustomText() => !string.IsNullOrEmpty(this.statusButton.NoUpdateCustomText);

        private void ResetNoUpdateCustomText()
        {
            this.statusButton.NoUpdateCustomText = null!;
            this.ResizeControl();
            this.UpdateDisplayToolTip();
            this.Invalidate();
            this.formHost.Refresh();
        }

        /// <summary>
        /// Gets or sets whether the background updater should be automatically started when appropriate.
        /// </summary>
        /// <returns>
        /// <c>true</c> if the background updater should be automatically started when appropriate. The default is <c>true</c>.
        /// </returns>
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_AutoStart")]
        [DefaultValue(true)]
        public bool AutoStart
        {
            get => this.autoStart;
            set
            {
                this.autoStart = value;
                this.EnterRecheckMode();
            }
        }

        /// <summary>
        /// Gets or sets the number of minutes to wait after checking for an update and finding none before doing another check. The countdown starts as soon as the check is finished.
        /// </summary>
        /// <returns>
        /// The number of minutes to wait between rechecking for updates. <c>0</c> if the recheck functionality is disabled. The default is <c>0</c>.
        /// </returns>
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_RecheckDelayMinutes")]
        [DefaultValue(0)]
        public int RecheckDelayMinutes
        {
            get
            {
                if (this.recheckTimer != null)
                    return this.recheckTimer.Interval / MillisecondsPerMinute;
                return 0;
            }
            set
            {
                if (value == this.RecheckDelayMinutes) return;

                // Timer.Interval is 32-bit signed and counted in milliseconds.
                if (value is < 0 or > int.MaxValue / MillisecondsPerMinute)
                    throw new ArgumentOutOfRangeException(nameof(value), value, string.Format(CultureInfo.CurrentCulture, Resources.csh, int.MaxValue / MillisecondsPerMinute));

                if (value == 0)
                {
                    if (this.recheckTimer != null)
                        this.ExitRecheckMode();
                }
                else
                {
                    if (this.recheckTimer == null)
                    {
                        this.recheckObject = new ();
                        this.recheckTimer = new ();
                        this.recheckTimer.Tick += this.OnRecheckTimerTick;
                        this.recheckTimer.Tag = this.recheckObject; // we use this to "kill" recheck events already queued up
                    }
                    else
                        this.StopRecheckTimer();
                    this.recheckTimer.Interval = value * MillisecondsPerMinute;
                    this.StartRecheckTimerIfNeeded();
                }
            }
        }

        /// <summary>
        /// Gets or sets the number of seconds to wait after showing the user an update summary before hiding the control and showing summary display. <c>0</c> if the auto-hide functionality is disabled. The default is <c>0</c>.
        /// </summary>
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_AutoHideDelaySeconds")]
        [DefaultValue(0)]
        public int AutoHideDelaySeconds
        {
            get
            {
                if (this.autoHideTimer != null)
                    return this.autoHideTimer.Interval / MillisecondsPerSecond;
                return 0;
            }
            set
            {
                if (value == this.AutoHideDelaySeconds) return;

                // Timer.Interval is 32-bit signed and counted in milliseconds.
                if (value is < 0 or > int.MaxValue / MillisecondsPerSecond)
                    throw new ArgumentOutOfRangeException(nameof(value), value, string.Format(CultureInfo.CurrentCulture, Resources.csh, int.MaxValue / MillisecondsPerSecond));

                if (value == 0)
                {
                    if (this.autoHideTimer != null)
                        this.ExitAutoHideMode();
                }
                else
                {
                    if (this.autoHideTimer == null)
                    {
                        this.autoHideObject = new ();
                        this.autoHideTimer = new ();
                        this.autoHideTimer.Tick += this.OnAutoHideTimerTick;
                        this.autoHideTimer.Tag = this.autoHideObject; // we use this to "kill" auto-hide events already queued up
                    }
                    else
                        this.StopAutoHideTimer();
                    this.autoHideTimer.Interval = value * MillisecondsPerSecond;
                    this.StartAutoHideTimerIfNeeded();
                }
            }
        }

        /// <summary>
        /// Gets or sets whether to automatically show a dialog when an update is ready to be applied. <c>false</c> if the auto-show functionality is disabled. The default is <c>true</c>.
        /// </summary>
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_ShowUpdateSummary")]
        [DefaultValue(true)]
        public bool ShowUpdateSummary
        {
            get => this.formHost.ExpandedLayout;
            set => this.formHost.ExpandedLayout = value;
        }

        /// <summary>
        /// Gets or sets the option used to configure what happens when the user confirms they want to update.
        /// </summary>
        /// <returns>
        /// One of the <see cref="ApplyUpdateOptions"/> values.
        /// The default is <see cref="ApplyUpdateOptions.None"/>.
        /// </returns>
        [LocalizedCategory("Category_Behavior")]
        [LocalizedDescription("Description_ApplyUpdateOptions")]
        [DefaultValue(typeof(ApplyUpdateOptions), "None")]
        [Editor(typeof(ApplyUpdateOptionsEditor), typeof(System.Drawing.Design.UITypeEditor))]
        public ApplyUpdateOptions ApplyUpdateOptions
        {
            get => this.applyUpdateOptions;
            set
            {
                if ((int)value is < 0 or > 63)
                    throw new InvalidEnumArgumentException("value", (int)value, typeof(ApplyUpdateOptions));
                this.applyUpdateOptions = value;
            }
        }

        /// <summary>
        /// Gets or sets the border color of the control.
        /// </summary>
        /// <returns>
        /// The border color of the control.
        /// The default is the <c>ActiveBorder</c> system color.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_BorderColor")]
        [DefaultValue(typeof(Color), "ActiveBorder")]
        public Color BorderColor
        {
            get => this.statusButton.BorderColor;
            set
            {
                this.statusButton.BorderColor = value;
                this.Invalidate();
            }
        }

        /// <summary>
        /// Gets or sets the style of the control.
        /// </summary>
        /// <returns>
        /// One of the <see cref="LannoRex.Api.ControllerDisplayMode"/> values.
        /// The default is <see cref="LannoRex.Api.ControllerDisplayMode.ImageAndLongText"/>.
        /// </returns>
        [LocalizedCategory("Category_Appearance")]
        [LocalizedDescription("Description_DisplayMode")]
        [DefaultValue(typeof(ControllerDisplayMode), "ImageAndLongText")]
        public ControllerDisplayMode DisplayMode
        {
            get => this.statusButton.DisplayMode;
            set
            {
                if (value is < ControllerDisplayMode.None or > ControllerDisplayMode.ImageAndLongText)
                    throw new InvalidEnumArgumentException("value", (int)value, typeof(ControllerDisplayMode));
                this.statusButton.DisplayMode = value;
                this.ResizeControl();
                this.Invalidate();
            }
        }

        /// <summary>
        /// Gets or sets the <see cref="LannoRex.Api.UpdateController"/> component that will perform update checking.
        /// </summary>
        /// <returns>
        /// The <see cref="LannoRex.Api.UpdateController"/> component that will perform update checking.
        /// </returns>
        [LocalizedCategory("Category_Data")]
        [LocalizedDescription("Description_UpdateController")]
        [DefaultValue(null)]
        public UpdateController? UpdateController
        {
            get => this.viewModel.Controller;
            set
            {
                this.viewModel.Controller = value;
                this.EnterRecheckMode();
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IDictionary? InitialSharedProperties
        {
            get
            {
                if (this.initialSharedProperties == null)
                    this.initialSharedProperties = new Hashtable();

                return this.initialSharedProperties;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override Image? BackgroundImage
        {
            get => base.BackgroundImage;
            set => base.BackgroundImage = value;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override ImageLayout BackgroundImageLayout
        {
            get => base.BackgroundImageLayout;
            set => base.BackgroundImageLayout = value;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override string Text
        {
            get => base.Text;
            set { }
        }

        public override ContextMenuStrip? ContextMenuStrip
        {
            get
            {
                if (ReferenceEquals(base.ContextMenuStrip, this.contextMenu))
                    return null;
                return base.ContextMenuStrip;
            }
            set
            {
                if (value != null)
                    base.ContextMenuStrip = value;
                else if (base.ContextMenuStrip == null)
                    base.ContextMenuStrip = this.contextMenu;
                else
                    base.ContextMenuStrip = null;
            }
        }

        protected override Padding DefaultPadding => StatusButton.DefaultPadding;

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            this.Invalidate();
        }

        protected override void OnLostFocus(EventArgs e)
        {
            base.OnLostFocus(e);
            this.Invalidate();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            this.FadeInStart();
            if (e.Button == MouseButtons.Left)
            {
                this.mouseDown = true;
                this.wasMouseDown = true;
                this.Invalidate();
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            this.FadeInStart();
            if (e.Button == MouseButtons.Left)
            {
                this.wasMouseDown = false;
                var isDown = this.mouseDown;
                this.mouseDown = false;
                this.Invalidate();
                if (isDown && this.ClientRectangle.Contains(new Point(e.X, e.Y)) && !this.isKeyDown)
                    this.PerformClick();
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            this.FadeInStart();

            var wasMouseOverControl = this.isMouseOverControl;
            this.isMouseOverControl = this.ClientRectangle.Contains(new Point(e.X, e.Y));

            var isDown = this.wasMouseDown && e.Button == MouseButtons.Left && this.isMouseOverControl;
            if (isDown != this.mouseDown || !wasMouseOverControl)
            {
                this.mouseDown = isDown;
                this.Invalidate();
            }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            this.mouseDown = false;
            this.isMouseOverControl = false;
            this.Invalidate();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            if (e.Handled) return;

            this.FadeInStart();

            if (e.KeyCode == Keys.Space && e.KeyData == Keys.Space && !e.Shift)
            {
                this.isKeyDown = true;
                this.Invalidate();
            }
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);

            if (e.Handled) return;

            this.FadeInStart();

            if (e.KeyCode == Keys.Space && e.KeyData == Keys.Space && !e.Shift)
            {
                var wasDown = this.isKeyDown;
                this.isKeyDown = false;
                this.Invalidate();
                if (wasDown && !this.mouseDown)
                    this.PerformClick();
            }
        }

        protected override void OnPaddingChanged(EventArgs e)
        {
            this.statusButton.ContentPadding = this.Padding;
            this.ResizeControl();
            this.Invalidate();
            base.OnPaddingChanged(e);
        }

        // hook into AutoSize
        protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
        {
            if ((specified & BoundsSpecified.Width) == BoundsSpecified.Width)
                this.fixedWidth = width;
            if ((specified & BoundsSpecified.Height) == BoundsSpecified.Height)
                this.fixedHeight = height;
            if (this.AutoSize && !this.isInResizeControl)
            {
                this.ResizeControl();
                base.SetBoundsCore(x, y, this.Width, this.Height, specified & ~BoundsSpecified.Size);
            }
            else
                base.SetBoundsCore(x, y, width, height, specified);
        }

        public override Size GetPreferredSize(Size proposedSize)
        {
            using var g = Graphics.FromHwnd(IntPtr.Zero);
            this.statusButton.TextFont = this.Font;
            return this.statusButton.MeasurePreferredSize(g, this.IsRightToLeftForMe());
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            this.ResizeControl();
            this.Invalidate();
        }

        private void UpdateDisplayToolTip()
        {
            var description = this.GetDescriptionText();
            if (description != this.toolTip.GetToolTip(this))
                this.toolTip.SetToolTip(this, description);
        }

        private string GetDescriptionText()
        {
            var str = string.IsNullOrEmpty(applicationName)
                          ? statusButton.GetStatusText(this.viewModel, false)
                          : this.applicationName + Environment.NewLine + statusButton.GetStatusText(this.viewModel, false);

            if (this.viewModel.LastError != null)
                str = str + Environment.NewLine + Resources.ctx;

            string strHint = null!;
            if (this.clickAction == UpdateControlClickAction.Update)
            {
                if (this.viewModel.Controller is { IsBusy: false })
                {
                    if (this.viewModel.State == UpdateState2.Idle)
                        strHint = Resources.dbt;
                    else if (this.viewModel.State == UpdateState2.ReadyToApply)
                        strHint = Resources.dbr;
                    else if (this.viewModel.LastError != null)
                        strHint = Resources.dbt;
                }
            }
            else if (this.clickAction == UpdateControlClickAction.ShowDetailsForm)
                strHint = Resources.dbs;

            if (string.IsNullOrEmpty(strHint))
                return str;
            return str + Environment.NewLine + strHint;
        }

        private void OnCarouselFrameChanged(object? sender, FrameChangedArgs<Image> e) => this.Invalidate();

        /// <summary>
        /// Raises the <see cref="System.Windows.Forms.Control.Paint"/> event.
        /// </summary>
        /// <param name="e">A <see cref="System.Windows.Forms.PaintEventArgs"/> that contains the event data.
        /// </param>
        protected override void OnPaint(PaintEventArgs e)
        {
            this.statusButton.BackColor = this.BackColor;
            this.statusButton.ForeColor = this.ForeColor;
            this.statusButton.TextFont = this.Font;

            this.carousel.CurrentFrames = this.statusButton.GetModernImage(this.viewModel);
            if (this.fadeOutStart.HasValue)
            {
                var opacity = (DateTime.Now - this.fadeOutStart.Value).TotalMilliseconds;
                var intOpacity = (byte)Math.Min(255.0, Math.Max(0.0, 255.0 - (opacity * 255.0 / FadeSpeed)));

                var bitmap = new Bitmap(this.ClientRectangle.Width, this.ClientRectangle.Height, PixelFormat.Format32bppArgb);
                try
                {
                    using (var g = Graphics.FromImage(bitmap))
                    {
                        g.Clear(this.BackColor);
                        this.statusButton.DrawItem(this.viewModel, g, this.carousel, new Rectangle(0, 0, this.ClientRectangle.Width, this.ClientRectangle.Height), this.Enabled, this.Focused, this.mouseDown || this.isKeyDown, this.isMouseOverControl, this.IsRightToLeftForMe());
                    }

                    using (var bgBrush = new SolidBrush(this.BackColor))
                        e.Graphics.FillRectangle(bgBrush, this.ClientRectangle);
                    IconRenderer.DrawImageWithAlpha(e.Graphics, bitmap, this.ClientRectangle, intOpacity);
                }
                finally
                {
                    bitmap?.Dispose();
                }
            }
            else
                this.statusButton.DrawItem(this.viewModel, e.Graphics, this.carousel, this.ClientRectangle, this.Enabled, this.Focused, this.mouseDown || this.isKeyDown, this.isMouseOverControl, this.IsRightToLeftForMe());

            base.OnPaint(e);
        }

        private bool IsRightToLeftForMe()
        {
            Control? ctl = this;
            while (ctl is not null)
            {
                if (ctl.RightToLeft == RightToLeft.Yes)
                    return true;
                if (ctl.RightToLeft == RightToLeft.No)
                    return false;
                ctl = ctl.Parent;
            }

            return CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft;
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            this.EnterRecheckMode();
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            this.EnterRecheckMode();
        }

        /// <summary>
        /// Performs the automatic update check once, as soon as the control and its controller are ready.
        /// </summary>
        private void EnterRecheckMode()
        {
            if (this.isInitializing || DesignModeDetector.IsInDesignMode(this) || !this.autoStart)
                return;

            if (this.UpdateController != null && this.UpdateController.CurrentUpdate == null &&
                this.UpdateController.ControllerState == DisplayStyle.Idle && this.IsHandleCreated &&
                this.Visible && !this.recheckTimerQueued)
            {
                this.recheckTimerQueued = true;
                ((IUpdateApplication)this).StartCheck();
            }
        }

        /// <summary>
        /// Starts the recheck timer if appropriate; otherwise stops it.
        /// </summary>
        private void StartRecheckTimerIfNeeded()
        {
            if (!this.isInitializing &&
                !DesignModeDetector.IsInDesignMode(this) &&
                this.autoStart &&
                this.UpdateController != null &&
                this.UpdateController.CurrentUpdate == null &&
                this.UpdateController.ControllerState == DisplayStyle.Idle &&
                this.viewModel.State == UpdateState2.NoUpdateAvailable &&
                this.recheckTimer != null)
            {
                this.recheckTimer.Start();
            }
            else
            {
                if (this.recheckTimer == null)
                    return;

                this.StopRecheckTimer();
            }
        }

        /// <summary>
        /// Resets the recheck timer's state, but does not exit recheck mode.
        /// </summary>
        private void StopRecheckTimer()
        {
            if (this.recheckTimer == null)
                return;
            // stop the timer and use a new tag object, so any callbacks that already fired but didn't complete won't actually do recheck.
            this.recheckTimer.Stop();
            this.recheckObject = new ();
            this.recheckTimer.Tag = this.recheckObject;
        }

        /// <summary>
        /// Exits the "rechecking" mode, clearing the timer, its event subscriptions, and resources.
        /// </summary>
        /// <remarks>
        /// This method can be called multiple times safely.
        /// </remarks>
        private void ExitRecheckMode()
        {
            if (this.recheckTimer != null)
            {
                this.recheckTimer.Tick -= this.OnRecheckTimerTick;
                this.recheckTimer.Stop();
                this.recheckTimer.Dispose();
                this.recheckTimer = null;
                this.recheckObject = null!;
            }
        }

        private void OnRecheckTimerTick(object? sender, EventArgs e)
        {
            if (sender is not Timer recheckTimer)
                return;

            if (recheckTimer.Tag != this.recheckObject)
                return;

            if (this.viewModel.State == UpdateState2.NoUpdateAvailable || this.viewModel.State == UpdateState2.Idle)
                ((IUpdateApplication)this).StartCheck();
        }

        private void FadeInStart()
        {
            if (this.AutoHideDelaySeconds != 0 && this.fadeOutStart != null)
            {
                this.fadeOutStart = null;
                this.Invalidate();
            }
            this.StopAutoHideTimer();
            this.StartAutoHideTimerIfNeeded();
        }

        private void StartAutoHideTimerIfNeeded()
        {
            if (this.autoHideTimer == null)
                return;

            var status = this.viewModel.State;
            if (status != UpdateState2.Checking && status != UpdateState2.Downloading &&
                this.viewModel.LastError == null && !DesignModeDetector.IsInDesignMode(this))
                this.autoHideTimer.Start();
        }

        // make sure that the AutoHide timer is stopped, and any queued up autohide events will not perform actions.
        private void StopAutoHideTimer()
        {
            if (this.autoHideTimer == null)
                return;
            // stop the timer and use a new tag object, so any callbacks that already fired but didn't complete won't actually do the action.
            this.autoHideTimer.Stop();
            this.autoHideObject = new ();
            this.autoHideTimer.Tag = this.autoHideObject;
            this.fadeOutStart = null;
            this.fadeOutTimer.Stop();
        }

        // clear out all state if the timer is not needed anymore, so we can save memory and also prevent any queued up autohide events from performing actions.
        private void ExitAutoHideMode()
        {
            if (this.autoHideTimer == null)
                return;

            this.autoHideTimer.Tick -= this.OnAutoHideTimerTick;
            this.autoHideTimer.Stop();
            this.autoHideTimer.Dispose();
            this.autoHideTimer = null;
            this.autoHideObject = null;
            this.fadeOutStart = null;
        }

        private void OnAutoHideTimerTick(object? sender, EventArgs e)
        {
            if (sender is not Timer autoHideTimer)
                return;

            if (autoHideTimer.Tag == this.autoHideObject && this.Visible)
            {
                if (!this.fadeOutStart.HasValue)
                {
                    this.fadeOutStart = DateTime.Now;
                    this.fadeOutTimer.Start();
                }
            }
            else
                autoHideTimer.Stop();
        }

        private void OnFadeOutTimerTick(object? sender, EventArgs e)
        {
            if (this.fadeOutStart.HasValue && this.Visible && !this.formHost.IsVisible && !this.isMouseOverControl)
            {
                var intSeconds = (DateTime.Now - this.fadeOutStart.Value).TotalMilliseconds;
                if (intSeconds < FadeSpeed)
                    this.Invalidate();
                else
                {
                    this.Visible = false;
                    this.fadeOutTimer.Stop();
                    this.fadeOutStart = null;
                }
            }
            else
            {
                this.fadeOutTimer.Stop();
                this.fadeOutStart = null;
            }
        }

        protected override void OnClick(EventArgs? e)
        {
            if (this.performingClick)
                base.OnClick(e);
        }

        public void ShowDetailsPopup() => ((IUpdateApplication)this).ShowDetails();

        public void PerformClick()
        {
            this.FadeInStart();
            try
            {
                this.performingClick = true;
                this.mouseDown = false;
                this.isKeyDown = false;
                this.Invalidate();

                if (this.clickAction == UpdateControlClickAction.Update)
                {
                    if (this.viewModel.Controller is { IsBusy: false })
                    {
                        if (this.viewModel.State == UpdateState2.Idle)
                            ((IUpdateApplication)this).StartCheck();
                        else if (this.viewModel.State == UpdateState2.ReadyToApply)
                            ((IUpdateApplication)this).ApplyUpdate();
                        else if (this.viewModel.LastError != null)
                            ((IUpdateApplication)this).StartCheck();
                    }
                }
                else if (this.clickAction == UpdateControlClickAction.ShowDetailsForm)
                    ((IUpdateApplication)this).ShowDetails();

                this.OnClick(EventArgs.Empty);
            }
            finally
            {
                this.performingClick = false;
            }
        }

        private void ResizeControl()
        {
            if (this.isInResizeControl)
                return;

            try
            {
                this.isInResizeControl = true;
                if (this.AutoSize)
                {
                    var width = this.fixedWidth;
                    var height = this.fixedHeight;
                    base.Size = this.PreferredSize;
                    this.fixedWidth = width;
                    this.fixedHeight = height;
                }
                else
                    base.Size = new (this.fixedWidth, this.fixedHeight);
            }
            finally
            {
                this.isInResizeControl = false;
            }
        }

        private void RaiseOnUpdateReady() => this.OnUpdateReady(EventArgs.Empty);

        void IUpdateApplication.ShowDetails()
        {
            if (!this.formHost.IsVisible)
                this.formHost.ShowAt(this.FindForm(), this.RectangleToScreen(this.ClientRectangle));
        }

        void IUpdateApplication.StartCheck()
        {
            var controller = this.UpdateController;
            if (controller != null && controller.ControllerState == DisplayStyle.Idle && !controller.IsDisposed)
                this.viewModel.StartCheck();
        }

        void IUpdateApplication.Cancel()
        {
            var controller = this.UpdateController;
            if (controller == null || !controller.IsBusy)
                return;

            this.UpdateController!.CancelAsync();
        }

        void IUpdateApplication.ApplyUpdate()
        {
            var controller = this.UpdateController;
            var update = this.UpdateController?.CurrentUpdate;
            if (controller == null || update == null || !update.IsDownloaded || controller.ControllerState != DisplayStyle.Idle || controller.IsDisposed)
                return;

            var arguments = this.initialSharedProperties;
            if (arguments is { Count: 0 })
                arguments = null;
            try
            {
                this.UpdateController!.ApplyUpdateCore(this.applyUpdateOptions, arguments, true);
            }
            catch (InvalidOperationException) { }
            catch (InstanceShutdownException) { }
            catch (ValidationException) { }
            catch (UpdateException) { }
        }

        private void OnApplicationNameChanged(EventArgs e)
        {
            if (this.Events[StateChangedEvent] is EventHandler handler)
                handler(this, e);
        }

        event EventHandler IUpdateApplication.StateChanged
        {
            add => this.Events.AddHandler(StateChangedEvent, value);
            remove => this.Events.RemoveHandler(StateChangedEvent, value);
        }

        public void BeginInit() => this.isInitializing = true;

        public void EndInit()
        {
            this.isInitializing = false;
            this.EnterRecheckMode();
        }

        bool IControlInvoker.CanInvoke => this.IsHandleCreated;

        /// <summary>
        /// Raises the <see cref="UpdateReady"/> event.
        /// </summary>
        /// <param name="e">The <see cref="EventArgs"/> that contains the event data.</param>
        protected virtual void OnUpdateReady(EventArgs e)
        {
            if (this.Events[UpdateReadyEvent] is EventHandler handler)
                handler(this, e);
        }

        /// <summary>
        /// Occurs when the update controller indicates the update has been downloaded and can be ready to apply.
        /// </summary>
        [LocalizedCategory("Category_Action")]
        [LocalizedDescription("Event_UpdateReady")]
        public event EventHandler? UpdateReady
        {
            add => this.Events.AddHandler(UpdateReadyEvent, value);
            remove => this.Events.RemoveHandler(UpdateReadyEvent, value);
        }

        bool IControlInvoker.HasBeenDisposed => this.IsDisposed;

        bool IControlInvoker.Visible => this.Visible;
    }
}
