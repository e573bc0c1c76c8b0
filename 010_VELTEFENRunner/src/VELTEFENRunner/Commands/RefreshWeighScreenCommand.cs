/*
 * Calls the weigh screen view model's Refresh under a wait cursor. Failures are reported through
 * that view model's client with a log entry, debug output and a message box.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Input;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Commands
{
    public class RefreshWeighScreenCommand : CommandBase
    {
        private WeighScreenViewModel weighScreenViewModel;

        public RefreshWeighScreenCommand(WeighScreenViewModel wsVM)
        {
            // No client is created here, so error logging depends on the view model's cli.
            weighScreenViewModel = wsVM;
        }

        public override void Execute(object parameter)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                weighScreenViewModel.Refresh();
                Mouse.OverrideCursor = null;
            }
            catch(Exception ex)
            {
                weighScreenViewModel.cli.WriteErrorLog(ex.Message, "Failed to refresh the weigh screen.");
                Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            
        }
    }
}
