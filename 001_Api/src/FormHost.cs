using System;
using System.Drawing;
using System.Windows.Forms;


/// <summary>Owns the content form and keeps its settings across re-creation.</summary>
internal class FormHost : IDisposable
{
    /// <summary>Initializes a new instance with the panel's view model, status button and application.</summary>
    public FormHost(UpdateViewModel viewModel, StatusButton statusButton, IUpdateApplication application)
    {
      loginProvider = viewModel;
      security = statusButton;
      loginDescription = application;
      resizeToContent = true;
      CreateLoginForm();
    }

    /// <summary>Releases all resources used by the host.</summary>
    public void Dispose()
    {
      DisposeLoginForm();
    }

    public string Title
    {
      get
      {
        return formTitle;
      }
      set
      {
        formTitle = value;
        if (loginForm != null)
        {
          loginForm.Title = value;
        }
      }
    }

    public string Caption
    {
      get
      {
        return formText;
      }
      set
      {
        formText = value;
        if (loginForm != null)
        {
          loginForm.Caption = value;
        }
      }
    }

    public bool ResizeToContent
    {
      get
      {
        return resizeToContent;
      }
      set
      {
        resizeToContent = value;
        if (loginForm != null)
        {
          loginForm.ResizeToContent = value;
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
        if (loginForm != null)
        {
          loginForm.TopMost = topMost;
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
        if (loginForm != null)
        {
          loginForm.StartPosition = startPosition;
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
        if (loginForm != null)
        {
          loginForm.Location = position;
        }
      }
    }

    public int Width
    {
      get
      {
        if (loginForm != null)
        {
          return loginForm.Width;
        }
        return 0;
      }
    }

    public int Height
    {
      get
      {
        if (loginForm != null)
        {
          return loginForm.Height;
        }
        return 0;
      }
    }

    public bool IsVisible
    {
      get
      {
        return loginForm != null && loginForm.Visible;
      }
    }

    /// <summary>Closes the form.</summary>
    public void Close()
    {
      if (loginForm != null)
      {
        loginForm.Close();
      }
    }

    /// <summary>Shows the form.</summary>
    public void Show2()
    {
      if (loginForm != null)
      {
        loginForm.Show();
      }
    }

    /// <summary>Refreshes the content of the form.</summary>
    public void Refresh()
    {
      if (loginForm != null)
      {
        loginForm.RefreshContent();
      }
    }

    /// <summary>Shows the form below the given bounds of the owner.</summary>
    public void ShowAt(Form owner, Rectangle bounds)
    {
      if (loginForm != null)
      {
        loginForm.ShowBelowAnchor(owner, bounds);
      }
    }

    /// <summary>Shows the form next to the given bounds of the owner in the given direction.</summary>
    public void ShowDropDownAt(Form owner, Rectangle bounds, ToolStripDropDownDirection direction)
    {
      if (loginForm != null)
      {
        loginForm.ShowAtDirection(owner, bounds, direction);
      }
    }

    private void CreateLoginForm()
    {
      DisposeLoginForm();
      CreateLoginFormImpl();
    }

    private void DisposeLoginForm()
    {
      if (loginForm != null)
      {
        loginForm.SessionEnding -= OnLoginFormClosing;
        loginForm.ForceClose();
        loginForm.Dispose();
        loginForm = null;
      }
    }

    private void CreateLoginFormImpl()
    {
      loginForm = new ContentForm(loginProvider, security, loginDescription);
      loginForm.SessionEnding += OnLoginFormClosing;
      loginForm.Title = formTitle;
      loginForm.Caption = formText;
      loginForm.ResizeToContent = resizeToContent;
      loginForm.TopMost = topMost;
      loginForm.Location = position;
      loginForm.StartPosition = startPosition;
    }

    private void OnLoginFormClosing(object sender, EventArgs e)
    {
      CreateLoginForm();
    }

    private ContentForm loginForm;

    private UpdateViewModel loginProvider;

    private StatusButton security;

    private IUpdateApplication loginDescription;

    private string formTitle;

    private string formText;

    private bool resizeToContent;

    private bool topMost;

    private FormStartPosition startPosition;

    private Point position;
}
