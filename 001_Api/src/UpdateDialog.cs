/*
 * Runs one update check through an UpdateController and switches the dialog to one of three
 * layouts: error, no update, or update available. The constructor subscribes to the controller's
 * completion event, and Dispose removes that subscription. OnShown starts the check with the
 * stored offline flag. HandleCheckForUpdateCompleted then picks the layout, or sets a Cancel
 * result. If the user tries to close while the check is busy, the close is refused and the check
 * is cancelled instead; the form closes later, when the completion event arrives with the
 * cancelled flag set. Until the result arrives, the progress bar runs as a marquee, or as a
 * timer-stepped bar when visual styles are off.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using LannoRex.Api;

	/// <summary>
	/// Represents the form used to check for updates.
	/// </summary>
internal class  UpdateDialog  : Form
{
	#region Constructor
		/// <summary>
		/// Constructs a new UpdateDialog instance with the specified update controller and error display level.
		/// </summary>
		/// <param name="controller">The UpdateController instance that will be associated with this form.</param>
		/// <param name="level">The ErrorDisplayLevel value representing the error display level for this form.</param>
		/// <param name="offlineCheck">The value passed on to the controller when the update check begins.</param>
		public UpdateDialog(UpdateController controller, ErrorDisplayLevel level, bool offlineCheck)
		{
			// The check comes before InitializeComponent, so no controls are built for a form that
			// could never subscribe or read a version.
			if(controller == null) throw new ArgumentNullException(ResourceStrings.GetString("",60544));
			InitializeComponent();

			this.offlineCheck = offlineCheck;

			// This clears text that the designer resources loaded. _currentVersion is filled again
			// from the controller a few lines below.
			_currentVersion.Text =
				_currentVersionLabel.Text =
				_dateLabel.Text = 
				String.Empty;

			this.AcceptButton = _updateButton;
			this.CancelButton = _cancelButton;

			this.controller = controller;
			this.level = level;
			// The subscription is undone in Dispose, so the controller does not keep calling a
			// disposed form.
			this.controller.CheckForUpdateCompletedInternal += new CheckForUpdateCompletedEventHandler(HandleCheckForUpdateCompleted);
			_currentVersion.Text = this.controller.Version.ToString();
		}
		#endregion

		#region Overrides
		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				// A new delegate instance still removes the handler, because delegates compare
				// equal by their target and method.
				controller.CheckForUpdateCompletedInternal -= new CheckForUpdateCompletedEventHandler(HandleCheckForUpdateCompleted);
				if(components != null) components.Dispose();
			}

			base.Dispose(disposing);
		}
		
		protected override void OnShown(EventArgs e)
		{
			base.OnShown(e);
			// The check starts only once the form is on screen, so the completion handler always
			// updates visible controls.
			controller.BeginCheckForUpdate(offlineCheck);
			ApplyVisualStyle();
		}

		protected override void OnClosing(CancelEventArgs e)
		{
			base.OnClosing(e);
			// Setting e.Cancel keeps the form open while the controller finishes. The later
			// completion event sees cancelled and sets DialogResult to Cancel, which ends the
			// dialog.
			if(controller.IsBusy) 
			{
				Cancel();
				e.Cancel = true;
			}
		}
		
		private void Cancel()
		{
			// The button is disabled so it cannot send a second cancel request while the first one
			// is pending.
			_cancelButton.Enabled = false;
			cancelled = true;
			controller.CancelAsync();
		}

		protected override void OnSystemColorsChanged(EventArgs e)
		{
			base.OnSystemColorsChanged(e);
			this.ApplyVisualStyle();
		}
		#endregion

		#region Private Methods
		private void HandleCheckForUpdateCompleted(object sender, CheckForUpdateCompletedEventArgs e)
		{
			// The order matters. An error wins over everything, then a cancel from either the
			// controller or the local flag. The cancel check means a result that arrives after the
			// user cancelled is ignored.
			if(e.Error != null)
			{
                ApplyError(e.Error);
			}
            else if (e.Cancelled == true || cancelled == true)
            {
                DialogResult = DialogResult.Cancel;
            }
            else if (e.Result == true)
            {
                ApplyUpdate();
            }
            else
            {
                ApplyNoUpdate();
            }
		}

		/// <summary>
		/// Displays the UI for when no update is available
		/// </summary>
		private void ApplyNoUpdate()
		{
			_message.Text = LannoRex.Api.Properties.Resources.csw;
			_headerLabel.Text = LannoRex.Api.Properties.Resources.csv;
			_progressBar.Visible = false;

			progressTimer.Enabled = false;
			_headerLabel.Visible = true;
			_cancelButton.Text = LannoRex.Api.Properties.Resources.czx;

            controller.GetDialogSummary(out var title, out var content);

            // When content is empty and the title is empty or only spaces (for example "  "), the
            // compact layout stays and the notes panel remains hidden.
            if (string.IsNullOrEmpty(content) && (string.IsNullOrEmpty(title) || title.Trim().Length == 0))
            {
                return;
            }

            if (!string.IsNullOrEmpty(content))
                _notesViewer.ShowHtml(content);
            else
                _notesViewer.ShowMessage(title);

			
			// This is the vertical space the hidden notes panel needs below the separator.
			// Example: panel Top 120, Height 100 and separator Bottom 110 give 110.
			int extra_height = _extra_info_panel.Height + _extra_info_panel.Top - _separatorLine.Bottom;

            // The form grows by extra_height and moves up by half of it, so it stays centred on
            // its previous middle. With 110, the form moves up 55 and grows by 110.
            SetBounds(0, Top - extra_height / 2, 0, Height + extra_height, BoundsSpecified.Y | BoundsSpecified.Height);

            _cancelButton.Top = _updateButton.Top;

			_extra_info_panel.Visible = true;
			
			this._currentVersion.Anchor = AnchorStyles.Right | AnchorStyles.Top;
			this._changePanel.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this._cancelButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
			this._extra_info_panel.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;

			// MinimumSize is fixed before the border becomes sizable, so the user can enlarge the
			// expanded layout but never shrink it. The anchors then let the notes panel absorb the
			// extra size.
			MinimumSize = Size;
			FormBorderStyle = FormBorderStyle.Sizable;
		}

		private void ApplyError(Exception e)
		{
			_message.Text = LannoRex.Api.Properties.Resources.csu;
			_headerLabel.Text = LannoRex.Api.Properties.Resources.cst;
			_progressBar.Visible = false;

			progressTimer.Enabled = false;
			_headerLabel.Visible = true;
			_cancelButton.Text = LannoRex.Api.Properties.Resources.czx;
			
			// Only ShowExceptionMessage reveals the detail toggle and the formatted exception
			// text; every other level shows the generic text alone.
			if(level != ErrorDisplayLevel.ShowExceptionMessage) return;

			_errorDetail_Button.Visible = true;
			

			_errorMessageLabel.Text = ExceptionFormatter.FormatMessages(e);
		}

		private void ApplyUpdate()
		{
			_message.Text = LannoRex.Api.Properties.Resources.csx;
			_currentVersionLabel.Text = controller.CurrentUpdate.Version.ToString();
			// The posted date is stored in UTC and shown in local time, using the current
			// culture's short date-and-time pattern "g".
			_dateLabel.Text = controller.CurrentUpdate.PostedDateUtc.ToLocalTime().ToString("g", System.Globalization.CultureInfo.CurrentCulture);

			_progressBar.Visible = false;
			progressTimer.Enabled = false;
			_changePanel.Visible = true;
			_cancelButton.Text = LannoRex.Api.Properties.Resources.czx;

            controller.GetDialogSummary(out var title, out var content);
            if (string.IsNullOrEmpty(content) && (string.IsNullOrEmpty(title) || title.Trim().Length == 0))
            {
                // With no notes, the update button moves onto the cancel button's row. In the
                // other branch, the cancel button moves onto the update button's row instead.
                _updateButton.Top = _cancelButton.Top;
            }
            else
            {
                if (!string.IsNullOrEmpty(content))
                    _notesViewer.ShowHtml(content);
                else
                    _notesViewer.ShowMessage(title);

                int extra_height = _extra_info_panel.Height + _extra_info_panel.Top - _separatorLine.Bottom;

                SetBounds(0, Top - extra_height / 2, 0, Height + extra_height, BoundsSpecified.Y | BoundsSpecified.Height);

                _cancelButton.Top = _updateButton.Top;


                _extra_info_panel.Visible = true;
                this._currentVersion.Anchor = AnchorStyles.Right | AnchorStyles.Top;
                _changePanel.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
                _updateButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
                this._cancelButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
                this._extra_info_panel.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;

                MinimumSize = Size;
                this.FormBorderStyle = FormBorderStyle.Sizable;

            }
			_updateButton.Visible = true;
			_updateButton.Focus();
		}
		
		private void ApplyVisualStyle()
		{
			// The style is only adjusted while the check is still running; after a result the bar
			// is hidden and the timer is already off.
			if (_progressBar.Visible)
			{
				// A marquee bar animates only with visual styles, so without them the timer fakes
				// motion by stepping a continuous bar.
				if (VisualStyleInformation.IsEnabledByUser)
				{
					progressTimer.Enabled = false;
					_progressBar.Style = ProgressBarStyle.Marquee;
				}
				else
				{
					progressTimer.Enabled = true;
					_progressBar.Style = ProgressBarStyle.Continuous;
				}
			}
		}

		private void HandleProgressTimerTick(object sender, EventArgs e)
		{
			// The timer ticks every 50 ms and the bar steps by 4 each time. When the bar reaches
			// Maximum it wraps back to Minimum, so it loops.
			if (_progressBar.Value < _progressBar.Maximum)
				_progressBar.PerformStep();
			else
				_progressBar.Value = _progressBar.Minimum;
		}

		private void HandleProgressLabelResize(object sender, EventArgs e)
		{
			Label label = (Label)sender;
			// Right-aligns the resized value label against the inside edge of _changePanel, which
			// is its parent.
			label.Left = _changePanel.ClientSize.Width - label.Width;
		}

		protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
		{
			base.ScaleControl(factor, specified);
			// These fixed values are set after the base scaling, so the error text box keeps these
			// bounds whatever the scale factor.
			_errorMessageLabel.Left = 9;
			_errorMessageLabel.Width = 318;
			_errorMessageLabel.Top = 6;
			_errorMessageLabel.Height = 50;
		}

		private void HandleCurrentVersionLabelResize(object sender, EventArgs e)
		{
			// _currentVersion and _changePanel share the header panel as parent, so
			// _changePanel.Right is in the same coordinates as the label's Left.
			_currentVersion.Left = _changePanel.Right - _currentVersion.Width;
		}

		private void HandleShowErrorDetail(object sender, EventArgs e)
		{
			ShowHideErrorDetail();
		}

		private void ShowHideErrorDetail()
		{
			// Expanding adds the detail panel's height and collapsing removes it, so toggling in
			// pairs returns the form to its earlier height.
			if (_errorDetail_Button.Expanded == true)
			{
				base.Height = this.Height + _errorDetail.Height;
				_errorDetail.Visible = true;
			}
			else
            {
                _errorDetail.Visible = false;
				base.Height -= _errorDetail.Height;
            }
		}
		#endregion

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(UpdateDialog));
			this._extra_info_label = new System.Windows.Forms.Label();
			this._cancelButton = new System.Windows.Forms.Button();
			this._header_panel = new System.Windows.Forms.Panel();
			this._headerSecondLabel = new System.Windows.Forms.Label();
			this._headerLabel = new System.Windows.Forms.Label();
			this._currentVersion = new System.Windows.Forms.Label();
			this._message = new System.Windows.Forms.Label();
			this._progressBar = new System.Windows.Forms.ProgressBar();
			this._changePanel = new System.Windows.Forms.Panel();
			this._currentVersionLabel = new System.Windows.Forms.Label();
			this._dateLabel = new System.Windows.Forms.Label();
			this._dateTitleLabel = new System.Windows.Forms.Label();
			this._updateButton = new System.Windows.Forms.Button();
			this.progressTimer = new System.Windows.Forms.Timer(this.components);
			this._extra_info_panel = new System.Windows.Forms.Panel();
			this._errorDetail = new System.Windows.Forms.Panel();
			this.label2 = new System.Windows.Forms.Label();
			this._errorMessageLabel = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this._separatorLine = new System.Windows.Forms.Label();
			this._errorDetail_Button = new DetailsToggle();
			this._notesViewer = new HtmlViewerControl();
			this._header_panel.SuspendLayout();
			this._changePanel.SuspendLayout();
			this._extra_info_panel.SuspendLayout();
			this._errorDetail.SuspendLayout();
			this.SuspendLayout();
			// 
			// _extra_info_label
			// 
			resources.ApplyResources(this._extra_info_label, "_extra_info_label");
			this._extra_info_label.Name = "_extra_info_label";
			// 
			// _cancelButton
			// 
			this._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			resources.ApplyResources(this._cancelButton, "_cancelButton");
			this._cancelButton.Name = "_cancelButton";
			this._cancelButton.UseVisualStyleBackColor = true;
			// 
			// _header_panel
			// 
			this._header_panel.BackColor = System.Drawing.SystemColors.Window;
			this._header_panel.Controls.Add(this._headerSecondLabel);
			this._header_panel.Controls.Add(this._headerLabel);
			this._header_panel.Controls.Add(this._currentVersion);
			this._header_panel.Controls.Add(this._message);
			this._header_panel.Controls.Add(this._progressBar);
			this._header_panel.Controls.Add(this._changePanel);
			resources.ApplyResources(this._header_panel, "_header_panel");
			this._header_panel.Name = "_header_panel";
			// 
			// _headerSecondLabel
			// 
			resources.ApplyResources(this._headerSecondLabel, "_headerSecondLabel");
			this._headerSecondLabel.Name = "_headerSecondLabel";
			// 
			// _headerLabel
			// 
			resources.ApplyResources(this._headerLabel, "_headerLabel");
			this._headerLabel.Name = "_headerLabel";
			// 
			// _currentVersion
			// 
			resources.ApplyResources(this._currentVersion, "_currentVersion");
			this._currentVersion.Name = "_currentVersion";
			this._currentVersion.Resize += new System.EventHandler(this.HandleCurrentVersionLabelResize);
			// 
			// _message
			// 
			resources.ApplyResources(this._message, "_message");
			this._message.ForeColor = System.Drawing.SystemColors.HotTrack;
			this._message.Name = "_message";
			// 
			// _progressBar
			// 
			resources.ApplyResources(this._progressBar, "_progressBar");
			this._progressBar.Name = "_progressBar";
			this._progressBar.Step = 4;
			this._progressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
			// 
			// _changePanel
			// 
			this._changePanel.Controls.Add(this._extra_info_label);
			this._changePanel.Controls.Add(this._currentVersionLabel);
			this._changePanel.Controls.Add(this._dateLabel);
			this._changePanel.Controls.Add(this._dateTitleLabel);
			resources.ApplyResources(this._changePanel, "_changePanel");
			this._changePanel.Name = "_changePanel";
			// 
			// _currentVersionLabel
			// 
			resources.ApplyResources(this._currentVersionLabel, "_currentVersionLabel");
			this._currentVersionLabel.Name = "_currentVersionLabel";
			this._currentVersionLabel.Resize += new System.EventHandler(this.HandleProgressLabelResize);
			// 
			// _dateLabel
			// 
			resources.ApplyResources(this._dateLabel, "_dateLabel");
			this._dateLabel.Name = "_dateLabel";
			this._dateLabel.Resize += new System.EventHandler(this.HandleProgressLabelResize);
			// 
			// _dateTitleLabel
			// 
			resources.ApplyResources(this._dateTitleLabel, "_dateTitleLabel");
			this._dateTitleLabel.Name = "_dateTitleLabel";
			// 
			// _updateButton
			// 
			this._updateButton.DialogResult = System.Windows.Forms.DialogResult.OK;
			resources.ApplyResources(this._updateButton, "_updateButton");
			this._updateButton.Name = "_updateButton";
			this._updateButton.UseVisualStyleBackColor = true;
			// 
			// progressTimer
			// 
			this.progressTimer.Interval = 50;
			this.progressTimer.Tick += new System.EventHandler(this.HandleProgressTimerTick);
			// 
			// _extra_info_panel
			// 
			this._extra_info_panel.Controls.Add(this._notesViewer);
			resources.ApplyResources(this._extra_info_panel, "_extra_info_panel");
			this._extra_info_panel.Name = "_extra_info_panel";
			// 
			// _errorDetail
			// 
			this._errorDetail.Controls.Add(this.label2);
			this._errorDetail.Controls.Add(this._errorMessageLabel);
			this._errorDetail.Controls.Add(this.label1);
			resources.ApplyResources(this._errorDetail, "_errorDetail");
			this._errorDetail.Name = "_errorDetail";
			// 
			// label2
			// 
			this.label2.BackColor = System.Drawing.SystemColors.ControlLightLight;
			resources.ApplyResources(this.label2, "label2");
			this.label2.Name = "label2";
			// 
			// _errorMessageLabel
			// 
			this._errorMessageLabel.BorderStyle = System.Windows.Forms.BorderStyle.None;
			resources.ApplyResources(this._errorMessageLabel, "_errorMessageLabel");
			this._errorMessageLabel.Name = "_errorMessageLabel";
			this._errorMessageLabel.ReadOnly = true;
			// 
			// label1
			// 
			this.label1.BackColor = System.Drawing.SystemColors.ControlLight;
			resources.ApplyResources(this.label1, "label1");
			this.label1.Name = "label1";
			// 
			// _separatorLine
			// 
			this._separatorLine.BackColor = System.Drawing.SystemColors.ControlLight;
			resources.ApplyResources(this._separatorLine, "_current_version_label");
			this._separatorLine.Name = "_current_version_label";
			// 
			// _errorDetail_Button
			// 
			resources.ApplyResources(this._errorDetail_Button, "_errorDetail_Button");
			this._errorDetail_Button.Name = "_errorDetail_Button";
			this._errorDetail_Button.ExpandedChanged += new System.EventHandler(this.HandleShowErrorDetail);
			// 
			// _notesViewer
			// 
			resources.ApplyResources(this._notesViewer, "_brandingImageLink");
			this._notesViewer.Name = "_brandingImageLink";
			// 
			// UpdateDialog
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.Controls.Add(this._errorDetail_Button);
			this.Controls.Add(this._separatorLine);
			this.Controls.Add(this._header_panel);
			this.Controls.Add(this._updateButton);
			this.Controls.Add(this._cancelButton);
			this.Controls.Add(this._extra_info_panel);
			this.Controls.Add(this._errorDetail);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "UpdateCheckForm";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this._header_panel.ResumeLayout(false);
			this._header_panel.PerformLayout();
			this._changePanel.ResumeLayout(false);
			this._changePanel.PerformLayout();
			this._extra_info_panel.ResumeLayout(false);
			this._errorDetail.ResumeLayout(false);
			this._errorDetail.PerformLayout();
			this.ResumeLayout(false);

		}
		#endregion

		#region Private Fields
		UpdateController controller;
		ErrorDisplayLevel level;
		/// <summary>
		/// This value is passed unchanged to BeginCheckForUpdate when the form is shown.
		/// </summary>
		bool offlineCheck;
		/// <summary>
		/// Set by Cancel and read by the completion handler. It turns any outcome that is not an
		/// error into a Cancel result.
		/// </summary>
		bool cancelled = false;
		Label _currentVersionLabel;
		Label _dateLabel;
		Label _dateTitleLabel;
		Label _extra_info_label;
		Label _separatorLine;
		HtmlViewerControl _notesViewer;
		Panel _extra_info_panel;
		Label _headerLabel;
		Label _headerSecondLabel;
		Button _updateButton;
		Button _cancelButton;
		System.Windows.Forms.Timer progressTimer;
		Label _currentVersion;
		Panel _changePanel;
		Label _message;
		Panel _header_panel;
		ProgressBar _progressBar;
		Panel _errorDetail;
		Label label2;
		TextBox _errorMessageLabel;
		Label label1;
		DetailsToggle _errorDetail_Button;
		private System.ComponentModel.IContainer components = null;
		#endregion
	}
