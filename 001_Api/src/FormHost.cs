/*
 * Keeps one update-panel form alive and remembers the settings given to it, so the form can be
 * torn down and rebuilt without losing them. Each setter stores its value in a field and passes it
 * on to the current form if there is one. CreateContentFormImpl replays every stored value onto a
 * fresh form. When the form raises SessionEnding, the host discards it and builds a replacement.
 * After Dispose the form reference is null, so every forwarding member does nothing and Width and
 * Height read 0.
 */
using System;
using System.Drawing;
using System.Windows.Forms;


/// <summary>Owns the content form and keeps its settings across re-creation.</summary>
internal class FormHost : IDisposable
{
    /// <summary>Initializes a new instance with the panel's view model, status button and application.</summary>
    public FormHost(UpdateViewModel viewModel, StatusButton statusButton, IUpdateApplication application)
    {
      this.viewModel = viewModel;
      this.statusButton = statusButton;
      this.application = application;
      // Set before the form is built so the first form starts in the expanded layout; the other
      // settings keep their defaults, such as StartPosition at Manual and Location at (0, 0).
      expandedLayout = true;
      CreateContentForm();
    }

    /// <summary>Releases all resources used by the host.</summary>
    public void Dispose()
    {
      DisposeContentForm();
    }

    /// <summary>
    /// Reads come from the cached field, not the form, so the value survives re-creation and can be
    /// read while no form exists.
    /// </summary>
    public string SummaryText
    {
      get
      {
        return summaryText;
      }
      set
      {
        summaryText = value;
        if (contentForm != null)
        {
          contentForm.SummaryText = value;
        }
      }
    }

    public string SummaryHtml
    {
      get
      {
        return summaryHtml;
      }
      set
      {
        summaryHtml = value;
        if (contentForm != null)
        {
          contentForm.SummaryHtml = value;
        }
      }
    }

    public bool ExpandedLayout
    {
      get
      {
        return expandedLayout;
      }
      set
      {
        expandedLayout = value;
        if (contentForm != null)
        {
          contentForm.ExpandedLayout = value;
        }
      }
    }

    public bool TopMost
    {
      get
      {
        return topMost;
      }
      set
      {
        topMost = value;
        if (contentForm != null)
        {
          contentForm.TopMost = topMost;
        }
      }
    }

    public FormStartPosition StartPosition
    {
      get
      {
        return startPosition;
      }
      set
      {
        startPosition = value;
        if (contentForm != null)
        {
          contentForm.StartPosition = startPosition;
        }
      }
    }

    public Point Location
    {
      get
      {
        return position;
      }
      set
      {
        position = value;
        if (contentForm != null)
        {
          contentForm.Location = position;
        }
      }
    }

    public int Width
    {
      get
      {
        if (contentForm != null)
        {
          return contentForm.Width;
        }
        return 0;
      }
    }

    public int Height
    {
      get
      {
        if (contentForm != null)
        {
          return contentForm.Height;
        }
        return 0;
      }
    }

    public bool IsVisible
    {
      get
      {
        return contentForm != null && contentForm.Visible;
      }
    }

    /// <summary>Closes the form.</summary>
    public void Close()
    {
      if (contentForm != null)
      {
        // ContentForm cancels an ordinary close and only hides its drop-down, so the same form
        // instance is kept for the next Show.
        contentForm.Close();
      }
    }

    /// <summary>Shows the form.</summary>
    public void Show()
    {
      if (contentForm != null)
      {
        contentForm.Show();
      }
    }

    /// <summary>Refreshes the content of the form.</summary>
    public void Refresh()
    {
      if (contentForm != null)
      {
        contentForm.RefreshContent();
      }
    }

    /// <summary>Shows the form below the given bounds of the owner.</summary>
    public void ShowAt(Form owner, Rectangle bounds)
    {
      if (contentForm != null)
      {
        contentForm.ShowBelowAnchor(owner, bounds);
      }
    }

    /// <summary>Shows the form next to the given bounds of the owner in the given direction.</summary>
    public void ShowDropDownAt(Form owner, Rectangle bounds, ToolStripDropDownDirection direction)
    {
      if (contentForm != null)
      {
        contentForm.ShowAtDirection(owner, bounds, direction);
      }
    }

    private void CreateContentForm()
    {
      // Runs first so re-creation never leaves two live forms; on the constructor's call the field
      // is still null and nothing happens.
      DisposeContentForm();
      CreateContentFormImpl();
    }

    private void DisposeContentForm()
    {
      if (contentForm != null)
      {
        // Unhooked first so the old form cannot start another re-creation while it is being
        // closed.
        contentForm.SessionEnding -= OnContentFormSessionEnding;
        // ForceClose sets the flag that lets ContentForm's closing handler accept the close
        // instead of cancelling it and hiding.
        contentForm.ForceClose();
        contentForm.Dispose();
        contentForm = null;
      }
    }

    private void CreateContentFormImpl()
    {
      contentForm = new ContentForm(viewModel, statusButton, application);
      contentForm.SessionEnding += OnContentFormSessionEnding;
      contentForm.SummaryText = summaryText;
      contentForm.SummaryHtml = summaryHtml;
      // On the form this also sets its minimum size and its panel's size to the panel's minimum
      // size for the chosen layout.
      contentForm.ExpandedLayout = expandedLayout;
      contentForm.TopMost = topMost;
      contentForm.Location = position;
      contentForm.StartPosition = startPosition;
    }

    private void OnContentFormSessionEnding(object sender, EventArgs e)
    {
      // The replacement is not shown until the next Show, ShowAt or ShowDropDownAt call.
      CreateContentForm();
    }

    private ContentForm contentForm;

    private UpdateViewModel viewModel;

    private StatusButton statusButton;

    private IUpdateApplication application;

    private string summaryText;

    private string summaryHtml;

    private bool expandedLayout;

    private bool topMost;

    private FormStartPosition startPosition;

    private Point position;
}
