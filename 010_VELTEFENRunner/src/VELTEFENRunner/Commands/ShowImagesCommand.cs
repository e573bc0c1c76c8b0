/*
 * Shows a ticket's images in one topmost, centered viewer window that is kept across executions.
 * The current view model picks the source: the weigh screen passes its ticket ID, its weigh info
 * and true, while the tickets list passes the selected row's ticket oid, false and no weigh info.
 * Any other view does nothing.
 */
using VELTEFENRunner.Stores;
using System;
using System.Diagnostics;
using System.Windows;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    public class ShowImagesCommand : CommandBase
    {
        private NavigationStore NavStore;
        /// <summary>
        /// Held between executions so repeated use doesn't stack windows, and dropped only after it
        /// reports closed.
        /// </summary>
        private ImageViewerWindow _imageWindow;
        
        public override void Execute(object parameter)
        {
            try
            {
                // Exact type match, so a subclass of either view model would take neither branch.
                if (NavStore.CurrentViewModel.GetType() == typeof(WeighScreenViewModel))
                {
                    // A closed WPF window can't be shown again, so a fresh one is built.
                    if (_imageWindow != null && _imageWindow.IsClosed == true)
                        _imageWindow = null;
                    // An open viewer is reused and loaded again with the current ticket's images.
                    if (_imageWindow == null)
                    {
                        _imageWindow = new ImageViewerWindow();
                        _imageWindow.Topmost = true;
                        _imageWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                    }
                    wcfDataService.WeighInfo weighInfo = ((NavStore.CurrentViewModel as WeighScreenViewModel)).weighInfo;
                    (_imageWindow.DataContext as ImageViewerViewModel).getData((NavStore.CurrentViewModel as WeighScreenViewModel).cli, (NavStore.CurrentViewModel as WeighScreenViewModel).TicketID, true, weighInfo);
                    _imageWindow.Show();
                }
                else if (NavStore.CurrentViewModel.GetType() == typeof(TicketsViewModel))
                {
                    if (_imageWindow != null && _imageWindow.IsClosed == true)
                        _imageWindow = null;
                    // The load below reads SelectedItem, so with no row selected it throws and the
                    // catch reports it.
                    if (_imageWindow == null)
                    {
                        _imageWindow = new ImageViewerWindow();
                        _imageWindow.Topmost = true;
                        _imageWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                    }
                    (_imageWindow.DataContext as ImageViewerViewModel).getData((NavStore.CurrentViewModel as TicketsViewModel).cli, (NavStore.CurrentViewModel as TicketsViewModel).SelectedItem.TicketOid, false, null);
                    _imageWindow.Show();
                }
            }
            catch (Exception e)
            {
                // The client logs the error on the service side before the operator sees the
                // message box.
                cli.WriteErrorLog(e.Message, "Failed to show images");
                Debug.WriteLine(e.Message);
                MessageBox.Show(e.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public ShowImagesCommand(NavigationStore navStore, VELTEFENDataServiceClient client)
        {
            NavStore = navStore;
            this.cli = client;
        }
    }
}
