/*
 * Runs an update download through UpdateController as a dialog and shows its progress. The
 * constructor attaches handlers to the controller's internal progress and completion events, and
 * Dispose detaches them. OnShown starts the asynchronous download. Progress events switch the bar
 * between a percentage and an indeterminate marquee, which a timer emulates when visual styles are
 * off. Completion sets DialogResult, or on failure turns the dialog into an error view whose
 * optional details panel grows and shrinks the form. Closing while the controller is busy becomes
 * a cancel request.
 */
using LannoRex.Api;
using LannoRex.Api.Properties;
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;

internal class UpdateDownloadForm : Form
{
    /// <summary>
    /// Kept for the form's lifetime so Dispose can detach the same handlers the constructor
    /// attached.
    /// </summary>
    private UpdateController UpdateController;

    private readonly ErrorDisplayLevel ErrorDisplayLevel;

    /// <summary>
    /// Set by CancelButtonClick so that a completion arriving without e.Cancelled still maps to
    /// DialogResult.Cancel.
    /// </summary>
    private bool UserCancelledDownload;

    /// <summary>
    /// Tracks indeterminate mode, so the bar's style and the timer change once per transition
    /// rather than on every progress event.
    /// </summary>
    private bool MarqueeEnabled;

    private Button buttonCancel;

    private ProgressBar progressBar;

    private Label labelDownloadUpdate;

    private Panel panelHeader;

    private Label labelDownloadProgress;

    private Label labelMaxHeight;

    private Panel panelError;

    private TextBox textBoxErrorMessage;

    private Label labelErrorSeparator;

    private DetailsToggle buttonExpand;

    private Label labelErrorHeader;

    private Timer MarqueeTimer;

    private System.ComponentModel.IContainer components = null;

