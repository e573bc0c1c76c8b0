/*
 * Leaves only the camera-picture button visible on the main window, and disabled. The
 * print-preview, print-ticket and ticket controls are collapsed. The client passed in is used only
 * to log failures, and nothing happens while no main window is stored.
 */
using System;
using System.Windows;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    public class LeaveOnlyCameraButtonCommand : CommandBase
    {
        private WindowStore _winStore;
        

        public LeaveOnlyCameraButtonCommand(WindowStore winStore, VELTEFENDataServiceClient client)
        {
            _winStore = winStore;
            cli = client;

        }

        public override void Execute(object parameter)
        {
            try
            {
                if (_winStore.MainWindow != null)
                {
                    // DisableCameraButtonCommand collapses the button, but here it stays Visible
                    // with IsEnabled cleared, so it still takes its place in the layout but cannot
                    // be clicked.
                    _winStore.MainWindow.btnCameraPictures.IsEnabled = false;
                    _winStore.MainWindow.btnCameraPictures.Visibility = Visibility.Visible;
                    _winStore.MainWindow.CheckBoxPrintPreview.Visibility = Visibility.Collapsed;
                    _winStore.MainWindow.CheckBoxPrintTicket.Visibility = Visibility.Collapsed;
                    _winStore.MainWindow.TicketBox.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                cli.WriteErrorLog(ex.Message, "Failed to leave only camera button visible");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

    }
}
