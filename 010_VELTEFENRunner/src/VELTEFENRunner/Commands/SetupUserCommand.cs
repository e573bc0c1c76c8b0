/*
 * Applies the logged-in user's permissions to the weigh screen. It decides which custom weights
 * (gross, tare, net, total) may be set and whether the custom weight area is shown. Admins may set
 * gross, tare, net and total and always see the area. Other users get gross, tare and net from
 * their own permission flags and never total. Tons is switched off for everyone.
 */
using System;
using System.Windows;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    class SetupUserCommand : CommandBase
    {
        private UserStore userStore;
        private WeighScreenViewModel weighScreenViewModel;

        public SetupUserCommand(UserStore usrStore, WeighScreenViewModel wsVM)
        {
            this.weighScreenViewModel = wsVM;
            this.userStore = usrStore;
        }

        public override void Execute(object parameter)
        {
            try
            {
                // StoredUser must already be set; LoginCommand does this on a valid login. If it
                // is null, the access throws and the catch block logs and shows the error.
                if (userStore.StoredUser.userPermissions.isAdmin)
                {
                    weighScreenViewModel.GrossAllowed = true;
                    weighScreenViewModel.TareAllowed = true;
                    weighScreenViewModel.NetAllowed = true;
                    weighScreenViewModel.TonsAllowed = false;
                    weighScreenViewModel.TotalAllowed = true;
                    weighScreenViewModel.IsCustomWeightVisible = true;
                }
                else
                {
                    weighScreenViewModel.GrossAllowed = userStore.StoredUser.userPermissions.CanSetGross;
                    weighScreenViewModel.TareAllowed = userStore.StoredUser.userPermissions.CanSetTare;
                    weighScreenViewModel.NetAllowed = userStore.StoredUser.userPermissions.CanSetNet;
                    weighScreenViewModel.TonsAllowed = false;
                    weighScreenViewModel.TotalAllowed = false;
                    // For non-admins, visibility is decided from GrossEnabled, TareEnabled,
                    // NetEnabled and TotalEnabled, which are separate from the Allowed values set
                    // above. The area shows if any one of them is true and is hidden otherwise.
                    if (weighScreenViewModel.GrossEnabled || weighScreenViewModel.TareEnabled || weighScreenViewModel.NetEnabled || weighScreenViewModel.TotalEnabled)
                    {
                        weighScreenViewModel.IsCustomWeightVisible = true;
                    }
                    else
                    {
                        weighScreenViewModel.IsCustomWeightVisible = false;
                    }

                }
            }
            catch(Exception ex)
            {
                weighScreenViewModel.cli.WriteErrorLog(ex.Message, "User permission setup on weighscreen failed");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