    public UpdateDownloadForm(UpdateController uc, ErrorDisplayLevel errorDisplayLevel)
    {
        if (uc == null)
        {
            throw new ArgumentNullException("uc");
        }

        this.InitializeComponent();
        // Escape maps to buttonCancel, whose DialogResult.Cancel asks the form to close, which
        // OnClosing intercepts while a download runs.
        this.CancelButton = buttonCancel;
        this.labelDownloadProgress.Text = string.Empty;
        this.UpdateController = uc;
        this.ErrorDisplayLevel = errorDisplayLevel;
        this.UpdateController.DownloadProgressInternal += UpdateController_DownloadUpdateProgressChanged;
        this.UpdateController.DownloadUpdateCompletedInternal += UpdateController_DownloadUpdateCompleted;
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            this.UpdateController.DownloadProgressInternal -= UpdateController_DownloadUpdateProgressChanged;
            this.UpdateController.DownloadUpdateCompletedInternal -= UpdateController_DownloadUpdateCompleted;
            if (components != null)
            {
                components.Dispose();
            }
        }
        base.Dispose(disposing);
    }

    protected override void OnShown(EventArgs e)
    {
        base.OnShown(e);
        // The download starts only once the window is shown, so progress events update controls
        // that are already on screen.
        this.UpdateController.DownloadUpdateAsync();
    }

    protected override void OnClosing(CancelEventArgs e)
    {
        base.OnClosing(e);
        // With nothing running, for example after an error, the close proceeds normally.
        if (!UpdateController.IsBusy)
        {
            return;
        }
        // Closing is vetoed and a cancel is requested instead; the completion handler later sets
        // DialogResult.
        this.CancelButtonClick();
        e.Cancel = true;
    }

    private void CancelButtonClick()
    {
        // Disabling the button stops repeated cancel requests while the controller winds down.
        this.buttonCancel.Enabled = false;
        this.UserCancelledDownload = true;
        this.UpdateController.CancelAsync();
    }

    private void UpdateController_DownloadUpdateProgressChanged(object sender, DownloadUpdateProgressChangedEventArgs e)
    {
        // If the progress percentage could be successfully calculated, display them.
        if (e.TotalBytes >= 0)
        {
            if (MarqueeEnabled)
            {
                progressBar.Style = ProgressBarStyle.Blocks;
                MarqueeTimer.Enabled = false;
                MarqueeEnabled = false;
            }
            // Clamping to 0–100 keeps a percentage outside the bar's 0–100 range from being
            // assigned to Value.
            progressBar.Value = Math.Min(Math.Max(e.ProgressPercentage, 0), 100);
            // Sizes are shown in KiB by integer division, for example 1,500,000 of 3,000,000 bytes
            // shows as 1464 of 2929.
            labelDownloadProgress.Text = string.Format(CultureInfo.CurrentCulture, Resources.DownloadSizeWithTotalFormat, (e.DownloadedBytes / 1024), (e.TotalBytes / 1024));
        }
        else
        {
            // In case the update's size (and thus, its progress percentage) could not be calculated,
            // at least print the downloaded size and use a marquee style progress bar.
            if (!MarqueeEnabled)
            {
                // Without visual styles, the Marquee style is not used here; instead the timer
                // steps a Continuous bar.
                if (VisualStyleInformation.IsEnabledByUser)
                {
                    MarqueeTimer.Enabled = false;
                    progressBar.Style = ProgressBarStyle.Marquee;
                }
                else
                {
                    MarqueeTimer.Enabled = true;
                    progressBar.Style = ProgressBarStyle.Continuous;
                }
                MarqueeEnabled = true;
            }
            labelDownloadProgress.Text = string.Format(CultureInfo.CurrentCulture, Resources.DownloadSizeFormat, (e.DownloadedBytes / 1024));
        }
    }

    private void UpdateController_DownloadUpdateCompleted(object sender, AsyncCompletedEventArgs e)
    {
        // An error takes precedence over cancellation, and no DialogResult is set, so the dialog
        // stays open to show the failure.
        if (e.Error != null)
        {
            ShowError(e.Error);
        }
        else if ((e.Cancelled) || (this.UserCancelledDownload))
        {
            this.DialogResult = DialogResult.Cancel;
        }
        else
        {
            this.DialogResult = DialogResult.OK;
        }
    }

    private void ShowError(Exception error)
    {
        this.labelDownloadUpdate.Text = Resources.DownloadUpdateFailedCaption;
        this.labelDownloadProgress.Text = Resources.DownloadUpdateFailedText;
        this.progressBar.Visible = false;
        this.MarqueeTimer.Enabled = false;  // The timer might be enabled so disable it, just to be sure.
        this.buttonCancel.Text = Resources.CloseButtonText;
        // The exception text and the expand toggle appear only at ShowExceptionMessage; otherwise
        // only the generic failure text is shown.
        if (this.ErrorDisplayLevel == ErrorDisplayLevel.ShowExceptionMessage)
        {
            this.buttonExpand.Visible = true;
            this.textBoxErrorMessage.Text = ExceptionFormatter.FormatMessages(error);
        }
    }

    private void ExpandButtonExpandedChanged(object sender, EventArgs e)
    {
        UpdateDetailLocation();
    }

    protected override void ScaleControl(System.Drawing.SizeF factor, BoundsSpecified specified)
    {
        base.ScaleControl(factor, specified);
        // Fixed pixel bounds are reapplied after base scaling, so the error text box keeps this
        // position and size at any DPI.
        this.textBoxErrorMessage.Left = 9;
        this.textBoxErrorMessage.Width = 318;
        this.textBoxErrorMessage.Top = 6;
        this.textBoxErrorMessage.Height = 50;
    }

    private void UpdateDetailLocation()
    {
        if (this.buttonExpand.Expanded)
        {
            // The form grows before the panel is shown and shrinks after it is hidden, so
            // expanding then collapsing restores the original height.
            base.Height += this.panelError.Height;
            this.panelError.Visible = true;
        }
        else
        {
            this.panelError.Visible = false;
            base.Height -= this.panelError.Height;
        }
    }

    private void MarqueeTimer_Tick(object sender, EventArgs e)
    {
        // With Step 4 and a 50 ms interval, a bar from 0 to 100 fills in 25 ticks, about 1.25
        // seconds, then wraps back to Minimum.
        if (this.progressBar.Value < this.progressBar.Maximum)
        {
            this.progressBar.PerformStep();
        }
        else
        {
            this.progressBar.Value = this.progressBar.Minimum;
        }
    }

    /// <summary>
    /// Builds the control tree with layout suspended until all children are added, then resumes
    /// layout for the panels and the form.
    /// </summary>
    private void InitializeComponent()
    {
        this.components = new System.ComponentModel.Container();
        ComponentResourceManager resources = new ComponentResourceManager(typeof(UpdateDownloadForm));
        this.buttonCancel = new Button();
        this.progressBar = new ProgressBar();
        this.labelDownloadUpdate = new Label();
        this.panelHeader = new Panel();
        this.labelDownloadProgress = new Label();
        this.labelMaxHeight = new Label();
        this.panelError = new Panel();
        this.labelErrorHeader = new Label();
        this.textBoxErrorMessage = new TextBox();
        this.labelErrorSeparator = new Label();
        this.buttonExpand = new DetailsToggle();
        this.MarqueeTimer = new Timer(this.components);
        this.panelHeader.SuspendLayout();
        this.panelError.SuspendLayout();
        this.SuspendLayout();
        // buttonCancel
        resources.ApplyResources(this.buttonCancel, ResourceStrings.GetString("", 60686));
        this.buttonCancel.DialogResult = DialogResult.Cancel;
        this.buttonCancel.Name = ResourceStrings.GetString("", 60686);
        this.buttonCancel.UseVisualStyleBackColor = true;
        // progressBar
        resources.ApplyResources(this.progressBar, ResourceStrings.GetString("", 60838));
        this.progressBar.Name = ResourceStrings.GetString("", 60838);
        this.progressBar.Step = 4;
        // labelDownloadUpdate
        resources.ApplyResources(this.labelDownloadUpdate, ResourceStrings.GetString("", 57666));
        this.labelDownloadUpdate.ForeColor = System.Drawing.SystemColors.HotTrack;
        this.labelDownloadUpdate.Name = ResourceStrings.GetString("", 57666);
        // panelHeader
        resources.ApplyResources(this.panelHeader, ResourceStrings.GetString("", 61821));
        this.panelHeader.BackColor = System.Drawing.SystemColors.Window;
        this.panelHeader.Controls.Add(this.labelDownloadProgress);
        this.panelHeader.Controls.Add(this.labelDownloadUpdate);
        this.panelHeader.Controls.Add(this.progressBar);
        this.panelHeader.Name = ResourceStrings.GetString("", 61821);
        // labelDownloadProgress
        resources.ApplyResources(this.labelDownloadProgress, ResourceStrings.GetString("", 63363));
        this.labelDownloadProgress.Name = ResourceStrings.GetString("", 63363);
        // labelMaxHeight
        resources.ApplyResources(this.labelMaxHeight, ResourceStrings.GetString("", 62334));
        this.labelMaxHeight.BackColor = System.Drawing.SystemColors.ControlLight;
        this.labelMaxHeight.Name = ResourceStrings.GetString("", 62334);
        // panelError
        resources.ApplyResources(this.panelError, ResourceStrings.GetString("", 58383));
        this.panelError.Controls.Add(this.labelErrorHeader);
        this.panelError.Controls.Add(this.textBoxErrorMessage);
        this.panelError.Controls.Add(this.labelErrorSeparator);
        this.panelError.Name = ResourceStrings.GetString("", 58383);
        // labelErrorHeader
        resources.ApplyResources(this.labelErrorHeader, ResourceStrings.GetString("", 58243));
        this.labelErrorHeader.BackColor = System.Drawing.SystemColors.ControlLightLight;
        this.labelErrorHeader.Name = ResourceStrings.GetString("", 58243);
        // textBoxErrorMessage
        resources.ApplyResources(this.textBoxErrorMessage, ResourceStrings.GetString("", 60138));
        this.textBoxErrorMessage.BorderStyle = BorderStyle.None;
        this.textBoxErrorMessage.Name = ResourceStrings.GetString("", 60138);
        this.textBoxErrorMessage.ReadOnly = true;
        // labelErrorSeparator
        resources.ApplyResources(this.labelErrorSeparator, ResourceStrings.GetString("", 59016));
        this.labelErrorSeparator.BackColor = System.Drawing.SystemColors.ControlLight;
        this.labelErrorSeparator.Name = ResourceStrings.GetString("", 59016);
        // buttonExpand
        resources.ApplyResources(this.buttonExpand, ResourceStrings.GetString("", 59107));
        this.buttonExpand.Name = ResourceStrings.GetString("", 59107);
        this.buttonExpand.ExpandedChanged += this.ExpandButtonExpandedChanged;
        // MarqueeTimer
        this.MarqueeTimer.Interval = 50;
        this.MarqueeTimer.Tick += this.MarqueeTimer_Tick;
        // UpdateDownloadForm
        resources.ApplyResources(this, ResourceStrings.GetString("", 62626));
        this.AutoScaleMode = AutoScaleMode.Dpi;
        this.Controls.Add(this.buttonExpand);
        this.Controls.Add(this.labelMaxHeight);
        this.Controls.Add(this.panelHeader);
        this.Controls.Add(this.buttonCancel);
        this.Controls.Add(this.panelError);
        this.FormBorderStyle = FormBorderStyle.FixedSingle;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = ResourceStrings.GetString("", 60957);
        this.ShowIcon = false;
        this.ShowInTaskbar = false;
        this.panelHeader.ResumeLayout(false);
        this.panelHeader.PerformLayout();
        this.panelError.ResumeLayout(false);
        this.panelError.PerformLayout();
        this.ResumeLayout(false);
    }
}
