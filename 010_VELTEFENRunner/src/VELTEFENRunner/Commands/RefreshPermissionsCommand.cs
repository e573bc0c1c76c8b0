/*
 * Runs a supplied action under a wait cursor. Any exception from the action is logged through a
 * client the command creates for itself.
 */
using System;
using System.Windows;
using System.Windows.Input;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    public class RefreshPermissionsCommand : CommandBase
    {

        private Action action;

        public RefreshPermissionsCommand(Action action)
        {
            // The action decides what the refresh does; this command adds only the cursor change
            // and the error handling.
            this.action = action;
            cli = new VELTEFENDataServiceClient();
        }

        public override void Execute(object parameter)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                action();
                Mouse.OverrideCursor = null;
            }
            catch (Exception ex)
            {
                cli.WriteErrorLog(ex.Message, "Failed to refresh permissions");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
