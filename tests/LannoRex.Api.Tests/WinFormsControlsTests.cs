/*
 * Exercises the WinForms update controls, the check dialog and the design-time editors on the test
 * thread under a WinForms synchronization context. Each test runs through OnUiThread, which
 * installs that context and afterwards disposes every open form and puts the earlier context back.
 * Controllers come from NewController, which publishes a feed on the update server so that a check
 * ends in an error. Checks finish through posted messages, so tests call Pump to run the message
 * loop until a condition holds or time runs out, then assert. Private fields and child controls
 * are reached by reflection and by control name, so renaming them in the controls breaks these
 * tests.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Design;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using LannoRex.Api.WinForms;
using UpdateControlClickAction = LannoRex.Api.Wpf.UpdateControlClickAction;
using Xunit;

// The controls' tests pump the WinForms queue while their checks run: beside the other tests those checks were seen
// not to end within seconds under Mono, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace LannoRex.Api.Tests
{
    public class WinFormsControlsTests
    {
        [Fact]
        public void UpdateDisplayTakesEveryClickActionAndDisplayModeAndDisposes()
        => OnUiThread(() =>
        {
            var display = new UpdateDisplay();
            // Enum.GetValues yields every defined member, so a member added to the enum is covered
            // without changing this loop; each value is read back at once after being set.
            foreach (UpdateControlClickAction action in Enum.GetValues(typeof(UpdateControlClickAction)))
            {
                display.ClickAction = action;
                Assert.Equal(action, display.ClickAction);
            }
            foreach (ControllerDisplayMode mode in Enum.GetValues(typeof(ControllerDisplayMode)))
            {
                display.DisplayMode = mode;
                Assert.Equal(mode, display.DisplayMode);
            }
            // Dispose is called on a control that was never parented or given a controller.
            display.Dispose();
        });

        [Fact]
        public void UpdateDisplayChecksWhenShownShowsTheErrorRetriesOnClickAndOpensItsPopup()
        => OnUiThread(() =>
        {
            using (var server = new UpdateServer())
            using (var form = new Form())
            {
                var controller = NewController(server);
                int checks = 0;
                // Counts completed checks whether they succeed or fail; the counter is only read
                // after pumping on this same thread, so it needs no lock.
                controller.CheckForUpdateCompleted += (s, e) => checks++;
                var display = new UpdateDisplay { UpdateController = controller };
                form.Controls.Add(display);
                // Nothing here starts a check explicitly: the first one is expected to begin once
                // the form is shown.
                form.Show();
                // Pump returns quietly on timeout (5 s by default), so the Assert after it is what
                // reports a tooltip that never changed.
                Pump(() => Tooltip(display).Contains("ctx"));
                Assert.Contains("ctx", Tooltip(display));
                // The menu is a private field read by reflection; only items whose Available is
                // true are compared, in menu order, so hidden items don't count.
                var menu = (ContextMenuStrip)typeof(UpdateDisplay).GetField("contextMenu", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(display);
                Assert.Equal(new[] { "cuw", "cux" }, menu.Items.Cast<ToolStripItem>().Where(i => i.Available).Select(i => i.Text));

                // Taking a snapshot means the click must add exactly one completed check; a second
                // completion before the assert makes Equal fail.
                int before = checks;
                display.PerformClick();
                Pump(() => checks > before);
                Assert.Equal(before + 1, checks);

                display.ShowDetailsPopup();
                // Single throws if the popup did not open or if another ContentForm is still open;
                // OnUiThread disposes all forms after each test, so earlier tests leave none.
                var popup = Application.OpenForms.Cast<Form>().Single(f => f.GetType().Name == "ContentForm");
                // A condition that is never true makes Pump run the loop for the full 300 ms,
                // giving the popup time to show and lay out.
                Pump(() => false, 300);
                Assert.True(popup.Visible);
                // Only a minimum size is checked; the actual size is the failure message.
                Assert.True(popup.Width >= 405 && popup.Height >= 272, popup.Size.ToString());
            }
        });

        [Fact]
        public void UpdateDisplayShowsReadyToApplyCustomTextOnlyWhenReady()
        => OnUiThread(() =>
        {
            using (var server = new HangingServer())
            using (var form = new Form())
            {
                // This controller is pointed at the hanging server, so the check started on
                // showing never completes and the controller stays busy.
                var controller = new UpdateController { UpdateLocation = server.Url, DisableControllerIpc = true, DisableLannoRexServerChecks = true };
                var display = new UpdateDisplay { UpdateController = controller, ReadyToApplyCustomText = "ready text" };
                form.Controls.Add(display);
                // The tooltip is read before showing, so the wait below ends at the first change,
                // once the check is under way.
                var idle = Tooltip(display);
                form.Show();
                Pump(() => Tooltip(display) != idle);
                Assert.True(controller.IsBusy);
                Assert.DoesNotContain("ready text", Tooltip(display));
                // Cancels the pending check before the server and the form are disposed.
                controller.CancelAsync();
            }
        });

        [Fact]
        public void UpdateDetailsDisplayOffersRetryAfterAnErrorAndRaisesCloseRequested()
        => OnUiThread(() =>
        {
            using (var server = new UpdateServer())
            using (var form = new Form())
            {
                var controller = NewController(server);
                int checks = 0;
                controller.CheckForUpdateCompleted += (s, e) => checks++;
                // ShowCloseButton must be set, or the close button asserted below is not visible.
                var details = new UpdateDetailsDisplay { UpdateController = controller, ShowCloseButton = true };
                int closeRequests = 0;
                details.CloseRequested += (s, e) => closeRequests++;
                form.Controls.Add(details);
                form.Show();
                // Find throws unless exactly one descendant has this name.
                var retry = Find<Button>(details, "_retryButton");
                // The retry button is expected only after the first check has failed, so this
                // waits for that failure.
                Pump(() => retry.Visible);
                Assert.True(retry.Visible);
                Assert.False(Find<Button>(details, "_applyButton").Visible);

                int before = checks;
                retry.PerformClick();
                Pump(() => checks > before);
                Assert.Equal(before + 1, checks);

                var close = Find<Button>(details, "_closeButton");
                Assert.True(close.Visible);
                close.PerformClick();
                // No pumping happens between the click and this Assert, so CloseRequested must be
                // raised synchronously by the click.
                Assert.Equal(1, closeRequests);

                // At its collapsed minimum, the control grows to the expanded one when the summary is shown.
                details.ShowUpdateSummary = false;
                details.Size = new Size(10, 10);
                // The size actually kept is read back rather than assumed to be 10 by 10.
                var collapsed = details.Size;
                details.ShowUpdateSummary = true;
                Assert.True(details.Height > collapsed.Height, collapsed + " to " + details.Size);
            }
        });

        [Fact]
        public void UpdateNotifyIconDisplayTakesEveryClickActionAndPlacesItsPopupInTheWorkingArea()
        => OnUiThread(() =>
        {
            using (var server = new UpdateServer())
            using (var tray = new UpdateNotifyIconDisplay { UpdateController = NewController(server) })
            {
                foreach (UpdateControlClickAction action in Enum.GetValues(typeof(UpdateControlClickAction)))
                {
                    tray.ClickAction = action;
                    Assert.Equal(action, tray.ClickAction);
                }
                // Null clears the menu; null again gives the default menu back.
                tray.ContextMenuStrip = null;
                Assert.Null(tray.ContextMenuStrip);
                tray.ContextMenuStrip = null;
                Assert.NotNull(tray.ContextMenuStrip);
                // The popup belongs to the tray component rather than to a form, so it is found
                // through Application.OpenForms.
                tray.ShowDetailsPopup();
                var popup = Application.OpenForms.Cast<Form>().Single(f => f.GetType().Name == "ContentForm");
                Pump(() => false, 300);
                // WorkingArea is the primary screen minus reserved areas such as the taskbar; the
                // popup must lie wholly inside it and end at its right edge.
                var area = Screen.PrimaryScreen.WorkingArea;
                Assert.True(area.Contains(popup.Bounds), popup.Bounds + " in " + area);
                Assert.Equal(area.Right, popup.Right);
            }
        });

        [Fact]
        public void CheckForUpdateDialogShowsTheErrorDetailsAndReturnsCancel()
        => OnUiThread(() =>
        {
            using (var server = new UpdateServer())
            using (var owner = new Form())
            {
                var controller = NewController(server);
                string details = null;
                // A WinForms timer ticks on this thread inside the modal dialog's own message
                // loop, which is how the test acts on the dialog while ShowCheckForUpdateDialog
                // blocks.
                var timer = new System.Windows.Forms.Timer { Interval = 50 };
                timer.Tick += (s, e) =>
                {
                    // Each tick polls: on early ticks the dialog may not be open yet, or its error
                    // toggle may not be visible yet, and the handler returns to try again 50 ms
                    // later.
                    var dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "UpdateDialog");
                    var toggle = dialog?.Controls.Find("_errorDetail_Button", true).FirstOrDefault();
                    if (toggle == null || !toggle.Visible)
                        return;
                    // Stopped before acting so that no later tick repeats these steps.
                    timer.Stop();
                    // Expanded is set by reflection, so it works on whatever control type the
                    // toggle is; the detail panel's visibility is checked afterwards.
                    toggle.GetType().GetProperty("Expanded").SetValue(toggle, true);
                    // If the panel did not appear, details stays null and the Assert after the
                    // dialog fails.
                    if (Find<Panel>(dialog, "_errorDetail").Visible)
                        details = Find<TextBox>(dialog, "_errorMessageLabel").Text;
                    // Closing a modal form without setting DialogResult gives Cancel, which is the
                    // result asserted below.
                    dialog.Close();
                };
                owner.Show();
                timer.Start();
                // Blocks in the dialog's modal loop until the tick handler closes it; if the
                // toggle never becomes visible, this call does not return.
                Assert.Equal(DialogResult.Cancel, controller.ShowCheckForUpdateDialog(owner));
                Assert.False(string.IsNullOrEmpty(details));
            }
        });

        [Fact]
        public void DesignTimeEditorsEditTheControllerVersionPublicKeyTokenAndApplyOptions()
        => OnUiThread(() =>
        {
            var controller = new UpdateController();
            var version = TypeDescriptor.GetProperties(controller)["Version"];
            Assert.Equal(new Version(1, 2, 3), version.Converter.ConvertFromString("1.2.3"));
            Assert.Equal(new Version(2, 5, 1, 0), Edit(controller, version, new Version(1, 0, 0, 0), c => Type(c, "2.5.1")));
            // A two-part starting value must come back with two parts: only the minor box changes,
            // so 1.0 becomes 1.7, not 1.7.0.0.
            Assert.Equal(new Version(1, 7), Edit(controller, version, new Version(1, 0), c => Find<TextBox>(c, "minorTextBox").Text = "7"));

            var token = TypeDescriptor.GetProperties(controller)["PublicKeyToken"];
            // The token editor must keep the CR LF line break in the text exactly.
            Assert.Equal("a\r\nb", Edit(controller, token, "a", c => c.Text = "a\r\nb"));

            var display = new UpdateDisplay();
            var options = TypeDescriptor.GetProperties(display)["ApplyUpdateOptions"];
            // Starting from AutoClose, clearing the update-window box is expected to give exactly
            // NoUpdateWindow, with AutoClose no longer set.
            var edited = (ApplyUpdateOptions)Edit(display, options, ApplyUpdateOptions.AutoClose, c => Find<CheckBox>(c, "cbShowUpdateWindow").Checked = false);
            Assert.Equal(ApplyUpdateOptions.NoUpdateWindow, edited);
            // Starting from None, choosing the no-shutdown option is expected to set two flags
            // together, NoShutdown and WaitForCompletion.
            edited = (ApplyUpdateOptions)Edit(display, options, ApplyUpdateOptions.None, c => Find<RadioButton>(c, "rbNoAppShutdown").Checked = true);
            Assert.Equal(ApplyUpdateOptions.NoShutdown | ApplyUpdateOptions.WaitForCompletion, edited);

            // a designer that the designer host cannot load gives way to the plain control designer
            var sited = new UpdateDisplay { Site = new UnresolvingSite() };
            // The attributes are read for the sited instance, so the designer lookup goes through
            // the site's type resolution, which finds nothing.
            Assert.Contains(TypeDescriptor.GetAttributes(sited).OfType<DesignerAttribute>(),
                a => a.DesignerTypeName == "System.Windows.Forms.Design.ControlDesigner, System.Design");
        });

        /// <summary>
        /// Drives a drop-down UITypeEditor the way a PropertyGrid does: it fetches the property's
        /// editor, requires the DropDown style, and calls EditValue with two separate EditorContext
        /// objects. These serve as the type-descriptor context and as the service provider, and
        /// their DropDownControl runs user on the editor's control before EditValue returns the
        /// edited value.
        /// </summary>
        private static object Edit(object instance, PropertyDescriptor property, object value, Action<Control> user)
        {
            var editor = (UITypeEditor)property.GetEditor(typeof(UITypeEditor));
            // GetEditStyle is asked with a null context, so the DropDown style must not depend on
            // one.
            Assert.Equal(UITypeEditorEditStyle.DropDown, editor.GetEditStyle(null));
            return editor.EditValue(new EditorContext(instance, user), new EditorContext(instance, user), value);
        }

        // Runs a test under the WinForms context the controller posts its events to; closes what it opened and
        // puts the runner's context back (a control made here would otherwise leave the WinForms one installed).
        private static void OnUiThread(Action test)
        {
            var previous = SynchronizationContext.Current;
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            try
            {
                test();
            }
            finally
            {
                // ToList copies OpenForms first, because disposing a form removes it from that
                // collection while the loop would still be walking it.
                foreach (var form in Application.OpenForms.Cast<Form>().ToList())
                    form.Dispose();
                SynchronizationContext.SetSynchronizationContext(previous);
            }
        }

        // A controller on a feed of the update server stand-in (a check there ends in an error, see README) made on the
        // test's thread, so its events come through the WinForms context as in a host.
        private static UpdateController NewController(UpdateServer server)
        {
            var id = Guid.NewGuid();
            server.Publish("feed", id, new Version(2, 0, 0, 0), "notes");
            return new UpdateController {
                DisableControllerIpc = true, DisableLannoRexServerChecks = true, ApplicationId = id,
                PublicKeyToken = server.PublicKeyXml, UpdateLocation = server.FeedUrl("feed"), Version = new Version(1, 0, 0, 0),
            };
        }

        private static string Tooltip(UpdateDisplay display)
        {
            // The ToolTip is a private field read by reflection; a null tooltip becomes "" so
            // callers can use Contains and compare it with !=.
            var toolTip = (ToolTip)typeof(UpdateDisplay).GetField("toolTip", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(display);
            return toolTip.GetToolTip(display) ?? "";
        }

        // Types into the box that has the focus as a user would: a box entered has its text selected, a digit replaces the
        // selection, "." goes to the boxes' KeyDown handler.
        private static void Type(Control editor, string keys)
        {
            // box starts null, so the first key always selects the text of the major box.
            TextBox box = null;
            Find<TextBox>(editor, "majorTextBox").Select();
            foreach (var key in keys)
            {
                // When focus has moved (on the first key or after a '.'), the newly active box is
                // taken and its text selected, so the next digit replaces it; later digits in the
                // same box append, because setting SelectedText leaves the caret after the
                // inserted text with nothing selected.
                if (box != ((ContainerControl)editor).ActiveControl)
                    (box = (TextBox)((ContainerControl)editor).ActiveControl).SelectAll();
                if (key == '.')
                    typeof(Control).GetMethod("OnKeyDown", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.OemPeriod) });
                else
                    box.SelectedText = key.ToString();
            }
        }

        /// <summary>
        /// Searches all descendants; Single throws if no control or more than one has the name.
        /// </summary>
        private static T Find<T>(Control root, string name) where T : Control => (T)root.Controls.Find(name, true).Single();

        /// <summary>
        /// Runs the message loop in 10 ms steps until done returns true or the time is up; done is
        /// tested before each step, so a condition already true returns at once, and a timeout
        /// returns without error.
        /// </summary>
        private static void Pump(Func<bool> done, int milliseconds = 5000)
        {
            var watch = Stopwatch.StartNew();
            while (!done() && watch.ElapsedMilliseconds < milliseconds)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        // The editor service a PropertyGrid hands to a drop-down editor: here the "user" edits the control at once.
        private sealed class EditorContext : IServiceProvider, ITypeDescriptorContext, IWindowsFormsEditorService
        {
            /// <summary>
            /// Stands in for the user working the drop-down; it is called with the editor's
            /// control.
            /// </summary>
            private readonly Action<Control> user;

            public EditorContext(object instance, Action<Control> user)
            {
                Instance = instance;
                this.user = user;
            }

            public object Instance { get; }
            public IContainer Container => null;
            public PropertyDescriptor PropertyDescriptor => null;
            /// <summary>
            /// The only service offered is this object as the editor service; every other request
            /// gets null.
            /// </summary>
            public object GetService(Type serviceType) => serviceType == typeof(IWindowsFormsEditorService) ? this : null;
            public bool OnComponentChanging() => true;
            public void OnComponentChanged() { }
            /// <summary>
            /// Runs the user action synchronously, where a real service would show the drop-down
            /// and block until it closes, so the editor reads its result after this returns.
            /// </summary>
            public void DropDownControl(Control control) => user(control);
            public void CloseDropDown() { }
            /// <summary>
            /// Any dialog an editor tries to show is declined with Cancel.
            /// </summary>
            public DialogResult ShowDialog(Form dialog) => DialogResult.Cancel;
        }

        // A designer host's site whose type resolution finds no type.
        private sealed class UnresolvingSite : ISite, ITypeResolutionService
        {
            public IComponent Component => null;
            public IContainer Container => null;
            public bool DesignMode => true;
            public string Name { get; set; }
            /// <summary>
            /// Only the type resolution service is offered, and it is this object.
            /// </summary>
            public object GetService(Type serviceType) => serviceType == typeof(ITypeResolutionService) ? this : null;
            public Assembly GetAssembly(AssemblyName name) => null;
            public Assembly GetAssembly(AssemblyName name, bool throwOnError) => null;
            /// <summary>
            /// Every overload returns null for every name, so no designer type named by a string
            /// can be resolved through this site.
            /// </summary>
            public Type GetType(string name) => null;
            public Type GetType(string name, bool throwOnError) => null;
            public Type GetType(string name, bool throwOnError, bool ignoreCase) => null;
            public void ReferenceAssembly(AssemblyName name) { }
            public string GetPathOfAssembly(AssemblyName name) => null;
        }

        // Takes connections and never answers, so a check stays busy.
        private sealed class HangingServer : IDisposable
        {
            /// <summary>
            /// Port 0 lets the system pick a free loopback port; Url reads it back.
            /// </summary>
            private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);

            public HangingServer()
            {
                listener.Start();
                // Accepts a single connection and drops the client object unread;
                // EndAcceptTcpClient throws ObjectDisposedException if Dispose stops the listener
                // first, and that exception is swallowed.
                listener.BeginAcceptTcpClient(r => { try { listener.EndAcceptTcpClient(r); } catch (ObjectDisposedException) { } }, null);
            }

            public string Url => "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/feed";

            public void Dispose() => listener.Stop();
        }
    }
}
