/*
 * Switches screens by building a new view model from the supplied factory and assigning it to
 * NavigationStore.CurrentViewModel, with a wait cursor shown while the factory runs. The factory
 * is invoked on every Execute, so each call gets whatever the factory returns at that moment.
 */
using System;
using System.Windows;
using System.Windows.Input;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    public class NavigateCommand : CommandBase
    {
        private readonly NavigationStore _navigationStore;
        private readonly Func<ViewModelBase> _createViewModel;

        public NavigateCommand(NavigationStore navigationStore, Func<ViewModelBase> createViewModel)
        {
            _navigationStore = navigationStore;
            _createViewModel = createViewModel;
            cli = new VELTEFENDataServiceClient();
        }

        public override void Execute(object parameter)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                // The store's setter saves the old view model as PreviousViewModel and raises
                // CurrentViewModelChanged.
                _navigationStore.CurrentViewModel = _createViewModel.Invoke();
                Mouse.OverrideCursor = null;
            } catch (Exception ex)
            {
                cli.WriteErrorLog(ex.Message, "Failed to change (navigate) to a different Viewmodel.");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
