/*
 * Hosts a WebBrowser that shows HTML text, a read-only TextBox for plain messages, and a
 * WaitSpinner shown until the browser is ready. The constructor navigates to an empty page. Until
 * that first DocumentCompleted fires, ShowHtml only stores the text in TextDocument and shows the
 * spinner, and Document_Completed writes it out later. After the first load, ShowHtml writes at
 * once, the spinner is removed for good, and link clicks are cancelled and handed to the shell.
 * ShowMessage and DisplayText move themselves onto the UI thread, so they may be called from any
 * thread.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Threading;

class HtmlViewerControl : UserControl
{
    /// <summary>
    /// Set once by the first DocumentCompleted and never cleared; it decides whether text is
    /// written at once or deferred.
    /// </summary>
    bool DocumentLoaded;
    /// <summary>
    /// Holds HTML waiting for the first load; ShowMessage sets it to null so that a later first
    /// load only stops the spinner.
    /// </summary>
    string TextDocument;
    /// <summary>
    /// True once the spinner has been removed from Controls and disposed; every later use of
    /// Spinner checks it first.
    /// </summary>
    bool SpinnerRemoved;
    WebBrowser WebDocument;
    TextBox TextDisplay;
    WaitSpinner Spinner;
    IContainer components = null;

    public HtmlViewerControl()
    {
        //
        // Create the controls.
        //
        InitializeComponents();

        // Document_Completed detaches itself after the first completion, while Document_Navigating
        // stays attached for the control's lifetime.
        WebDocument.DocumentCompleted += Document_Completed;
        WebDocument.Navigating += Document_Navigating;

        //
        // Navigate to a default page.
        //
        WebDocument.Navigate("");
    }

    /// <summary>
    /// Before the first load every navigation proceeds. After it, each navigation is cancelled
    /// inside the control and only http, https and mailto URLs are passed to the shell, so any
    /// other scheme is silently dropped.
    /// </summary>
    private void Document_Navigating(object sender, WebBrowserNavigatingEventArgs e)
    {
        //
        // Let the initial navigation through.
        //
        if (DocumentLoaded == false)
        {
            return;
        }

        //
        // Open all other links in the default browser.
        //
        e.Cancel = true;

        if (e.Url == null || (e.Url.Scheme != Uri.UriSchemeHttp && e.Url.Scheme != Uri.UriSchemeHttps && e.Url.Scheme != Uri.UriSchemeMailto))
        {
            return;
        }

        try
        {
            // UseShellExecute lets the shell pick the default browser or mail client; launch
            // failures are swallowed so a bad link never raises out of the event.
            Process.Start(new ProcessStartInfo(e.Url.ToString()) { UseShellExecute = true });
        }
        catch (System.ArgumentException)
        {
        }
        catch (System.InvalidOperationException)
        {
        }
        catch (System.ComponentModel.Win32Exception)
        {
        }
    }

    protected override void OnResize(EventArgs e)
    {
        // Keeps the spinner centred while it still exists. For example, a 284 by 221 control with
        // the 40 by 40 spinner gives Left 122 and Top 90 by integer division.
        if (SpinnerRemoved == false)
        {
            Spinner.Left = (Width - Spinner.Width) / 2;
            Spinner.Top = (Height - Spinner.Height) / 2;
        }

        base.OnResize(e);
    }

    /// <summary> 
    /// Decodes and displays the specified base64 encoded text using HTML.
    /// </summary> 
    public void LoadCompressedHtml(string document)
    {
        // The data goes from base64 text to gzip bytes to a UTF-8 string. Invalid base64 throws
        // FormatException, and corrupt gzip data throws from Read, both before anything is shown.
        using (MemoryStream msSource = new MemoryStream(Convert.FromBase64String(document)))
        {
            // leaveOpen is true because the outer using already disposes msSource.
            using (GZipStream gzcSource = new GZipStream(msSource, CompressionMode.Decompress, true))
            {
                using (MemoryStream msTarget = new MemoryStream())
                {
                    byte[] bBuffer = new byte[4096];

                    int iRead;

                    while ((iRead = gzcSource.Read(bBuffer, 0, bBuffer.Length)) > 0)
                    {
                        msTarget.Write(bBuffer, 0, iRead);
                    }

                    // GetBuffer avoids a copy but can return an array larger than the data, so
                    // decoding is bounded by msTarget.Length.
                    ShowHtml(Encoding.UTF8.GetString(msTarget.GetBuffer(), 0, (int)msTarget.Length));
                }
            }
        }
    }

    /// <summary> 
    /// Displays the specified text using HTML.
    /// </summary> 
    public void ShowHtml(string document)
    {
        // Null is shown as an empty document rather than rejected.
        if (document == null)
        {
            document = string.Empty;
        }

        TextDocument = document;

        // On Mono, before any load, the text is routed to ShowMessage, which also clears
        // TextDocument.
        if (DocumentLoaded == false && Type.GetType("Mono.Runtime") != null)
        {
            // Mono's WebBrowser never completes a document: show the text as plain text.
            ShowMessage(HtmlViewer.ToPlainText(document));
            return;
        }

        // Once loaded, the text replaces the document at once; otherwise it waits in TextDocument
        // for Document_Completed while the spinner shows.
        if (DocumentLoaded == true)
        {
            DisplayText();
        }
        else
        {
            TextDisplay.Visible = false;

            Spinner.Visible = true;
        }
    }

    /// <summary> 
    /// Displays the specified text in the textbox.
    /// </summary> 
    public void ShowMessage(string document)
    {
        // Re-invokes itself on the owning thread of whichever control needs it, so the body below
        // always runs on the UI thread.
        if (TextDisplay.InvokeRequired == true)
        {
            TextDisplay.Invoke(new Action<string>(ShowMessage), new object[] { document });
        }
        else
        {
            if (WebDocument.InvokeRequired == true)
            {
                WebDocument.Invoke(new Action<string>(ShowMessage), new object[] { document });
            }
            else
            {
                // Clearing the pending HTML keeps a later first DocumentCompleted from overwriting
                // this message.
                TextDocument = null;

                TextDisplay.Text = document;

                StopSpinner();

                TextDisplay.Visible = true;

                WebDocument.Visible = false;
            }
        }
    }

    private void Document_Completed(object sender, WebBrowserDocumentCompletedEventArgs e)
    {
        // Detached so this setup runs only for the first completed document.
        WebDocument.DocumentCompleted -= Document_Completed;

        DocumentLoaded = true;
        // AllowNavigation stays false from InitializeComponents until the first document
        // completes.
        WebDocument.AllowNavigation = true;

        // Text queued by ShowHtml is written now. With nothing queued, including after
        // ShowMessage, only the spinner is stopped.
        if (string.IsNullOrEmpty(TextDocument) == false)
        {
            DisplayText();
        }
        else
        {
            StopSpinner();
        }
    }

    /// <summary>
    /// Uses the same thread-marshalling pattern as ShowMessage, with a parameterless delegate
    /// because the text comes from TextDocument.
    /// </summary>
    private void DisplayText()
    {
        if (TextDisplay.InvokeRequired == true)
        {
            TextDisplay.Invoke(new ThreadStart(DisplayText));
        }
        else
        {
            if (WebDocument.InvokeRequired == true)
            {
                WebDocument.Invoke(new ThreadStart(DisplayText));
            }
            else
            {
                //
                // Create a new document with contents.
                //
                WebDocument.Document.OpenNew(true);
                // OpenNew on the line above creates a fresh document, and Write renders the whole
                // of TextDocument into it in one call.
                WebDocument.Document.Write(TextDocument);

                StopSpinner();

                WebDocument.Visible = true;

                TextDisplay.Visible = false;
            }
        }
    }

    private void StopSpinner()
    {
        // Before the first load the spinner is only hidden, because ShowHtml may show it again.
        // After the load it is removed and disposed, and SpinnerRemoved blocks any later access to
        // the disposed instance.
        if (SpinnerRemoved == false)
        {
            if (DocumentLoaded == true)
            {
                SpinnerRemoved = true;

                // The reference is kept in a local so the spinner can still be disposed after
                // Controls.Remove.
                WaitSpinner s = Spinner;

                Controls.Remove(Spinner);

                s.Dispose();
            }
            else
            {
                Spinner.Visible = false;
            }
        }
    }

    /// <summary> 
    /// Clean up any resources being used.
    /// </summary> 
    protected override void Dispose(bool disposing)
    {
        if (disposing == true)
        {
            if (components != null)
            {
                components.Dispose();
            }
        }

        base.Dispose(disposing);
    }

    /// <summary> 
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary> 
    private void InitializeComponents()
    {
        WebDocument = new WebBrowser();
        TextDisplay = new TextBox();
        Spinner = new WaitSpinner();

        SuspendLayout();

        //
        // WebDocument
        //
        WebDocument.AllowNavigation = false;
        WebDocument.AllowWebBrowserDrop = false;
        WebDocument.Dock = DockStyle.Fill;
        WebDocument.IsWebBrowserContextMenuEnabled = false;
        WebDocument.Location = new Point(0, 0);
        WebDocument.MinimumSize = new Size(20, 20);
        WebDocument.Name = "WebDocument";
        // Script errors in the displayed HTML are suppressed instead of being shown as dialogs.
        WebDocument.ScriptErrorsSuppressed = true;
        WebDocument.Size = new Size(284, 221);
        WebDocument.TabIndex = 0;
        // Both content controls start hidden; ShowHtml, ShowMessage and DisplayText decide which
        // one becomes visible.
        WebDocument.Visible = false;
        WebDocument.WebBrowserShortcutsEnabled = false;

        //
        // TextDisplay
        //
        TextDisplay.BackColor = SystemColors.Window;
        TextDisplay.BorderStyle = BorderStyle.None;
        TextDisplay.Dock = DockStyle.Fill;
        TextDisplay.Font = new Font("Microsoft Sans Serif", 8.25f);
        TextDisplay.ForeColor = SystemColors.WindowText;
        TextDisplay.Location = new Point(0, 0);
        TextDisplay.Multiline = true;
        TextDisplay.Name = "TextDisplay";
        TextDisplay.ReadOnly = true;
        TextDisplay.ScrollBars = ScrollBars.Both;
        TextDisplay.Size = new Size(284, 221);
        TextDisplay.TabIndex = 50;
        TextDisplay.TabStop = false;
        TextDisplay.Visible = false;

        //
        // Spinner
        //
        Spinner.BackColor = Color.Transparent;
        Spinner.Location = new Point(119, 74);
        Spinner.Name = "Spinner";
        Spinner.Size = new Size(40, 40);
        Spinner.TabIndex = 51;

        //
        // HtmlViewerControl
        //
        AutoScaleDimensions = new SizeF(96F, 96F);
        AutoScaleMode = AutoScaleMode.Dpi;
        // Spinner is added first, so it sits at the front of the z-order above the two docked
        // controls.
        Controls.Add(Spinner);
        Controls.Add(TextDisplay);
        Controls.Add(WebDocument);
        Name = "WebDisplayControl";
        Size = new Size(284, 221);
        ResumeLayout(false);
        PerformLayout();
    }
}
