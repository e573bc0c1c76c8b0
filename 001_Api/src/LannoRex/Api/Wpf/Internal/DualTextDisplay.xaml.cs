/*
 * Shows either plain text in a TextBox or HTML in an embedded WebBrowser, choosing between them
 * from the PlainText, RichText and ForcePlainText dependency properties. The constructor starts
 * the browser loading an initial page and turns ForcePlainText on. The first LoadCompleted sets
 * IsReady. From then on, HTML is written straight into the loaded document, and link navigations
 * are cancelled and passed to the shell. Rich text set before readiness is kept in a field and
 * replaced on screen by a placeholder image until LoadCompleted writes it. Plain-text updates are
 * marshalled onto the controls' dispatcher thread.
 */
namespace LannoRex.Api.Wpf.Internal
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Reflection;
    using System.Text;
    using System.Threading;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Markup;
    using System.Windows.Navigation;

    [ToolboxItem(false)]
    public partial class DualTextDisplay : UserControl
    {
        /// <summary>
        /// Assigned in the static constructor; PlainText and RichText share one change callback.
        /// </summary>
        public static DependencyProperty PlainTextProperty;
        public static DependencyProperty RichTextProperty;
        public static DependencyProperty ForcePlainTextProperty;
        private static DependencyPropertyKey IsReadyPropertyKey;
        public static DependencyProperty IsReadyProperty;
        /// <summary>
        /// HTML that is waiting to be written or is currently shown; SetPlainText nulls it, so
        /// LoadCompleted replays only rich text that is still pending.
        /// </summary>
        private string richText;

        /// <summary>
        /// Rich text wins unless ForcePlainText is on. For example, with ForcePlainText false and
        /// RichText "&lt;b&gt;x&lt;/b&gt;", a new PlainText is ignored. With ForcePlainText true,
        /// the new PlainText is shown and RichText changes are dropped.
        /// </summary>
        private static void PlainTextProperty_Changed(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var dualTextDisplay = (DualTextDisplay)d;
            string plainText;
            string richText;
            if (e.Property == PlainTextProperty)
            {
                if (!dualTextDisplay.ForcePlainText && !string.IsNullOrEmpty(dualTextDisplay.RichText))
                    return;
                plainText = (string) e.NewValue;
                richText = dualTextDisplay.ForcePlainText ? string.Empty : dualTextDisplay.RichText;
            }
            else
            {
                plainText = dualTextDisplay.PlainText;
                if (dualTextDisplay.ForcePlainText)
                    return;
                // Clearing RichText to null or empty falls back to showing the current PlainText
                // below.
                richText = (string) e.NewValue;
            }
            if (!string.IsNullOrEmpty(richText))
                dualTextDisplay.SetRichText(richText);
            else
                dualTextDisplay.SetPlainText(plainText);
        }

        /// <summary>
        /// Acts only when RichText is non-empty, because without rich text the plain text is
        /// already what is showing.
        /// </summary>
        private static void ForcePlainTextProperty_Changed(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var dualTextDisplay = (DualTextDisplay)d;
            if ((bool)e.NewValue)
            {
                if (string.IsNullOrEmpty(dualTextDisplay.RichText))
                    return;
                dualTextDisplay.SetPlainText(dualTextDisplay.PlainText);
            }
            else
            {
                if (string.IsNullOrEmpty(dualTextDisplay.RichText))
                    return;
                dualTextDisplay.SetRichText(dualTextDisplay.RichText);
            }
        }

        public DualTextDisplay()
        {
            this.InitializeComponent();
            // Loading an initial page gives the browser a document to write HTML into; its
            // LoadCompleted marks the control ready.
            this.webBrowser.Navigate(new Uri(ResourceStrings.GetString("", 59635)));
            // Starts in plain-text mode; with RichText still empty, the ForcePlainText callback
            // returns without doing anything.
            this.ForcePlainText = true;
        }

        public bool IsReady
        {
            get => (bool)GetValue(IsReadyProperty);
            // Writes through the read-only key; only LoadCompleted sets it.
            private set => this.SetValue(IsReadyPropertyKey, value);
        }

        public string RichText
        {
            get => (string) GetValue(RichTextProperty);
            set => this.SetValue(RichTextProperty, value);
        }

        public string PlainText
        {
            get => (string) GetValue(PlainTextProperty);
            set => this.SetValue(PlainTextProperty, value);
        }

        public bool ForcePlainText
        {
            get => (bool) GetValue(ForcePlainTextProperty);
            set => this.SetValue(ForcePlainTextProperty, value);
        }

        /// <summary>
        /// Before the browser is ready, the HTML is only stored and the placeholder image stands in
        /// for the text box; LoadCompleted writes it later.
        /// </summary>
        private void SetRichText(string richText)
        {
            if (richText == null)
                richText = string.Empty;
            this.richText = richText;
            if (this.IsReady)
            {
                this.Navigate();
            }
            else
            {
                this.unreadyImage.Visibility = Visibility.Visible;
                this.textBox.Visibility = Visibility.Hidden;
            }
        }

        private void SetPlainText(string plainText)
        {
            // When called off the UI thread, this re-invokes itself synchronously on the owning
            // dispatcher, checking the text box first and then the browser.
            var dispatcher1 = this.textBox?.Dispatcher;
            if (dispatcher1 != null && dispatcher1.Thread != Thread.CurrentThread)
            {
                this.textBox.Dispatcher.Invoke(new Action<string>(this.SetPlainText), (object)plainText);
                return;
            }
            else
            {
                var dispatcher2 = this.webBrowser?.Dispatcher;
                if (dispatcher2 != null && dispatcher2.Thread != Thread.CurrentThread)
                {
                    this.webBrowser.Dispatcher.Invoke(new Action<string>(this.SetPlainText), (object)plainText);
                    return;
                }
                else
                {
                    // Dropping the stored HTML stops LoadCompleted from later replacing this plain
                    // text.
                    this.richText = null;
                    this.textBox.Text = plainText ?? string.Empty;
                    this.unreadyImage.Visibility = Visibility.Collapsed;
                    this.textBox.Visibility = Visibility.Visible;
                }
            }
            // Runs only on the dispatcher thread, because both marshalling branches return early.
            this.webBrowser.Visibility = Visibility.Hidden;
        }

        private void Navigate()
        {
            // Once ready, WebBrowser_Navigating cancels every navigation, so the HTML is written into the loaded page.
            object document = this.webBrowser.Document;
            // Document is null until a page has loaded; the views still switch to the browser.
            if (document != null)
            {
                Type documentType = document.GetType();
                // The document is a COM object, so it is called late-bound; open, write and close
                // replace the whole page with richText.
                documentType.InvokeMember("open", BindingFlags.InvokeMethod, null, document, null);
                documentType.InvokeMember("write", BindingFlags.InvokeMethod, null, document, new object[] { this.richText });
                documentType.InvokeMember("close", BindingFlags.InvokeMethod, null, document, null);
            }
            this.unreadyImage.Visibility = Visibility.Collapsed;
            this.textBox.Visibility = Visibility.Hidden;
            this.webBrowser.Visibility = Visibility.Visible;
        }

        private void WebBrowser_Navigating(object sender, NavigatingCancelEventArgs e)
        {
            // Before readiness, the initial page load has to go through, so nothing is cancelled.
            if (!this.IsReady)
                return;
            e.Cancel = true;
            if (e.Uri == null)
                return;
            if (!e.Uri.IsAbsoluteUri)
                return;
            // Only http, https and mailto links are opened outside; other schemes, relative URIs
            // and null URIs are simply cancelled.
            if (e.Uri.Scheme != Uri.UriSchemeHttp && e.Uri.Scheme != Uri.UriSchemeHttps && e.Uri.Scheme != Uri.UriSchemeMailto)
                return;
            try
            {
                // Hands the URI to the shell, which opens the default browser or mail client;
                // start failures are caught and ignored.
                Process.Start(e.Uri.ToString());
            }
            catch (ArgumentException ex)
            {
            }
            catch (InvalidOperationException ex)
            {
            }
            catch (Win32Exception ex)
            {
            }
        }

        private void WebBrowser_LoadCompleted(object sender, NavigationEventArgs e)
        {
            // Unsubscribing makes readiness a one-time step.
            this.webBrowser.LoadCompleted -= WebBrowser_LoadCompleted;
            this.IsReady = true;
            // Writes rich text that SetRichText stored before the browser was ready.
            if (!string.IsNullOrEmpty(this.richText))
                this.Navigate();
        }

        static DualTextDisplay()
        {
            // PlainText and RichText default to null and share one callback; ForcePlainText
            // defaults to false.
            PlainTextProperty = DependencyProperty.Register(ResourceStrings.GetString("", 60649), typeof(string), typeof(DualTextDisplay), new FrameworkPropertyMetadata(null, PlainTextProperty_Changed));
            RichTextProperty = DependencyProperty.Register(ResourceStrings.GetString("", 63406), typeof(string), typeof(DualTextDisplay), new FrameworkPropertyMetadata(null, PlainTextProperty_Changed));
            ForcePlainTextProperty = DependencyProperty.Register(ResourceStrings.GetString("", 60474), typeof(bool), typeof(DualTextDisplay), new FrameworkPropertyMetadata(false, ForcePlainTextProperty_Changed));
            // Only the private key can write IsReady; outside code sees just the public read-only
            // property.
            IsReadyPropertyKey = DependencyProperty.RegisterReadOnly(ResourceStrings.GetString("", 61305), typeof(bool), typeof(DualTextDisplay), new FrameworkPropertyMetadata((PropertyChangedCallback)null));
            IsReadyProperty = IsReadyPropertyKey.DependencyProperty;
        }
    }
}
