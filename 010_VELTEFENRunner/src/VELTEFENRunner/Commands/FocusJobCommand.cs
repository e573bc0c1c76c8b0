/*
 * Moves keyboard focus to the job-number input by setting the view model's JobNumFocus flag to
 * true and then straight back to false. The view model and its client are taken from the object
 * passed to the constructor, which must be a WeighScreenViewModel.
 */
using System;
using System.Windows;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Commands
{
    class FocusJobCommand : CommandBase
    {
        WeighScreenViewModel weighScreenViewModel;
        public FocusJobCommand(object sender)
        {
            weighScreenViewModel = sender as WeighScreenViewModel;
            cli = weighScreenViewModel.cli;
        }

        public override void Execute(object parameter)
        {
            try
            {
                // Resetting to false at once keeps the flag false between calls, so each Execute
                // sets it to true again.
                weighScreenViewModel.JobNumFocus = true;
                weighScreenViewModel.JobNumFocus = false;
            }
            catch (Exception ex)
            {
                cli.WriteErrorLog(ex.Message, "Failed to set scale focus");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
