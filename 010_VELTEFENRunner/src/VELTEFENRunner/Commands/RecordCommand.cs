/*
 * Sends the current weighing through the view model's sendWeighInfo, but only when a hauler, a
 * truck and a scale are all selected. Afterwards it disables the image button and resets
 * stopWeigh. Errors are logged through the view model's client.
 */
using System;
using System.Diagnostics;
using System.Windows;
using wcfDataService;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Commands
{
    public class RecordCommand : CommandBase
    {
        private WeighScreenViewModel _weighScreenViewModel;
        private WindowStore _windowStore;

        public RecordCommand(WeighScreenViewModel WSViewModel, WindowStore windowStore)
        {
            _weighScreenViewModel = WSViewModel;
            _windowStore = windowStore;
        }

        public override void Execute(object parameter)
        {
            try
            {
                // If any of the three selections is null, the command does nothing: no message and
                // no log entry.
                if(_weighScreenViewModel.SelectedHauler != null)
                {
                    if(_weighScreenViewModel.SelectedTruck != null)
                    {
                        if(_weighScreenViewModel.SelectedScale != null)
                        {
                            _weighScreenViewModel.sendWeighInfo();
                            // The two flags are reset only after sendWeighInfo returns. If it
                            // throws, they keep their earlier values and the catch block reports
                            // the error.
                            _weighScreenViewModel.ImageBtnEnabled = false;
                            _weighScreenViewModel.stopWeigh = false;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                _weighScreenViewModel.cli.WriteErrorLog(ex.Message, "Failed to Record, send weight either in or out");
                Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
           
        }
    }
}
