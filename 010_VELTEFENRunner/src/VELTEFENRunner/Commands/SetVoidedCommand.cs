/*
 * Voids a weighing that is not inbound. It raises IsVoided, sends the weigh info while the flag is
 * raised, disables the camera button, resets stopWeigh and then lowers IsVoided. When the view
 * model is inbound, Execute changes nothing.
 */
using System;
using System.Windows;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    class SetVoidedCommand : CommandBase
    {
        private WeighScreenViewModel _weighScreenViewModel;
        private WindowStore _windowStore;

        public SetVoidedCommand(WeighScreenViewModel WSViewModel, WindowStore windowStore)
        {
            _weighScreenViewModel = WSViewModel;
            _windowStore = windowStore;
        }

        public override void Execute(object parameter)
        {
            try
            {
                if (!_weighScreenViewModel.IsInbound)
                {
                    // IsVoided is set only for the duration of the send. If the send throws, it
                    // is cleared again in the catch block.
                    _weighScreenViewModel.IsVoided = true;
                    _weighScreenViewModel.sendWeighInfo();
                    // MainWindow is read without a null check, so a main window must be stored in
                    // the WindowStore. If it is null, the exception reaches the catch block, which
                    // also lowers IsVoided.
                    _windowStore.MainWindow.btnCameraPictures.IsEnabled = false;
                    _weighScreenViewModel.stopWeigh = false;
                    _weighScreenViewModel.IsVoided = false;
                }
            }
            catch(Exception ex)
            {
                _weighScreenViewModel.IsVoided = false;
                _weighScreenViewModel.cli.WriteErrorLog(ex.Message, "Set Voided Command Failed");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            
        }
    }
}
