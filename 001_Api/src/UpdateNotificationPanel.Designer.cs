using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

internal partial class UpdateNotificationPanel
{
    private Label _sizeLabel;
    private Label _notesHeaderLabel;
    private Label _sizeCaptionLabel;
    private Label _dateLabel;
    private Label _detailsHeaderLabel;
    private Label _dateCaptionLabel;
    private Label _versionLabel;
    private Label _versionCaptionLabel;
    private Label _updateHeaderLabel;
    private TextBox _errorTextBox;
    private Label _errorHeaderLabel;
    private Button _cancelButton;
    private Label _errorSeparatorLabel;
    private Label _downloadingPercentLabel;
    private Label _estimatedTimeLabel;
    private Button _closeButton;
    private Label _errorLabel;
    private PictureBox _applicationIcon;
    private Button _downloadButton;
    private Button _retryButton;
    private Button _applyButton;
    private Label _controllerVersionLabel;
    private ProgressBar _downloadingProgressBar;
    private Label _controllerVersionCaptionLabel;
    private Label _statusLabel;
    private Label _applicationNameLabel;
    private Label _summaryCaptionLabel;
    private Label _errorCaptionLabel;
    private Label _notesCaptionLabel;
    private Label _controllerVersionLine;
    private HtmlViewer _notesViewer;
    private IContainer components = null;

