/*
 * Resets the weigh screen when a weighing is cancelled. It clears the shared view model's fields,
 * disables its image button and resets its stopWeigh flag. Any exception goes to a log entry,
 * debug output and a message box.
 */
using System;
using System.Windows;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Commands
{
    class CancelWeighScreenCommand : CommandBase
    {
        private WeighScreenViewModel _weighScreenViewModel;

        public CancelWeighScreenCommand(WeighScreenViewModel WSViewModel)
        {
            _weighScreenViewModel = WSViewModel;
        }

        public override void Execute(object parameter)
        {
            try
            {
                _weighScreenViewModel.clearAllFields();

                _weighScreenViewModel.ImageBtnEnabled = false;
                _weighScreenViewModel.stopWeigh = false;
            }
            catch (Exception ex)
            {
                // Logging goes through the view model's client because this command never sets the
                // inherited cli field.
                _weighScreenViewModel.cli.WriteErrorLog(ex.Message, "Failed to Cancel");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
