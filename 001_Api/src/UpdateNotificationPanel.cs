/*
 * Shows the state of an update in a WinForms panel: status text, icon, version details, release
 * notes, download progress with a time estimate, errors, and the buttons that drive an
 * IUpdateApplication. Changes from the view model, the application and system colour settings all
 * lead into a few refresh methods (UpdateAll, UpdateStatus, UpdateControllerVersion,
 * UpdateOptions). These refresh methods set label text and show or hide sets of controls through
 * ControlGroup. The layout pass right-aligns the controller version and raises WidthChanged with
 * the width the panel needs. A small HSL colour helper darkens or lightens the gradient
 * background.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using LannoRex.Api.Properties;
using Microsoft.Win32;

internal partial class UpdateNotificationPanel : UserControl, IControlInvoker
{
    /// <summary>
    /// 50,000,000 ticks is 5 seconds; the current time is rounded down to a multiple of this before
    /// the averaging window is placed.
    /// </summary>
    private const long MinimumDifferenceInTicksToUpdatePrediction = 50000000L;
    /// <summary>
    /// 300,000,000 ticks is 30 seconds, the length of the window of samples kept for the speed
    /// average.
    /// </summary>
    private const long MinimumDifferenceInTicksToAveragePrediction = 300000000L;
    /// <summary>
    /// A speed is reported only when the chosen samples are at least 5 seconds apart, so a few
    /// early samples don't give a wild estimate.
    /// </summary>
    private const long MinimumDifferenceInMillisecondsToAveragePrediction = 5000L;
    /// <summary>
    /// The time-left label is rewritten at most once every 200 ms, so it doesn't flicker while
    /// progress events arrive quickly.
    /// </summary>
    private const long MinimumDifferenceInMillisecondsToUpdateLabel = 200L;
    /// <summary>
    /// Keys for the panel's events in the control's Events list; both events share that list.
    /// </summary>
    private static readonly object CloseRequestedEvent = new object();
    private static readonly object WidthChangedEvent = new object();
    private UpdateViewModel _viewModel;
    private IUpdateApplication _application;
    private StatusButton _statusButton;
    /// <summary>
    /// Recent (time, bytes) samples, oldest first, used by GetAverageBytesPerSecond; cleared
    /// whenever the state is not Downloading.
    /// </summary>
    private Queue<ProgressSample> _queue;
    /// <summary>
    /// Time of the last time-left label update; reset to MinValue so the first estimate of a new
    /// download shows at once.
    /// </summary>
    private DateTime _previousDateTime;
    private ControlGroup _progressGroup;
    private ControlGroup _errorGroup;
    private ControlGroup _detailsGroup;
    private bool _primaryButtonVisible;
    private bool _useGradientBackground;
    private bool _expandedLayout;
    private string _summaryText;
    private string _summaryHtml;
    /// <summary>
    /// Width used as the baseline for the preferred-width calculation; while null, the layout pass
    /// does nothing.
    /// </summary>
    private int? _previousWidth;
    private Carousel<Image> _iconCarousel;

    /// <summary>
    /// InitializeComponent must run first so the controls exist and have their designer positions;
    /// each ControlGroup reads the Top values of its controls when it is built. The width is
    /// recorded before UpdateAll so that the layout pass inside it runs.
    /// </summary>
    internal UpdateNotificationPanel(UpdateViewModel viewModel, StatusButton statusButton, IUpdateApplication application)
    {
        InitializeComponent();
        _viewModel = viewModel;
        _application = application;
        _statusButton = statusButton;
        _viewModel.PropertyChanged += OnViewModelPropertyChanged;
        _application.StateChanged += OnApplicationStateChanged;
        _queue = new Queue<ProgressSample>();
        _iconCarousel = new Carousel<Image>(this);
        _iconCarousel.FrameChanged += OnIconLoaded;
        _progressGroup = new ControlGroup(_downloadingProgressBar, _downloadingPercentLabel, _estimatedTimeLabel);
        _progressGroup.GroupVisible = false;
        _errorGroup = new ControlGroup(_errorCaptionLabel, _errorSeparatorLabel, _errorHeaderLabel, _errorTextBox);
        _errorGroup.GroupVisible = false;
        _detailsGroup = new ControlGroup(_updateHeaderLabel, _versionCaptionLabel, _versionLabel, _dateCaptionLabel, _dateLabel, _detailsHeaderLabel, _sizeCaptionLabel, _sizeLabel, _notesViewer, _notesHeaderLabel, _notesCaptionLabel, _summaryCaptionLabel);
        _detailsGroup.GroupVisible = true;
        _previousWidth = Width;
        // Matches the designer's minimum height of 272, the expanded size that ExpandedLayout
        // switches from and back to.
        _expandedLayout = true;
        _primaryButtonVisible = true;
        UpdateAll();
        // SystemEvents is static and holds this handler until it is removed, which Dispose does.
        Microsoft.Win32.SystemEvents.UserPreferenceChanged += OnSystemEventsUserPreferenceChanged;
        UpdateVisualStyleState();
    }

    /// <summary>
    /// Detaches from the static system event, the view model and the application so none of them
    /// keeps calling into a disposed panel.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            Microsoft.Win32.SystemEvents.UserPreferenceChanged -= OnSystemEventsUserPreferenceChanged;
            _viewModel.PropertyChanged -= OnViewModelPropertyChanged;
            _application.StateChanged -= OnApplicationStateChanged;
            _iconCarousel.Dispose();
            components?.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Reads the colour back from the controller version label; the setter gives the same colour to
    /// all four value labels.
    /// </summary>
    public Color HighlightColor
    {
        get { return _controllerVersionLabel.ForeColor; }
        set
        {
            _sizeLabel.ForeColor = _dateLabel.ForeColor = value;
            _versionLabel.ForeColor = value;
            _controllerVersionLabel.ForeColor = value;
        }
    }

    public bool UseGradientBackground
    {
        get
        {
            return _useGradientBackground;
        }
        set
        {
            _useGradientBackground = value;
            UpdateVisualStyleState();
        }
    }

    /// <summary>
    /// With the close button shown, each action button sits 6 px to its left; with it hidden, they
    /// take its place, right edges lined up with its right edge. For example, with the close button
    /// at Left 300 and width 75, a 75 px retry button goes to 219, or to 300 when hidden.
    /// </summary>
    public bool PrimaryButtonVisible
    {
        get
        {
            return _primaryButtonVisible;
        }
        set
        {
            _primaryButtonVisible = value;
            _closeButton.Visible = value;
            if (value)
            {
                _retryButton.Left = _closeButton.Left - _retryButton.Width - 6;
                _applyButton.Left = _closeButton.Left - _applyButton.Width - 6;
                _downloadButton.Left = _closeButton.Left - _downloadButton.Width - 6;
            }
            else
            {
                _retryButton.Left = _closeButton.Right - _retryButton.Width;
                _applyButton.Left = _closeButton.Right - _applyButton.Width;
                _downloadButton.Left = _closeButton.Right - _downloadButton.Width;
            }
        }
    }

    /// <summary>
    /// Setting the same value does nothing. The minimum height switches between 272 and 178 pixels
    /// at 96 DPI and scales with the horizontal DPI: at 144 DPI, 272 becomes 408.
    /// </summary>
    public bool ExpandedLayout
    {
        get
        {
            return _expandedLayout;
        }
        set
        {
            if (value == _expandedLayout)
            {
                return;
            }

            if (value)
            {
                using (var graphics = CreateGraphics())
                {
                    MinimumSize = new Size(MinimumSize.Width, (int)Math.Ceiling(272f * graphics.DpiX / 96f));
                }
            }
            else
            {
                using (var graphics = CreateGraphics())
                {
                    MinimumSize = new Size(MinimumSize.Width, (int)Math.Ceiling(178f * graphics.DpiX / 96f));
                }
            }

            _expandedLayout = value;
            // UpdateStatus reads _expandedLayout to show or hide the notes controls, so the field
            // must be set before it.
            UpdateStatus();
        }
    }

    /// <summary>
    /// The error box and notes viewer take the same back colour as the panel so they blend into it.
    /// </summary>
    public override Color BackColor
    {
        get
        {
            return base.BackColor;
        }
        set
        {
            base.BackColor = value;
            _errorTextBox.BackColor = _notesViewer.BackColor = value;
        }
    }

    public override Color ForeColor
    {
        get
        {
            return base.ForeColor;
        }
        set
        {
            base.ForeColor = value;
            _errorTextBox.ForeColor = _notesViewer.ForeColor = value;
        }
    }

    /// <summary>
    /// Text that takes the place of the update's own summary; the panel refreshes only when the
    /// value really changes.
    /// </summary>
    public string SummaryText
    {
        get { return _summaryText; }
        set
        {
            if (value != _summaryText)
            {
                _summaryText = value;
                UpdateStatus();
            }
        }
    }

    /// <summary>
    /// HTML that takes the place of the update's own summary HTML; the panel refreshes only when
    /// the value really changes.
    /// </summary>
    public string SummaryHtml
    {
        get { return _summaryHtml; }
        set
        {
            if (value != _summaryHtml)
            {
                _summaryHtml = value;
                UpdateStatus();
            }
        }
    }

    protected override void OnResize(EventArgs e)
    {
        base.OnResize(e);
        // The gradient bitmap is made at the control's exact size, so it is drawn again on every
        // resize.
        UpdateVisualStyleState();
    }

    /// <summary>
    /// With the gradient off, there is no background image. With visual styles on, it fills a
    /// vertical gradient from the Control colour to a version 0.1 darker in HSL lightness, or 0.1
    /// lighter when the colour is very dark, and draws a highlight border.
    /// </summary>
    private void UpdateVisualStyleState()
    {
        if (!_useGradientBackground)
        {
            BackgroundImage = null;
            return;
        }

        var bitmap = new Bitmap(Width, Height);
        if (VisualStyleInformation.IsEnabledByUser)
        {
            using (var graphics = Graphics.FromImage(bitmap))
            {
                Color baseColor = SystemColors.Control;
                HslColor hslColor = HslColor.FromColor(baseColor);
                // For the usual light grey (240,240,240), lightness is about 0.941 and drops to
                // about 0.841, which ToColor turns into (214,214,214).
                if (hslColor.Lightness >= 0.1)
                {
                    hslColor.Lightness -= 0.1;
                }
                else
                {
                    hslColor.Lightness += 0.1;
                }
                Color endColor = hslColor.ToColor();
                using (var brush = new LinearGradientBrush(new Rectangle(0, 0, Width, Height), baseColor, endColor, LinearGradientMode.Vertical))
                {
                    graphics.FillRectangle(brush, new Rectangle(0, 0, Width, Height));
                }
                graphics.DrawRectangle(SystemPens.Highlight, 0, 0, Width - 1, Height - 1);
            }
        }
        else
        {
            DrawClassicBackground(bitmap);
        }

        // The new bitmap is assigned before the old one is disposed, so the control never holds an
        // image that has been freed.
        var backgroundImage = BackgroundImage;
        BackgroundImage = bitmap;
        if (backgroundImage != null)
        {
            backgroundImage.Dispose();
        }
    }

    /// <summary>
    /// Draws a 3D-style border inside the bitmap's edges over the Control colour; in high contrast
    /// mode it only fills the plain colour.
    /// </summary>
    private static void DrawClassicBackground(Bitmap bitmap)
    {
        using (var graphics = Graphics.FromImage(bitmap))
        {
            int left = 0;
            int top = 0;
            int right = bitmap.Width - 1;
            int bottom = bitmap.Height - 1;
            if (SystemInformation.HighContrast)
            {
                graphics.Clear(SystemColors.Control);
            }
            else
            {
                graphics.Clear(SystemColors.Control);
                graphics.DrawLine(SystemPens.ControlLight, left, top, right - 1, top);
                graphics.DrawLine(SystemPens.ControlLight, left, top, left, bottom - 1);
                graphics.DrawLine(SystemPens.ControlDarkDark, right, top, right, bottom);
                graphics.DrawLine(SystemPens.ControlDarkDark, left, bottom, right, bottom);
                graphics.DrawLine(SystemPens.ControlDark, right - 1, top + 1, right - 1, bottom - 1);
                graphics.DrawLine(SystemPens.ControlDark, left + 1, bottom - 1, right - 1, bottom - 1);
            }
        }
    }

    /// <summary>
    /// Only changes that can alter system colours, visual styles or window drawing redraw the
    /// background.
    /// </summary>
    private void OnSystemEventsUserPreferenceChanged(object sender, UserPreferenceChangedEventArgs e)
    {
        if (e.Category == UserPreferenceCategory.Accessibility || e.Category == UserPreferenceCategory.Color || e.Category == UserPreferenceCategory.VisualStyle || e.Category == UserPreferenceCategory.Window)
        {
            UpdateVisualStyleState();
        }
    }

    internal void RefreshContent()
    {
        UpdateAll();
    }

    private void OnApplicationStateChanged(object sender, EventArgs e)
    {
        UpdateApplicationName();
    }

    /// <summary>
    /// View model events can come from other threads, so the call is sent to the UI thread with a
    /// blocking Invoke and handled there. A null or empty property name, taken as "everything
    /// changed", or one named property leads to a full refresh; other names refresh only the
    /// matching part and then the buttons.
    /// </summary>
    private void OnViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (InvokeRequired)
        {
            Invoke(new PropertyChangedEventHandler(OnViewModelPropertyChanged), sender, e);
            return;
        }

        if (string.IsNullOrEmpty(e.PropertyName)
            || e.PropertyName == ResourceStrings.GetString("", 60345))
        {
            UpdateAll();
            return;
        }

        if (e.PropertyName == ResourceStrings.GetString("", 59516)
            || e.PropertyName == ResourceStrings.GetString("", 59210)
            || e.PropertyName == ResourceStrings.GetString("", 63547)
            || e.PropertyName == ResourceStrings.GetString("", 57471))
        {
            UpdateStatus();
        }
        else if (e.PropertyName == ResourceStrings.GetString("", 63272))
        {
            UpdateControllerVersion();
        }
        UpdateOptions();
    }

    /// <summary>
    /// Button rules when a controller is present: Download for Unchecked, for NoUpdateAvailable
    /// without an error, or for Updating with an error; Retry for an error while Checking or
    /// Downloading; Cancel for Checking or Downloading without an error; Apply only for
    /// ReadyToApply. Without a controller, every button is hidden.
    /// </summary>
    private void UpdateOptions()
    {
        if (_viewModel.Controller is not null)
        {
            _downloadButton.Visible = _viewModel.State == UpdateState2.Unchecked
                || _viewModel.LastError is null && _viewModel.State == UpdateState2.NoUpdateAvailable
                || _viewModel.State == UpdateState2.Updating && _viewModel.LastError is not null;
            _retryButton.Visible = _viewModel.LastError is not null
                && (_viewModel.State == UpdateState2.Checking || _viewModel.State == UpdateState2.Downloading);
            _applyButton.Visible = _viewModel.State == UpdateState2.ReadyToApply;
            _cancelButton.Visible = _viewModel.LastError is null
                && (_viewModel.State == UpdateState2.Checking || _viewModel.State == UpdateState2.Downloading);
        }
        else
        {
            _downloadButton.Visible = false;
            _retryButton.Visible = false;
            _applyButton.Visible = false;
            _cancelButton.Visible = false;
        }
    }

    private void UpdateAll()
    {
        UpdateApplicationName();
        UpdateStatus();
        UpdateControllerVersion();
        UpdateOptions();
    }

    /// <summary>
    /// Moves the status label up when there is no application name and down below the name when
    /// there is one. The error label and progress group keep their distance from the status label.
    /// This needs the progress controls to share one Top: SharedTop.Value throws if they don't.
    /// </summary>
    private void UpdateApplicationName()
    {
        if (_application is null || string.IsNullOrEmpty(_application.ApplicationName))
        {
            int errorOffset = _errorLabel.Top - _statusLabel.Top;
            int progressOffset = _progressGroup.SharedTop.Value - _statusLabel.Top;
            _statusLabel.Top = _applicationNameLabel.Top + 2;
            _errorLabel.Top = _statusLabel.Top + errorOffset;
            _progressGroup.SharedTop = _statusLabel.Top + progressOffset;
            _applicationNameLabel.Text = string.Empty;
            _applicationNameLabel.Visible = false;
        }
        else
        {
            int errorOffset = _errorLabel.Top - _statusLabel.Top;
            int progressOffset = _progressGroup.SharedTop.Value - _statusLabel.Top;
            _statusLabel.Top = _applicationNameLabel.Top + _applicationNameLabel.Font.Height - 1;
            _errorLabel.Top = _statusLabel.Top + errorOffset;
            _progressGroup.SharedTop = _statusLabel.Top + progressOffset;
            _applicationNameLabel.Text = _application.ApplicationName;
            _applicationNameLabel.Visible = true;
        }
        LayoutForDisplayingProperControlConditionally();
    }

    /// <summary>
    /// With an error, the error group takes the place of the details and progress groups. Otherwise
    /// the details show, the notes controls only in the expanded layout, and the notes come from
    /// the custom summary or the update, then progress is refreshed.
    /// </summary>
    private void UpdateStatus()
    {
        FrameSet<Image> frames = _statusButton.GetClassicImage(_viewModel);
        // Frame sets are compared by reference; the carousel is given a new set only when another
        // one comes back, and its current frame is shown at once.
        if (frames != _iconCarousel.CurrentFrames)
        {
            _iconCarousel.CurrentFrames = frames;
            _applicationIcon.Image = _iconCarousel.CurrentFrame;
        }

        _statusLabel.Text = _statusButton.GetStatusText(_viewModel, false);
        if (_viewModel.LastError is not null)
        {
            _errorTextBox.Text = ExceptionFormatter.FormatMessages(_viewModel.LastError);
            _errorLabel.Visible = true;
            _errorGroup.GroupVisible = true;
            _detailsGroup.GroupVisible = false;
            _progressGroup.GroupVisible = false;
        }
        else
        {
            _errorLabel.Visible = false;
            _errorGroup.GroupVisible = false;
            _detailsGroup.GroupVisible = true;
            _detailsGroup.SetControlVisibility(_notesCaptionLabel, _expandedLayout);
            _detailsGroup.SetControlVisibility(_notesHeaderLabel, _expandedLayout);
            _detailsGroup.SetControlVisibility(_notesViewer, _expandedLayout);

            if (_viewModel.CurrentUpdate is not null && _viewModel.State != UpdateState2.NoUpdateAvailable)
            {
                if (_viewModel.CurrentUpdate.Version is not null)
                {
                    _versionLabel.Text = _viewModel.CurrentUpdate.Version.ToString();
                }
                else
                {
                    _versionLabel.Text = string.Empty;
                }
                _dateLabel.Text = _viewModel.CurrentUpdate.PostedDate.ToLongDateString();
                _sizeLabel.Text = FormatSizeString(_viewModel.TotalBytes);

                // While downloading, the notes are left as they are.
                if (_viewModel.State != UpdateState2.Downloading)
                {
                    // Custom plain text takes the place of the update's summary. The update's HTML
                    // is used only when neither custom value is set. Custom HTML wins over
                    // everything. So custom text alone hides the update's HTML and shows the text
                    // as a message.
                    var summaryText = !string.IsNullOrEmpty(_summaryText)
                        ? _summaryText
                        : _viewModel.CurrentUpdate.HistoricalSummary;
                    var summaryHtml = !string.IsNullOrEmpty(_summaryHtml)
                        ? _summaryHtml
                        : string.IsNullOrEmpty(_summaryText)
                            ? _viewModel.CurrentUpdate.HistoricalSummaryHtml
                            : string.Empty;
                    if (!string.IsNullOrEmpty(summaryHtml))
                    {
                        _notesViewer.SetPendingHtml(summaryHtml);
                    }
                    else
                    {
                        _notesViewer.ShowMessage(summaryText);
                    }
                }
            }
            else
            {
                _versionLabel.Text = string.Empty;
                _dateLabel.Text = string.Empty;
                _sizeLabel.Text = string.Empty;

                if (_viewModel.State == UpdateState2.NoUpdateAvailable)
                {
                    // The same order for the no-update case, using the controller's no-update text
                    // and HTML; with no controller, both are empty.
                    var noUpdateDisplayText = !string.IsNullOrEmpty(_summaryText)
                        ? _summaryText
                        : _viewModel.Controller is not null
                            ? _viewModel.Controller.NoUpdateDisplayText
                            : string.Empty;
                    var noUpdateDisplayHtml = !string.IsNullOrEmpty(_summaryHtml)
                        ? _summaryHtml
                        : _viewModel.Controller is not null && string.IsNullOrEmpty(_summaryText)
                            ? _viewModel.Controller.NoUpdateDisplayHtml
                            : string.Empty;
                    if (!string.IsNullOrEmpty(noUpdateDisplayHtml))
                    {
                        _notesViewer.SetPendingHtml(noUpdateDisplayHtml);
                    }
                    else
                    {
                        _notesViewer.ShowMessage(noUpdateDisplayText);
                    }
                }
                else
                {
                    _notesViewer.ShowMessage(string.Empty);
                }
            }

            UpdateDownloadProgress();
        }
    }

    /// <summary>
    /// With a known total size, the bar shows DownloadedBytes scaled to 0..10000, clamped, and the
    /// percent is worked out from that. Example: 2,500,000 of 10,000,000 bytes gives 2500 and 25
    /// percent. With no size, a marquee runs and the percent is hidden.
    /// </summary>
    private void UpdateDownloadProgress()
    {
        if (_viewModel.State == UpdateState2.Downloading)
        {
            if (_viewModel.CurrentUpdate is not null && _viewModel.TotalBytes > 0)
            {
                _downloadingProgressBar.Style = ProgressBarStyle.Blocks;
                // The product is worked out in long before the division, so small fractions are
                // not lost; the bar's Maximum of 10000 gives 0.01 percent steps.
                _downloadingProgressBar.Value = Math.Min(_downloadingProgressBar.Maximum, Math.Max(_downloadingProgressBar.Minimum, (int)(_viewModel.DownloadedBytes * _downloadingProgressBar.Maximum / _viewModel.TotalBytes)));
                _downloadingPercentLabel.Text = string.Format(CultureInfo.CurrentCulture, Resources.UI_DownloadersPresentPercent, _downloadingProgressBar.Value * 100 / _downloadingProgressBar.Maximum);
                _progressGroup.SetControlVisibility(_downloadingPercentLabel, true);
                // Called on every progress refresh, so each call also adds a sample to the queue,
                // even when the label update below is skipped by the 200 ms limit.
                double? bytesPerSecond = GetAverageBytesPerSecond();
                if (bytesPerSecond.HasValue)
                {
                    DateTime dateTime = DateTime.UtcNow;
                    if ((dateTime - _previousDateTime).TotalMilliseconds >= MinimumDifferenceInMillisecondsToUpdateLabel)
                    {
                        _previousDateTime = dateTime;
                        if (!bytesPerSecond.HasValue || bytesPerSecond.Value == 0)
                        {
                            _estimatedTimeLabel.Text = string.Empty;
                        }
                        else
                        {
                            _estimatedTimeLabel.Text = FormatTimeSpanInJustMinutes(
                                _viewModel.TotalBytes,
                                _viewModel.DownloadedBytes,
                                bytesPerSecond.Value);
                        }
                    }
                }
            }
            else
            {
                _downloadingProgressBar.Style = ProgressBarStyle.Marquee;
                _progressGroup.SetControlVisibility(_downloadingPercentLabel, false);
            }
            _progressGroup.GroupVisible = true;
        }
        else
        {
            // Leaving Downloading drops all samples and the label timer, so a later download does
            // not average in old speeds.
            _queue.Clear();
            _previousDateTime = DateTime.MinValue;
            _estimatedTimeLabel.Text = string.Empty;
            _progressGroup.GroupVisible = false;
        }
    }

    /// <summary>
    /// Adds a sample for now when any bytes have arrived, after dropping samples older than 30
    /// seconds before now rounded down to 5 s. Speed runs from the oldest sample to the newest one
    /// at or before the rounded time. Example: at 12:00:07.3 the window is 11:59:35 to 12:00:05;
    /// samples at 11:59:40 with 1,000,000 bytes and 12:00:05 with 2,000,000 give 40,000 bytes per
    /// second.
    /// </summary>
    private double? GetAverageBytesPerSecond()
    {
        DateTime now = DateTime.UtcNow;
        var lastSpeed = new ProgressSample(now, _viewModel.DownloadedBytes);
        long ticks = now.Ticks - now.Ticks % MinimumDifferenceInTicksToUpdatePrediction;
        DateTime currentDateTime = new DateTime(ticks);
        var t = new DateTime(currentDateTime.Ticks - MinimumDifferenceInTicksToAveragePrediction);
        while (_queue.Count > 0 && _queue.Peek().Timestamp < t)
        {
            _queue.Dequeue();
        }
        // A zero-byte sample is not kept, so the start of a download does not pull the average
        // down.
        if (lastSpeed.BytesReceived > 0)
        {
            _queue.Enqueue(lastSpeed);
        }
        if (_queue.Count >= 2)
        {
            ProgressSample? baseTimeSpeed = null;
            foreach (ProgressSample item in _queue)
            {
                if (item.Timestamp >= t && item.Timestamp <= currentDateTime)
                {
                    baseTimeSpeed = item;
                }
                else if (item.Timestamp > currentDateTime)
                {
                    // Samples are in time order, so the first one past the rounded time ends the
                    // search; the sample just added for now usually falls there.
                    break;
                }
            }
            if (baseTimeSpeed.HasValue)
            {
                // After the trimming above, the head of the queue is the oldest sample in the
                // window.
                ProgressSample lastChangingSpeed = _queue.Peek();
                double sizeDifference = baseTimeSpeed.Value.BytesReceived - lastChangingSpeed.BytesReceived;
                double timeDifference = (baseTimeSpeed.Value.Timestamp - lastChangingSpeed.Timestamp).TotalMilliseconds;
                if (timeDifference >= MinimumDifferenceInMillisecondsToAveragePrediction)
                {
                    return sizeDifference * 1000 / timeDifference;
                }
            }
        }
        return null;
    }

    /// <summary>
    /// Remaining bytes divided by speed, truncated to whole seconds. Under an hour the format gets
    /// minutes and seconds; otherwise hours, minutes and seconds. Example: 9,000,000 bytes left at
    /// 50,000 B/s is 180 s, giving 3 and 0; 4000 s gives 1, 6 and 40.
    /// </summary>
    private static string FormatTimeSpanInJustMinutes(long totalByteSize, long downloadedByteSize, double bytesPerSecond)
    {
        bool done = bytesPerSecond <= 0;
        if (!done)
        {
            long seconds = (long)((totalByteSize - downloadedByteSize) / bytesPerSecond);
            if (seconds < 3600)
            {
                long minutes = seconds / 60;
                long s = seconds % 60;
                return string.Format(CultureInfo.CurrentCulture, Resources.UI_TimeLeftShortFormatMinutesOnly, minutes, s);
            }

            long hours = seconds / 3600;
            long remainingMinutes = (seconds % 3600) / 60;
            long remainingSeconds = seconds % 60;
            return string.Format(CultureInfo.CurrentCulture, Resources.UI_TimeLeftShortFormatHoursSupported, hours, remainingMinutes, remainingSeconds);
        }
        else
        {
            return string.Empty;
        }
    }

    /// <summary>
    /// Uses binary units with 1024 steps; the value passed to each format is a float of that unit,
    /// for example 1,572,864 bytes gives 1.5 to the megabyte format. The threshold 1024 * 1024 *
    /// 1024 still fits in an int.
    /// </summary>
    private static string FormatSizeString(long byteSize)
    {
        if (byteSize < 1024)
        {
            return string.Format(CultureInfo.CurrentCulture, Resources.UI_ByteSizeFormat, byteSize);
        }
        else if (byteSize < 1024 * 1024)
        {
            return string.Format(CultureInfo.CurrentCulture, Resources.UI_KilobyteSizeFormat, byteSize / (float)(1024));
        }
        else if (byteSize < 1024 * 1024 * 1024)
        {
            return string.Format(CultureInfo.CurrentCulture, Resources.UI_MegabyteSizeFormat, byteSize / (1024f * 1024f));
        }
        else
        {
            return string.Format(CultureInfo.CurrentCulture, Resources.UI_GigabyteSizeFormat, byteSize / (1024f * 1024f * 1024f));
        }
    }

    /// <summary>
    /// Scaling changes the width, so the baseline for the preferred-width calculation is taken
    /// again after scaling.
    /// </summary>
    protected override void ScaleCore(float dx, float dy)
    {
        base.ScaleCore(dx, dy);
        _previousWidth = Width;
        LayoutForDisplayingProperControlConditionally();
    }

    /// <summary>
    /// Right-aligns the controller version to the close button's right edge, keeps the caption's
    /// gap in front of it, and stretches the line under both. Then it checks whether the name
    /// label, or the status label when there is no name, would run into the caption at the baseline
    /// width, and asks for that much more width.
    /// </summary>
    private void LayoutForDisplayingProperControlConditionally()
    {
        if (!_previousWidth.HasValue)
        {
            return;
        }
        int right = _closeButton.Right;

        int d = _controllerVersionLabel.Left - _controllerVersionCaptionLabel.Right;
        _controllerVersionLabel.Left = right - _controllerVersionLabel.Width;
        _controllerVersionCaptionLabel.Left = _controllerVersionLabel.Left - _controllerVersionCaptionLabel.Width - d;
        _controllerVersionLine.Left = _controllerVersionCaptionLabel.Left;
        _controllerVersionLine.Width = _controllerVersionLabel.Right - _controllerVersionCaptionLabel.Left;
        // Where the caption's left edge would be in a panel of baseline width. Example: baseline
        // 400, Width 400, caption at 280, name ending at 300 gives an overflow of 20 and a request
        // of 420.
        int diff = _previousWidth.Value - (Width - _controllerVersionCaptionLabel.Left);
        int overflow;
        if (!string.IsNullOrEmpty(_applicationNameLabel.Text))
        {
            overflow = Math.Max(0, _applicationNameLabel.Right - diff);
        }
        else
        {
            overflow = Math.Max(0, _statusLabel.Right - diff);
        }

        OnPreferredWidthChanged(new ValueEventArgs(_previousWidth.Value + overflow));
    }

    private void UpdateControllerVersion()
    {
        if (_viewModel.ControllerVersion is not null)
        {
            _controllerVersionLabel.Text = _viewModel.ControllerVersion.ToString();
        }
        else
        {
            _controllerVersionLabel.Text = string.Empty;
        }
        LayoutForDisplayingProperControlConditionally();
    }

    /// <summary>
    /// The carousel raises this for each new frame of the current set, which keeps the icon
    /// animated.
    /// </summary>
    private void OnIconLoaded(object sender, FrameChangedArgs<Image> e)
    {
        _applicationIcon.Image = e.Frame;
    }

    /// <summary>
    /// Every action handler below acts only while its button is visible, so a click when the button
    /// is hidden does nothing.
    /// </summary>
    private void Cancel(object sender, EventArgs e)
    {
        if (_cancelButton.Visible)
        {
            _application.Cancel();
        }
    }

    private void Download(object sender, EventArgs e)
    {
        if (_downloadButton.Visible)
        {
            // Download and Retry both start a new check.
            _application.StartCheck();
        }
    }

    private void Retry(object sender, EventArgs e)
    {
        if (_retryButton.Visible)
        {
            _application.StartCheck();
        }
    }

    private void Apply(object sender, EventArgs e)
    {
        if (_applyButton.Visible)
        {
            _application.ApplyUpdate();
        }
    }

    private void RequestClose(object sender, EventArgs e)
    {
        OnCloseRequested(EventArgs.Empty);
    }

    /// <summary>
    /// Fills the whole label with a horizontal gradient from its fore colour to transparent; the
    /// header and separator labels use it as a decorative bar.
    /// </summary>
    private void OnContainerPanelPaint(object sender, PaintEventArgs e)
    {
        var label = (Label)sender;
        using var brush = new LinearGradientBrush(label.ClientRectangle, label.ForeColor, Color.Transparent, LinearGradientMode.Horizontal);
        e.Graphics.FillRectangle(brush, label.ClientRectangle);
    }

    protected virtual void OnCloseRequested(EventArgs e)
    {
        EventHandler handler = (EventHandler)Events[CloseRequestedEvent];
        if (handler is not null)
        {
            handler(this, e);
        }
    }

    protected virtual void OnPreferredWidthChanged(ValueEventArgs e)
    {
        EventHandler<ValueEventArgs> handler = (EventHandler<ValueEventArgs>)Events[WidthChangedEvent];
        if (handler is not null)
        {
            handler(this, e);
        }
    }

    public event EventHandler CloseRequested
    {
        add { Events.AddHandler(CloseRequestedEvent, value); }
        remove { Events.RemoveHandler(CloseRequestedEvent, value); }
    }

    public event EventHandler<ValueEventArgs> WidthChanged
    {
        add { Events.AddHandler(WidthChangedEvent, value); }
        remove { Events.RemoveHandler(WidthChangedEvent, value); }
    }

    /// <summary>
    /// These explicit members report handle, disposal and visibility state through IControlInvoker;
    /// the panel passes itself to its Carousel.
    /// </summary>
    bool IControlInvoker.CanInvoke
    {
        get { return base.IsHandleCreated; }
    }

    bool IControlInvoker.HasBeenDisposed
    {
        get { return base.IsDisposed; }
    }

    bool IControlInvoker.Visible
    {
        get { return base.Visible; }
    }

    /// <summary>
    /// An immutable pair of a UTC time and the bytes received so far at that time.
    /// </summary>
    private struct ProgressSample
    {
        private DateTime _timestamp;
        private long _bytesReceived;

        public ProgressSample(DateTime timestamp, long bytesReceived)
        {
            _timestamp = timestamp;
            _bytesReceived = bytesReceived;
        }

        public DateTime Timestamp
        {
            get { return _timestamp; }
        }

        public long BytesReceived
        {
            get { return _bytesReceived; }
        }
    }

    /// <summary>
    /// Shows and hides a set of controls together while remembering each control's own wanted
    /// visibility, so that hiding the group and showing it again brings back those states.
    /// </summary>
    private class ControlGroup
    {
        private Control[] _controls;
        private bool?[] _visibilities;
        private bool _groupVisible;
        private int? _sharedTop;

        public ControlGroup(params Control[] controls)
        {
            _controls = controls ?? new Control[0];
            _visibilities = new bool?[_controls.Length];
            // SharedTop is kept only when every control starts at the same Top; for example, tops
            // 100, 100 and 104 give null.
            int? top = _controls.Length != 0 ? _controls[0].Top : (int?)null;
            for (int i = 0; i < _controls.Length; i++)
            {
                if (top.HasValue && _controls[i].Top != top.Value)
                {
                    top = null;
                }
            }
            _sharedTop = top;
            // Showing the group here records true for every control, so each later visibility is
            // remembered.
            GroupVisible = true;
        }

        /// <summary>
        /// The wanted state is always stored but applied only while the group is shown; otherwise
        /// it takes effect when the group is next shown.
        /// </summary>
        public void SetControlVisibility(Control control, bool visible)
        {
            for (int i = 0; i < _controls.Length; i++)
            {
                if (_controls[i] == control)
                {
                    _visibilities[i] = visible;
                    if (_groupVisible)
                    {
                        _controls[i].Visible = visible;
                    }
                }
            }
        }

        public int? SharedTop
        {
            get
            {
                return _sharedTop;
            }
            // Setting null only clears the value; it moves no control.
            set
            {
                _sharedTop = value;
                if (!value.HasValue)
                {
                    return;
                }
                for (int i = 0; i < _controls.Length; i++)
                {
                    _controls[i].Top = value.Value;
                }
            }
        }

        /// <summary>
        /// Showing uses each control's stored state, true where none is stored yet; hiding turns
        /// off every control but keeps the stored states.
        /// </summary>
        public bool GroupVisible
        {
            set
            {
                _groupVisible = value;
                if (_groupVisible)
                {
                    for (int i = 0; i < _controls.Length; i++)
                    {
                        if (!_visibilities[i].HasValue)
                        {
                            _visibilities[i] = value;
                        }
                        _controls[i].Visible = _visibilities[i].Value;
                    }
                }
                else
                {
                    for (int i = 0; i < _controls.Length; i++)
                    {
                        _controls[i].Visible = false;
                    }
                }
            }
        }
    }

    private struct HslColor
    {
        public double Hue;
        public double Saturation;
        public double Lightness;

        public HslColor(double hue, double saturation, double lightness)
        {
            Hue = hue;
            Saturation = saturation;
            Lightness = lightness;
        }

        /// <summary>
        /// Standard RGB to HSL conversion, with all three values between 0 and 1. Grey colours have
        /// max equal to min and get hue and saturation 0.
        /// </summary>
        public static HslColor FromColor(Color color)
        {
            double red = color.R / 255d;
            double green = color.G / 255d;
            double blue = color.B / 255d;
            double max = Math.Max(Math.Max(red, green), blue);
            double min = Math.Min(Math.Min(red, green), blue);
            double delta = max - min;
            double hue;
            double saturation;
            double lightness = (max + min) / 2d;
            if (max == min)
            {
                hue = 0d;
                saturation = 0d;
            }
            else
            {
                if (max == red)
                {
                    if (green >= blue)
                    {
                        hue = (green - blue) / delta;
                    }
                    else
                    {
                        // When red is largest and blue is above green, 6 is added so the hue stays
                        // positive before the division by 6.
                        hue = 6d + (green - blue) / delta;
                    }
                }
                else if (max == green)
                {
                    hue = 2d + (blue - red) / delta;
                }
                else
                {
                    hue = 4d + (red - green) / delta;
                }
                hue /= 6d;
                if (hue < 0d)
                {
                    hue++;
                }
                if (lightness < 0.5)
                {
                    saturation = delta / (max + min);
                }
                else
                {
                    saturation = delta / (2d - (max + min));
                }
            }
            return new HslColor(hue, saturation, lightness);
        }

        /// <summary>
        /// Standard HSL to RGB conversion: q and p are the upper and lower channel levels, and each
        /// channel samples the hue at an offset of a third of a turn. With saturation 0, q and p
        /// both equal the lightness, so every channel is lightness times 255.
        /// </summary>
        public Color ToColor()
        {
            double q;
            if (Lightness < 0.5)
            {
                q = Lightness * (1d + Saturation);
            }
            else
            {
                q = Lightness + Saturation - Lightness * Saturation;
            }
            double p = 2d * Lightness - q;
            return Color.FromArgb(HueToComponent(q, p, Hue + 1d / 3d), HueToComponent(q, p, Hue), HueToComponent(q, p, Hue - 1d / 3d));
        }

        /// <summary>
        /// Wraps t into 0..1, then picks the piece of the HSL curve: rising to q, flat at q,
        /// falling to p, or flat at p. The byte cast cuts off the fraction, so 214.5 becomes 214.
        /// </summary>
        private static byte HueToComponent(double q, double p, double t)
        {
            if (t > 1d)
            {
                t -= 1d;
            }
            else if (t < 0d)
            {
                t++;
            }
            if (t < 1d / 6d)
            {
                return (byte)((p + (q - p) * 6d * t) * 255d);
            }
            if (t < 0.5)
            {
                return (byte)(q * 255d);
            }
            if (t < 2d / 3d)
            {
                return (byte)((p + (q - p) * 6d * (2d / 3d - t)) * 255d);
            }
            return (byte)(p * 255d);
        }
    }
}