    private void InitializeComponent()
    {
        var resources = new ComponentResourceManager(typeof(UpdateNotificationPanel));
        _sizeLabel = new Label();
        _notesHeaderLabel = new Label();
        _sizeCaptionLabel = new Label();
        _dateLabel = new Label();
        _detailsHeaderLabel = new Label();
        _dateCaptionLabel = new Label();
        _versionLabel = new Label();
        _versionCaptionLabel = new Label();
        _updateHeaderLabel = new Label();
        _errorTextBox = new TextBox();
        _errorHeaderLabel = new Label();
        _cancelButton = new Button();
        _errorSeparatorLabel = new Label();
        _downloadingPercentLabel = new Label();
        _estimatedTimeLabel = new Label();
        _closeButton = new Button();
        _errorLabel = new Label();
        _applicationIcon = new PictureBox();
        _downloadButton = new Button();
        _retryButton = new Button();
        _applyButton = new Button();
        _controllerVersionLabel = new Label();
        _downloadingProgressBar = new ProgressBar();
        _controllerVersionCaptionLabel = new Label();
        _statusLabel = new Label();
        _applicationNameLabel = new Label();
        _summaryCaptionLabel = new Label();
        _errorCaptionLabel = new Label();
        _notesCaptionLabel = new Label();
        _controllerVersionLine = new Label();
        _notesViewer = new HtmlViewer();
        ((ISupportInitialize)_applicationIcon).BeginInit();
        SuspendLayout();
        // 
        // _sizeLabel
        // 
        resources.ApplyResources(_sizeLabel, "_sizeLabel");
        _sizeLabel.BackColor = Color.Transparent;
        _sizeLabel.ForeColor = SystemColors.Highlight;
        _sizeLabel.Name = "_sizeLabel";
        // 
        // _notesHeaderLabel
        // 
        resources.ApplyResources(_notesHeaderLabel, "_notesHeaderLabel");
        _notesHeaderLabel.BackColor = Color.Transparent;
        _notesHeaderLabel.Name = "_notesHeaderLabel";
        _notesHeaderLabel.Paint += OnContainerPanelPaint;
        // 
        // _sizeCaptionLabel
        // 
        resources.ApplyResources(_sizeCaptionLabel, "_sizeCaptionLabel");
        _sizeCaptionLabel.BackColor = Color.Transparent;
        _sizeCaptionLabel.Name = "_sizeCaptionLabel";
        // 
        // _dateLabel
        // 
        resources.ApplyResources(_dateLabel, "_dateLabel");
        _dateLabel.BackColor = Color.Transparent;
        _dateLabel.ForeColor = SystemColors.Highlight;
        _dateLabel.Name = "_dateLabel";
        // 
        // _detailsHeaderLabel
        // 
        resources.ApplyResources(_detailsHeaderLabel, "_detailsHeaderLabel");
        _detailsHeaderLabel.BackColor = Color.Transparent;
        _detailsHeaderLabel.Name = "_detailsHeaderLabel";
        _detailsHeaderLabel.Paint += OnContainerPanelPaint;
        // 
        // _dateCaptionLabel
        // 
        resources.ApplyResources(_dateCaptionLabel, "_dateCaptionLabel");
        _dateCaptionLabel.BackColor = Color.Transparent;
        _dateCaptionLabel.Name = "_dateCaptionLabel";
        // 
        // _versionLabel
        // 
        resources.ApplyResources(_versionLabel, "_versionLabel");
        _versionLabel.BackColor = Color.Transparent;
        _versionLabel.ForeColor = SystemColors.Highlight;
        _versionLabel.Name = "_versionLabel";
        // 
        // _versionCaptionLabel
        // 
        resources.ApplyResources(_versionCaptionLabel, "_versionCaptionLabel");
        _versionCaptionLabel.BackColor = Color.Transparent;
        _versionCaptionLabel.Name = "_versionCaptionLabel";
        // 
        // _updateHeaderLabel
        // 
        resources.ApplyResources(_updateHeaderLabel, "_updateHeaderLabel");
        _updateHeaderLabel.BackColor = Color.Transparent;
        _updateHeaderLabel.Name = "_updateHeaderLabel";
        _updateHeaderLabel.Paint += OnContainerPanelPaint;
        // 
        // _errorTextBox
        // 
        resources.ApplyResources(_errorTextBox, "_errorTextBox");
        _errorTextBox.BorderStyle = BorderStyle.None;
        _errorTextBox.ForeColor = SystemColors.ControlText;
        _errorTextBox.Name = "_errorTextBox";
        _errorTextBox.ReadOnly = true;
        _errorTextBox.TabStop = false;
        // 
        // _errorHeaderLabel
        // 
        resources.ApplyResources(_errorHeaderLabel, "_errorHeaderLabel");
        _errorHeaderLabel.BackColor = Color.Transparent;
        _errorHeaderLabel.Name = "_errorHeaderLabel";
        _errorHeaderLabel.Paint += OnContainerPanelPaint;
        // 
        // _cancelButton
        // 
        resources.ApplyResources(_cancelButton, "_cancelButton");
        _cancelButton.ForeColor = SystemColors.ControlText;
        _cancelButton.Name = "_cancelButton";
        _cancelButton.UseVisualStyleBackColor = true;
        _cancelButton.Click += Cancel;
        // 
        // _errorSeparatorLabel
        // 
        resources.ApplyResources(_errorSeparatorLabel, "_errorSeparatorLabel");
        _errorSeparatorLabel.BackColor = Color.Transparent;
        _errorSeparatorLabel.Name = "_errorSeparatorLabel";
        _errorSeparatorLabel.Paint += OnContainerPanelPaint;
        // 
        // _downloadingPercentLabel
        // 
        resources.ApplyResources(_downloadingPercentLabel, "_downloadingPercentLabel");
        _downloadingPercentLabel.BackColor = Color.Transparent;
        _downloadingPercentLabel.Name = "_downloadingPercentLabel";
        // 
        // _estimatedTimeLabel
        // 
        resources.ApplyResources(_estimatedTimeLabel, "_estimatedTimeLabel");
        _estimatedTimeLabel.BackColor = Color.Transparent;
        _estimatedTimeLabel.Name = "_estimatedTimeLabel";
        // 
        // _closeButton
        // 
        resources.ApplyResources(_closeButton, "_closeButton");
        _closeButton.ForeColor = SystemColors.ControlText;
        _closeButton.Name = "_closeButton";
        _closeButton.UseVisualStyleBackColor = true;
        _closeButton.Click += RequestClose;
        // 
        // _errorLabel
        // 
        resources.ApplyResources(_errorLabel, "_errorLabel");
        _errorLabel.BackColor = Color.Transparent;
        _errorLabel.ForeColor = Color.Red;
        _errorLabel.Name = "_errorLabel";
        // 
        // _applicationIcon
        // 
        resources.ApplyResources(_applicationIcon, "_applicationIcon");
        _applicationIcon.BackColor = Color.Transparent;
        _applicationIcon.Name = "_applicationIcon";
        _applicationIcon.TabStop = false;
        // 
        // _downloadButton
        // 
        resources.ApplyResources(_downloadButton, "_downloadButton");
        _downloadButton.ForeColor = SystemColors.ControlText;
        _downloadButton.Name = "_downloadButton";
        _downloadButton.UseVisualStyleBackColor = true;
        _downloadButton.Click += Download;
        // 
        // _retryButton
        // 
        resources.ApplyResources(_retryButton, "_retryButton");
        _retryButton.ForeColor = SystemColors.ControlText;
        _retryButton.Name = "_retryButton";
        _retryButton.UseVisualStyleBackColor = true;
        _retryButton.Click += Retry;
        // 
        // _applyButton
        // 
        resources.ApplyResources(_applyButton, "_applyButton");
        _applyButton.ForeColor = SystemColors.ControlText;
        _applyButton.Name = "_applyButton";
        _applyButton.UseVisualStyleBackColor = true;
        _applyButton.Click += Apply;
        // 
        // _controllerVersionLabel
        // 
        resources.ApplyResources(_controllerVersionLabel, "_controllerVersionLabel");
        _controllerVersionLabel.BackColor = Color.Transparent;
        _controllerVersionLabel.ForeColor = SystemColors.Highlight;
        _controllerVersionLabel.Name = "_controllerVersionLabel";
        // 
        // _downloadingProgressBar
        // 
        resources.ApplyResources(_downloadingProgressBar, "_downloadingProgressBar");
        _downloadingProgressBar.Maximum = 10000;
        _downloadingProgressBar.Name = "_downloadingProgressBar";
        // 
        // _controllerVersionCaptionLabel
        // 
        resources.ApplyResources(_controllerVersionCaptionLabel, "_controllerVersionCaptionLabel");
        _controllerVersionCaptionLabel.BackColor = Color.Transparent;
        _controllerVersionCaptionLabel.Name = "_controllerVersionCaptionLabel";
        // 
        // _statusLabel
        // 
        resources.ApplyResources(_statusLabel, "_statusLabel");
        _statusLabel.BackColor = Color.Transparent;
        _statusLabel.Name = "_statusLabel";
        // 
        // _applicationNameLabel
        // 
        resources.ApplyResources(_applicationNameLabel, "_applicationNameLabel");
        _applicationNameLabel.BackColor = Color.Transparent;
        _applicationNameLabel.Name = "_applicationNameLabel";
        // 
        // _summaryCaptionLabel
        // 
        resources.ApplyResources(_summaryCaptionLabel, "_summaryCaptionLabel");
        _summaryCaptionLabel.BackColor = Color.Transparent;
        _summaryCaptionLabel.Name = "_summaryCaptionLabel";
        // 
        // _errorCaptionLabel
        // 
        resources.ApplyResources(_errorCaptionLabel, "_errorCaptionLabel");
        _errorCaptionLabel.BackColor = Color.Transparent;
        _errorCaptionLabel.Name = "_errorCaptionLabel";
        // 
        // _notesCaptionLabel
        // 
        resources.ApplyResources(_notesCaptionLabel, "_notesCaptionLabel");
        _notesCaptionLabel.BackColor = Color.Transparent;
        _notesCaptionLabel.Name = "_notesCaptionLabel";
        // 
        // _controllerVersionLine
        // 
        resources.ApplyResources(_controllerVersionLine, "_controllerVersionLine");
        _controllerVersionLine.Name = "_controllerVersionLine";
        // 
        // _notesViewer
        // 
        resources.ApplyResources(_notesViewer, "_notesViewer");
        _notesViewer.Name = "_notesViewer";
        // 
        // UpdateNotificationPanel
        // 
        resources.ApplyResources(this, "$this");
        AutoScaleMode = AutoScaleMode.Dpi;
        Controls.Add(_notesViewer);
        Controls.Add(_controllerVersionLabel);
        Controls.Add(_controllerVersionCaptionLabel);
        Controls.Add(_controllerVersionLine);
        Controls.Add(_detailsHeaderLabel);
        Controls.Add(_sizeLabel);
        Controls.Add(_notesHeaderLabel);
        Controls.Add(_sizeCaptionLabel);
        Controls.Add(_dateLabel);
        Controls.Add(_dateCaptionLabel);
        Controls.Add(_versionLabel);
        Controls.Add(_versionCaptionLabel);
        Controls.Add(_updateHeaderLabel);
        Controls.Add(_errorTextBox);
        Controls.Add(_errorHeaderLabel);
        Controls.Add(_cancelButton);
        Controls.Add(_errorSeparatorLabel);
        Controls.Add(_downloadingPercentLabel);
        Controls.Add(_estimatedTimeLabel);
        Controls.Add(_closeButton);
        Controls.Add(_errorLabel);
        Controls.Add(_applicationIcon);
        Controls.Add(_downloadingProgressBar);
        Controls.Add(_summaryCaptionLabel);
        Controls.Add(_errorCaptionLabel);
        Controls.Add(_notesCaptionLabel);
        Controls.Add(_downloadButton);
        Controls.Add(_retryButton);
        Controls.Add(_applyButton);
        Controls.Add(_statusLabel);
        Controls.Add(_applicationNameLabel);
        MinimumSize = new Size(405, 272);
        Name = "UpdateNotificationPanel";
        ((ISupportInitialize)_applicationIcon).EndInit();
        ResumeLayout(false);
        PerformLayout();

    }
}
