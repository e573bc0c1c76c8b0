/*
 * Hides the camera-picture button and the print-preview, print-ticket and ticket controls on the
 * main window held in the WindowStore, and disables the button. Nothing changes until a main
 * window has been stored. Failures are logged through the command's own service client.
 */
using System;
using System.Windows;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    class DisableCameraButtonCommand : CommandBase
    {
        private WindowStore _winStore;
       
        public DisableCameraButtonCommand(WindowStore winStore)
        {
            _winStore = winStore;
            // This client is used only for error logging in Execute.
            cli = new VELTEFENDataServiceClient();
        }
         
        public override void Execute(object parameter)
        {
            try
            {
                // LoginCommand stores the main window after a valid login; while it is null,
                // Execute changes nothing.
                if (_winStore.MainWindow != null)
                {
                    _winStore.MainWindow.btnCameraPictures.IsEnabled = false;
                    _winStore.MainWindow.btnCameraPictures.Visibility = Visibility.Collapsed;
                    _winStore.MainWindow.CheckBoxPrintPreview.Visibility = Visibility.Collapsed;
                    _winStore.MainWindow.CheckBoxPrintTicket.Visibility = Visibility.Collapsed;
                    _winStore.MainWindow.TicketBox.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                cli.WriteErrorLog(ex.Message, "Failed to disable camera button.");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }
    }
}
