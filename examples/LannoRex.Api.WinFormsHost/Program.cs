// Example WinForms host for LannoRex.Api: an UpdateController pointed at the update server stand-in, the three
// WinForms status controls, buttons for the controller's dialogs and a PropertyGrid with the design-time editors.
//   mono LannoRex.Api.WinFormsHost.exe [FEED_URL [APPLICATION_ID [PUBLIC_KEY.xml]]]   (default feed http://127.0.0.1:8089/feed)
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using LannoRex.Api;
using LannoRex.Api.WinForms;

namespace LannoRex.Api.WinFormsHost
{
    internal static class Program
    {
        /// <summary>
        /// WinForms controls, common dialogs and the PropertyGrid need a single-threaded apartment
        /// on the UI thread.
        /// </summary>
        [STAThread]
        private static void Main(string[] args)
        {
            // Visual styles apply only to controls created after this call, so it comes before the
            // controller and form are built.
            Application.EnableVisualStyles();
            // The arguments are optional and positional. Without them, the feed defaults to the
            // local address, the application id to Guid.Empty and the public key to an empty
            // string. A malformed Guid or an unreadable key file throws here, before the form
            // opens.
            var controller = new UpdateController {
                DisableControllerIpc = true,
                DisableLannoRexServerChecks = true,
                UpdateLocation = args.Length > 0 ? args[0] : "http://127.0.0.1:8089/feed",
                ApplicationId = args.Length > 1 ? new Guid(args[1]) : Guid.Empty,
                PublicKeyToken = args.Length > 2 ? File.ReadAllText(args[2]) : string.Empty,
                Version = new Version(1, 0, 0, 0),
            };
            Application.Run(new HostForm(controller));
        }
    }

    internal sealed class HostForm : Form
    {
        private readonly UpdateController controller;
        private readonly PropertyGrid grid;

        public HostForm(UpdateController controller)
        {
            this.controller = controller;
            Text = "LannoRex.Api WinForms host";
            ClientSize = new Size(900, 560);

            // All three status displays are bound to the same controller. The display and the
            // details are stacked at y = 8 and y = 44 in the left column, leaving the right side
            // to the grid.
            var display = new UpdateDisplay { UpdateController = controller, Location = new Point(8, 8), ApplicationName = "Host" };
            var details = new UpdateDetailsDisplay { UpdateController = controller, Location = new Point(8, 44), ShowCloseButton = true };
            // The tray display is left out of Controls, so the form's Disposed handler disposes it
            // explicitly.
            var tray = new UpdateNotifyIconDisplay { UpdateController = controller, HideWhenUpToDate = false };
            var log = new Label { Location = new Point(8, 524), AutoSize = true };
            // Each handler only writes its source into the bottom label, so the label shows the
            // last event seen.
            display.UpdateReady += (s, e) => log.Text = "UpdateDisplay: UpdateReady";
            details.UpdateReady += (s, e) => log.Text = "UpdateDetailsDisplay: UpdateReady";
            details.CloseRequested += (s, e) => log.Text = "UpdateDetailsDisplay: CloseRequested";
            tray.UpdateReady += (s, e) => log.Text = "UpdateNotifyIconDisplay: UpdateReady";
            Disposed += (s, e) => tray.Dispose();

            // The grid starts on the controller; the last button switches it between the
            // controller and the UpdateDisplay.
            grid = new PropertyGrid { SelectedObject = controller, Location = new Point(480, 8), Size = new Size(412, 500) };
            Controls.AddRange(new Control[] { display, details, grid, log });
            AddButton("Check dialog", 0, () => log.Text = "ShowCheckForUpdateDialog: " + controller.ShowCheckForUpdateDialog(this));
            // The download dialog is opened only once a check has set CurrentUpdate; otherwise the
            // label says that no update was found.
            AddButton("Download dialog", 1, () => log.Text = controller.CurrentUpdate == null ? "Download dialog: no update was found"
                : "ShowDownloadUpdateDialog: " + controller.ShowDownloadUpdateDialog(this));
            AddButton("Update", 2, () => controller.UpdateInteractive(this));
            AddButton("Details popup", 3, display.ShowDetailsPopup);
            AddButton("Tray popup", 4, tray.ShowDetailsPopup);
            // The cast to object gives the conditional a common type. Anything other than the
            // controller being selected switches the grid back to the controller.
            AddButton("Grid: controller/display", 5, () => grid.SelectedObject = grid.SelectedObject == controller ? (object)display : controller);
        }

        private void AddButton(string text, int index, Action action)
        {
            // Buttons are laid out three per row. For index 4, the column is 4 % 3 = 1 and the row
            // is 4 / 3 = 1, so the button sits at x = 8 + 154 = 162, y = 440 + 34 = 474.
            var button = new Button { Text = text, Location = new Point(8 + index % 3 * 154, 440 + index / 3 * 34), Size = new Size(148, 28) };
            button.Click += (s, e) =>
            {
                // An exception from the action is shown in a message box owned by the form and
                // titled with its caption, instead of escaping the Click handler.
                try { action(); }
                catch (Exception ex) { MessageBox.Show(this, ex.Message, Text); }
            };
            Controls.Add(button);
        }
    }
}
