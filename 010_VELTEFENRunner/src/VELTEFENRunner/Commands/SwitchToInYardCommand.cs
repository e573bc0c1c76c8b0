/*
 * Sets the navigation store's current view model to its in-yard tickets view model, showing a wait
 * cursor during the switch and restoring default cursor behavior afterwards.
 */
using VELTEFENRunner.Stores;
using System.Windows.Input;

namespace VELTEFENRunner.Commands
{
    public class SwitchToInYardCommand : CommandBase
    {
        private NavigationStore _navigationStore;
        public override void Execute(object parameter)
        {
            Mouse.OverrideCursor = Cursors.Wait;
            _navigationStore.CurrentViewModel = _navigationStore.InYardTicketsViewModel;
            Mouse.OverrideCursor = null;
        }

        public SwitchToInYardCommand(NavigationStore navStore)
        {
            _navigationStore = navStore;
        }
    }
}
