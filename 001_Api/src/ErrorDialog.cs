/*
 * A fixed-border Windows Forms dialog that shows a caller's message and, when the display level is
 * ShowExceptionMessage, offers a toggle that reveals formatted exception text in a read-only box.
 * The constructor builds the controls through InitializeComponent before touching any of them. The
 * toggle's ExpandedChanged event leads to UpdateDetailsVisibility, which resizes the form around
 * the details panel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using LannoRex.Api;

internal class ErrorDialog : Form
{
    private readonly IContainer components = null;
    private Button closeButton;
    private Label headingLabel;
    private Panel headerPanel;
    private Label messageLabel;
    private Label separatorLabel;
    private Panel detailsPanel;
    private TextBox detailsTextBox;
    private Label detailsBorderLabel;
    private DetailsToggle detailsToggle;
    private Label detailsHighlightLabel;
    private Label secondInfoLabel;
    private Label thirdInfoLabel;
    private Panel messagePanel;
    private Label firstInfoLabel;
    private Label headerSideLabel;
    private Panel buttonPanel;


    public ErrorDialog(string message, Exception exception, ErrorDisplayLevel errorDisplayLevel)
    {
        InitializeComponent();

        // Pressing Escape triggers the close button, whose DialogResult is Cancel.
        CancelButton = closeButton;

        // Any change in header height caused by the new text is added to the form; for example, 80
        // growing to 110 adds 30, and an unchanged height adds zero.
        int panelHeight = headerPanel.Height;
        messageLabel.Text = message;
        Height += headerPanel.Height - panelHeight;

        // At any other level the details text is left empty and this code does not make the toggle
        // visible.
        if (errorDisplayLevel == ErrorDisplayLevel.ShowExceptionMessage)
        {
            detailsTextBox.Text = ExceptionFormatter.FormatMessages(exception);
            detailsToggle.Visible = true;
        }
    }


    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            components?.Dispose();
        }

        base.Dispose(disposing);
    }


    private void DetailsToggle_Changed(object sender, EventArgs e)
    {
        UpdateDetailsVisibility();
    }


    protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
    {
        base.ScaleControl(factor, specified);

        // These fixed pixel bounds are reapplied after base scaling, so the text box keeps them at
        // every scale factor.
        detailsTextBox.Left = 9;
        detailsTextBox.Width = 318;
        detailsTextBox.Height = 50;
        detailsTextBox.Top = 6;
    }


    private void UpdateDetailsVisibility()
    {
        // The form grows before the panel is shown and shrinks after it is hidden. The two
        // branches balance only if the panel's height stays the same between toggles.
        if (detailsToggle.Expanded)
        {
            //Calculate the extra Detail height needed before showing
            Height = Height + detailsPanel.Height;
            detailsPanel.Visible = true;
        }
        else
        {
            detailsPanel.Visible = false;
            //And make it smaller again
            Height = Height - detailsPanel.Height;
        }
    }

    /// <summary>
    /// These attributes tell nullable analysis that every control field is assigned here, so the
    /// constructor can use them directly.
    /// </summary>
    [MemberNotNull(nameof(closeButton))]
    [MemberNotNull(nameof(headingLabel))]
    [MemberNotNull(nameof(headerPanel))]
    [MemberNotNull(nameof(messagePanel))]
    [MemberNotNull(nameof(firstInfoLabel))]
    [MemberNotNull(nameof(messageLabel))]
    [MemberNotNull(nameof(secondInfoLabel))]
    [MemberNotNull(nameof(thirdInfoLabel))]
    [MemberNotNull(nameof(headerSideLabel))]
    [MemberNotNull(nameof(separatorLabel))]
    [MemberNotNull(nameof(detailsPanel))]
    [MemberNotNull(nameof(detailsHighlightLabel))]
    [MemberNotNull(nameof(detailsTextBox))]
    [MemberNotNull(nameof(detailsBorderLabel))]
    [MemberNotNull(nameof(detailsToggle))]
    [MemberNotNull(nameof(buttonPanel))]
    private void InitializeComponent()
    {
        var resources = new System.ComponentModel.ComponentResourceManager(typeof(ErrorDialog));
        this.closeButton = new Button();
        this.headingLabel = new Label();
        this.headerPanel = new Panel();
        this.messagePanel = new Panel();
        this.firstInfoLabel = new Label();
        this.messageLabel = new Label();
        this.secondInfoLabel = new Label();
        this.thirdInfoLabel = new Label();
        this.headerSideLabel = new Label();
        this.separatorLabel = new Label();
        this.detailsPanel = new Panel();
        this.detailsHighlightLabel = new Label();
        this.detailsTextBox = new TextBox();
        this.detailsBorderLabel = new Label();
        this.detailsToggle = new DetailsToggle();
        this.buttonPanel = new Panel();
        this.headerPanel.SuspendLayout();
        this.messagePanel.SuspendLayout();
        this.detailsPanel.SuspendLayout();
        this.buttonPanel.SuspendLayout();
        this.SuspendLayout();

        this.closeButton.DialogResult = DialogResult.Cancel;
        resources.ApplyResources(this.closeButton, "ays");
        this.closeButton.Name = "ays";
        this.closeButton.UseVisualStyleBackColor = true;

        resources.ApplyResources(this.headingLabel, "ayt");
        this.headingLabel.ForeColor = SystemColors.HotTrack;
        this.headingLabel.Name = "ayt";

        resources.ApplyResources(this.headerPanel, "ayu");
        this.headerPanel.BackColor = SystemColors.Window;
        this.headerPanel.Controls.Add(this.messagePanel);
        this.headerPanel.Controls.Add(this.headerSideLabel);
        this.headerPanel.Name = "ayu";

        resources.ApplyResources(this.messagePanel, "aze");
        this.messagePanel.Controls.Add(this.firstInfoLabel);
        this.messagePanel.Controls.Add(this.messageLabel);
        this.messagePanel.Controls.Add(this.secondInfoLabel);
        this.messagePanel.Controls.Add(this.headingLabel);
        this.messagePanel.Controls.Add(this.thirdInfoLabel);
        this.messagePanel.Name = "aze";

        resources.ApplyResources(this.firstInfoLabel, "azf");
        this.firstInfoLabel.Name = "azf";

        resources.ApplyResources(this.messageLabel, "ayv");
        this.messageLabel.Name = "ayv";

        resources.ApplyResources(this.secondInfoLabel, "azc");
        this.secondInfoLabel.Name = "azc";

        resources.ApplyResources(this.thirdInfoLabel, "azd");
        this.thirdInfoLabel.Name = "azd";

        resources.ApplyResources(this.headerSideLabel, "azg");
        this.headerSideLabel.Name = "azg";

        this.separatorLabel.BackColor = SystemColors.ControlLight;
        resources.ApplyResources(this.separatorLabel, "ayw");
        this.separatorLabel.Name = "ayw";

        this.detailsPanel.Controls.Add(this.detailsHighlightLabel);
        this.detailsPanel.Controls.Add(this.detailsTextBox);
        this.detailsPanel.Controls.Add(this.detailsBorderLabel);
        resources.ApplyResources(this.detailsPanel, "ayx");
        this.detailsPanel.Name = "ayx";

        this.detailsHighlightLabel.BackColor = SystemColors.ControlLightLight;
        resources.ApplyResources(this.detailsHighlightLabel, "azb");
        this.detailsHighlightLabel.Name = "azb";

        this.detailsTextBox.BorderStyle = BorderStyle.None;
        resources.ApplyResources(this.detailsTextBox, "ayy");
        this.detailsTextBox.Name = "ayy";
        this.detailsTextBox.ReadOnly = true;

        this.detailsBorderLabel.BackColor = SystemColors.ControlLight;
        resources.ApplyResources(this.detailsBorderLabel, "ayz");
        this.detailsBorderLabel.Name = "ayz";

        resources.ApplyResources(this.detailsToggle, "aza");
        this.detailsToggle.Name = "aza";
        this.detailsToggle.ExpandedChanged += this.DetailsToggle_Changed;

        this.buttonPanel.Controls.Add(this.closeButton);
        this.buttonPanel.Controls.Add(this.detailsToggle);
        resources.ApplyResources(this.buttonPanel, "azh");
        this.buttonPanel.Name = "azh";

        resources.ApplyResources(this, "$this");
        this.AutoScaleMode = AutoScaleMode.Dpi;
        this.Controls.Add(this.buttonPanel);
        this.Controls.Add(this.separatorLabel);
        this.Controls.Add(this.headerPanel);
        this.Controls.Add(this.detailsPanel);
        this.FormBorderStyle = FormBorderStyle.FixedSingle;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "DebugForm";
        this.ShowIcon = false;
        this.ShowInTaskbar = false;
        this.headerPanel.ResumeLayout(false);
        this.headerPanel.PerformLayout();
        this.messagePanel.ResumeLayout(false);
        this.messagePanel.PerformLayout();
        this.detailsPanel.ResumeLayout(false);
        this.detailsPanel.PerformLayout();
        this.buttonPanel.ResumeLayout(false);
        this.ResumeLayout(false);
        this.PerformLayout();
    }
}
