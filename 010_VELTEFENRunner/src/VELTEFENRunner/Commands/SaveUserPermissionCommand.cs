/*
 * Saves a user's permissions. It first runs the supplied action, then sends the permissions view
 * model's SentUser to SetUserPermissions. If the result is flagged as an error, the service's
 * message is shown.
 */
using System;
using System.Windows;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    class SaveUserPermissionCommand : CommandBase
    {
        /// <summary>
        /// This command keeps the client passed in as _cli; the inherited cli field stays unset.
        /// </summary>
        private VELTEFENDataServiceClient _cli;
        private PermissionsViewModel _permissionsViewModel;
        private RequestResult result;
        private Action action;
        public SaveUserPermissionCommand(VELTEFENDataServiceClient cli, PermissionsViewModel pVM, Action action)
        {
            _cli = cli;
            _permissionsViewModel = pVM;
            this.action = action;
        }

        public override void Execute(object parameter)
        {
            try
            {
                // The action runs before the save, so any change it makes to SentUser is what gets
                // sent.
                action();
                result = _cli.SetUserPermissions(_permissionsViewModel.SentUser);
                if (result.isError) MessageBox.Show(result.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                
           }
           catch(Exception ex)
            {
                _cli.WriteErrorLog(ex.Message, "Failed to save user permssions.");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        
    }
}
