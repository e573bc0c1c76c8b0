/*
 * Moves keyboard focus to the product input by setting the view model's ProductFocus flag to true
 * and then straight back to false. The view model and its client come from the constructor
 * argument, which must be a WeighScreenViewModel.
 */
using System;
using System.Windows;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Commands
{
    class FocusProductCommand : CommandBase
    {
        WeighScreenViewModel weighScreenViewModel;
        public FocusProductCommand(object sender)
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
                weighScreenViewModel.ProductFocus = true;
                weighScreenViewModel.ProductFocus = false;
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
