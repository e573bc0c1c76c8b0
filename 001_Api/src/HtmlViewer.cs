/*
 * Hosts an embedded WebBrowser that shows HTML, with a wait spinner while its first page loads and
 * a read-only text box as a plain-text fallback. The constructor starts an initial navigation.
 * HTML passed to SetPendingHtml or LoadCompressedHtml before that page completes is kept in
 * pendingHtml, and Browser_DocumentCompleted writes it out once documentReady is set. After that,
 * every navigation is cancelled, and http or https links are opened by the shell. ShowMessage and
 * ShowHtml re-invoke themselves on the UI thread when called from another thread.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Threading;
using System.Windows.Forms;
internal class HtmlViewer : UserControl
{
    /// <summary>
    /// Set once, when the first document completes. It decides whether HTML can be written now and
    /// whether navigations are intercepted.
    /// </summary>
    private bool documentReady;
    /// <summary>
    /// Latest HTML handed in. ShowMessage sets it to null, so a later completion only hides the
    /// spinner.
    /// </summary>
    private string pendingHtml;
    /// <summary>
    /// True once the spinner has been disposed, so OnResize and HideSpinner stop touching it.
    /// </summary>
    private bool spinnerRemoved;
    private WebBrowser browser;
    private TextBox messageBox;
    private WaitSpinner spinner;
    private IContainer components = null;
    public HtmlViewer()
    {
        for (;;)
        {
            InitializeComponent();
            // Subscribed before the Navigate call below so the initial page's completion is
            // handled.
            browser.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(Browser_DocumentCompleted);
            break;
        }
        browser.Navigating += new WebBrowserNavigatingEventHandler(Browser_Navigating);
        browser.Navigate(ResourceStrings.GetString("", 60600));
    }

    private void Browser_Navigating(object sender, WebBrowserNavigatingEventArgs e)
    {
        // Before the first document completes, navigation proceeds. Afterwards each request is
        // cancelled, and only absolute http or https URLs reach the shell. Failures to launch are
        // ignored.
        if (documentReady)
        {
            e.Cancel = true;
            if (e.Url != null && e.Url.IsAbsoluteUri
                && (e.Url.Scheme == Uri.UriSchemeHttp || e.Url.Scheme == Uri.UriSchemeHttps))
                try
                {
                    Process.Start(new ProcessStartInfo(e.Url.ToString()) { UseShellExecute = true });
                }
                catch (ArgumentException)
                {
                }
                catch (InvalidOperationException)
                {
                }
                catch (Win32Exception)
                {
                }
        }
    }

    protected override void OnResize(EventArgs e)
    {
        if (!spinnerRemoved)
        {
            // Centres the spinner, e.g. a 284x221 control with the 40x40 spinner gives Left 122
            // and Top 90.
            spinner.Left = (Width - spinner.Width) / 2;
            spinner.Top = (Height - spinner.Height) / 2;
        }

        base.OnResize(e);
    }

    public void LoadCompressedHtml(string compressedHtml)
    {
        // Expects base64 of gzip-compressed UTF-8 and copies it in 4096-byte chunks until Read
        // returns 0.
        using (var input = new MemoryStream(Convert.FromBase64String(compressedHtml)))
            using (var gzip = new GZipStream(input, CompressionMode.Decompress, true))
                using (var output = new MemoryStream())
                {
                    var buffer = new byte[4096];
                    int read;
                    while ((read = gzip.Read(buffer, 0, buffer.Length)) > 0)
                        output.Write(buffer, 0, read);
                    // GetBuffer may be longer than the data written, so decoding is bounded by
                    // output.Length.
                    SetPendingHtml(Encoding.UTF8.GetString(output.GetBuffer(), 0, (int)output.Length));
                }
    }

    public void SetPendingHtml(string html)
    {
        pendingHtml = html ?? string.Empty;
        if (!documentReady && Type.GetType("Mono.Runtime") != null)
        {
            // Mono's WebBrowser never completes a document: show the notes as plain text.
            ShowMessage(ToPlainText(pendingHtml));
            return;
        }

        // Not ready yet: keep the HTML and show the spinner until Browser_DocumentCompleted
        // displays it.
        if (!documentReady)
        {
            messageBox.Visible = false;
            spinner.Visible = true;
            return;
        }

        ShowHtml();
    }

    public void ShowMessage(string message)
    {
        if (messageBox.InvokeRequired)
        {
            messageBox.Invoke((Action<string>)ShowMessage, message);
            return;
        }

        if (browser.InvokeRequired)
        {
            browser.Invoke((Action<string>)ShowMessage, message);
            return;
        }

        // Clearing the pending HTML stops a later document completion from replacing this message.
        pendingHtml = null;
        messageBox.Text = message;
        HideSpinner();
        messageBox.Visible = true;
        browser.Visible = false;
    }

    internal static string ToPlainText(string html)
    {
        // Block-ending tags become CRLF before all other tags are stripped and entities decoded,
        // e.g. "<p>a &amp; b</p>" gives "a & b".
        string text = System.Text.RegularExpressions.Regex.Replace(html ?? string.Empty, @"<br\s*/?>|</p>|</li>|</h\d>", "\r\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        return System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", string.Empty)).Trim();
    }

    private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
    {
        // Unsubscribing means only the first completion is handled.
        browser.DocumentCompleted -= new WebBrowserDocumentCompletedEventHandler(Browser_DocumentCompleted);
        for (;;)
        {
            documentReady = true;
            // Navigation is enabled from here on, and Browser_Navigating cancels each request
            // itself.
            browser.AllowNavigation = true;
            if (!string.IsNullOrEmpty(pendingHtml))
                ShowHtml();
            else
                HideSpinner();
            break;
        }
    }

    private void ShowHtml()
    {
        if (messageBox.InvokeRequired)
        {
            messageBox.Invoke((ThreadStart)ShowHtml);
            return;
        }

        if (browser.InvokeRequired)
        {
            browser.Invoke((ThreadStart)ShowHtml);
            return;
        }

        browser.Document.OpenNew(true);
        browser.Document.Write(pendingHtml);
        HideSpinner();
        browser.Visible = true;
        messageBox.Visible = false;
    }

    private void HideSpinner()
    {
        // Once ready, the spinner is removed and disposed for good. Before that it is only hidden,
        // so SetPendingHtml can show it again.
        if (!spinnerRemoved)
            if (documentReady)
            {
                spinnerRemoved = true;
                var removed = spinner;
                Controls.Remove(spinner);
                removed.Dispose();
            }
            else spinner.Visible = false;
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
            components.Dispose();
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        browser = new WebBrowser();
        messageBox = new TextBox();
        spinner = new WaitSpinner();
        SuspendLayout();
        browser.AllowNavigation = false;
        browser.AllowWebBrowserDrop = false;
        browser.Dock = DockStyle.Fill;
        browser.IsWebBrowserContextMenuEnabled = false;
        browser.Location = new Point(0, 0);
        browser.MinimumSize = new Size(20, 20);
        browser.Name = ResourceStrings.GetString("", 60462);
        browser.ScriptErrorsSuppressed = true;
        browser.Size = new Size(284, 221);
        browser.TabIndex = 0;
        browser.Visible = false;
        browser.WebBrowserShortcutsEnabled = false;
        messageBox.BackColor = SystemColors.Window;
        messageBox.BorderStyle = BorderStyle.None;
        messageBox.Dock = DockStyle.Fill;
        messageBox.Font = new Font(ResourceStrings.GetString("", 63736), 8.25F);
        messageBox.ForeColor = SystemColors.WindowText;
        messageBox.Location = new Point(0, 0);
        messageBox.Multiline = true;
        messageBox.Name = ResourceStrings.GetString("", 61026);
        messageBox.ReadOnly = true;
        messageBox.ScrollBars = ScrollBars.Both;
        messageBox.Size = new Size(284, 221);
        messageBox.TabIndex = 50;
        messageBox.TabStop = false;
        messageBox.Visible = false;
        spinner.BackColor = Color.Transparent;
        spinner.Location = new Point(119, 74);
        spinner.Name = ResourceStrings.GetString("", 61380);
        spinner.Size = new Size(40, 40);
        spinner.TabIndex = 51;
        AutoScaleDimensions = new SizeF(96F, 96F);
        AutoScaleMode = AutoScaleMode.Dpi;
        Controls.Add(spinner);
        Controls.Add(messageBox);
        Controls.Add(browser);
        Name = ResourceStrings.GetString("", 58852);
        Size = new Size(284, 221);
        ResumeLayout(false);
        PerformLayout();
    }
}
