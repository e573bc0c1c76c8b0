using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;


/// <summary>Form that hosts the update notification panel.</summary>
internal class ContentForm : DropDownHostForm
{
    /// <summary>Initializes a new instance of the form with the panel's view model, status button and application.</summary>
    public ContentForm(UpdateViewModel viewModel, StatusButton statusButton, IUpdateApplication application)
    {
      InitializeComponent();

      notificationPanel = new UpdateNotificationPanel(viewModel, statusButton, application);
      notificationPanel.UseGradientBackground = true;

      MinimumSize = notificationPanel.MinimumSize;

      Controls.Add(notificationPanel);

      notificationPanel.CloseRequested += new EventHandler(OnNotificationPanelCloseRequested);

      notificationPanel.Dock = DockStyle.Fill;
      notificationPanel.AutoSize = true; // Mono sizes an AutoSize form from a docked child only when the child is AutoSize

      AutoSize = true;

      AutoSizeMode = AutoSizeMode.GrowAndShrink;

      notificationPanel.WidthChanged += OnNotificationPanelWidthChanged;
      HideOnClose = true;
    }

    /// <summary>Releases all resources used by the form.</summary>
    /// <param name="disposing"></param>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (notificationPanel != null)
        {
          notificationPanel.Dispose();
        }
        if (components != null)
        {
          components.Dispose();
        }
      }
      base.Dispose(disposing);
    }

    private void OnNotificationPanelWidthChanged(object sender, ValueEventArgs e)
    {
      AutoSize = false;
      int newWidth = Width - notificationPanel.Width + e.Value;
      Width = newWidth;

      notificationPanel.MinimumSize = new Size(e.Value, notificationPanel.MinimumSize.Height);
      notificationPanel.Width = e.Value;

      MinimumSize = notificationPanel.MinimumSize;
      AutoSize = true;
    }

    /// <summary>Gets or sets the summary text shown in the panel.</summary>
    internal string SummaryText
    {
      get
      {
        return notificationPanel.SummaryText;
      }
      set
      {
        notificationPanel.SummaryText = value;
      }
    }

    /// <summary>Gets or sets the summary HTML shown in the panel.</summary>
    internal string SummaryHtml
    {
      get
      {
        return notificationPanel.SummaryHtml;
      }
      set
      {
        notificationPanel.SummaryHtml = value;
      }
    }

    /// <summary>Gets or sets whether the panel uses its expanded layout.</summary>
    internal bool ExpandedLayout
    {
      get
      {
        return notificationPanel.ExpandedLayout;
      }
      set
      {
        notificationPanel.ExpandedLayout = value;
        MinimumSize = notificationPanel.MinimumSize;
        notificationPanel.Size = notificationPanel.MinimumSize;
      }
    }


    protected override void OnClosing(CancelEventArgs e)
    {
      base.OnClosing(e);

      if (!allowClose)
      {
        e.Cancel = true;
        HideDropDown();
      }
    }



    internal void ForceClose()
    {
      allowClose = true;
      Close();
      Dispose();
    }

    private void OnNotificationPanelCloseRequested(object sender, EventArgs e)
    {
      Close();
    }

    internal void RefreshContent()
    {
      notificationPanel.RefreshContent();
    }


    protected override void WndProc(ref Message m)
    {
      if (m.Msg == 17)
      {
        OnSessionEnding(EventArgs.Empty);
      }

      base.WndProc(ref m);
    }

    /// <summary>Raises the <see cref="SessionEnding"/> event.</summary>
    protected virtual void OnSessionEnding(EventArgs e)
    {
      EventHandler eventHandler = (EventHandler)base.Events[SessionEndingEventKey];
      if (eventHandler == null)
      {
        return;
      }
      eventHandler(this, e);
    }


    /// <summary>Occurs when Windows asks whether the session may end.</summary>
    public event EventHandler SessionEnding
    {
      add
      {
        base.Events.AddHandler(SessionEndingEventKey, value);
      }
      remove
      {
        base.Events.RemoveHandler(SessionEndingEventKey, value);
      }
    }

    private void InitializeComponent()
    {
      ComponentResourceManager resources = new ComponentResourceManager(typeof(ContentForm));
      base.SuspendLayout();
      resources.ApplyResources(this, "$this");
      base.AutoScaleMode = AutoScaleMode.Dpi;
      this.BackColor = SystemColors.Control;
      this.ForeColor = SystemColors.ControlText;
      base.Name = "LoginForm";
      base.ResumeLayout(false);
    }


    private UpdateNotificationPanel notificationPanel;

    private IContainer components = null;

    private bool allowClose;

    private static readonly object SessionEndingEventKey = new object();
}
