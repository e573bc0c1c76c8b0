/*
 * Makes the camera button and the print and ticket controls visible again on the stored main
 * window, then clears the weigh screen fields. The button's final enabled state comes from the
 * view model's ImageBtnEnabled. Failures are logged through the view model's client.
 */
using System;
using System.Windows;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    class EnableCameraButtonCommand : CommandBase
    {
        private WindowStore _winStore;
        private WeighScreenViewModel _weighScreenViewModel;

        public EnableCameraButtonCommand(WeighScreenViewModel wsVM, WindowStore winStore)
        {
            _winStore = winStore;
            _weighScreenViewModel = wsVM;
            cli = wsVM.cli;

        }

        public override void Execute(object parameter)
        {
            try
            {
                if (_winStore.MainWindow != null)
                {
                    // The line that copies ImageBtnEnabled below overrides this. For example,
                    // after CancelWeighScreenCommand has set that flag to false, the button ends
                    // up visible but disabled.
                    _winStore.MainWindow.btnCameraPictures.IsEnabled = true;
                    _winStore.MainWindow.btnCameraPictures.Visibility = Visibility.Visible;
                    _winStore.MainWindow.CheckBoxPrintPreview.Visibility = Visibility.Visible;
                    _winStore.MainWindow.CheckBoxPrintTicket.Visibility = Visibility.Visible;
                    _winStore.MainWindow.TicketBox.Visibility = Visibility.Visible;
                    _winStore.MainWindow.btnCameraPictures.IsEnabled = _weighScreenViewModel.ImageBtnEnabled;
                    // Clearing runs after the button state has been copied, so nothing
                    // clearAllFields does to the view model changes the enabled state set above.
                    _weighScreenViewModel.clearAllFields();
                }
            }
            catch (Exception ex)
            {
                cli.WriteErrorLog(ex.Message, "Failed to enable camera button");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
