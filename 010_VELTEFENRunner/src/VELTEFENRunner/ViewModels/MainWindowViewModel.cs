using System.Collections.Generic;
using System.Windows.Input;
using VELTEFENRunner.Commands;
using VELTEFENRunner.Models;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    /// <summary>
    /// The main window: its menu of pages, the page shown (NavigationStore.CurrentViewModel) and
    /// the camera button, whose state follows the page shown.
    /// </summary>
    public class MainWindowViewModel : ViewModelBase
    {
        private readonly NavigationStore _navigationStore;
        private readonly UserStore _userStore;
        private readonly VELTEFENDataServiceClient cli;

        public List<NavigateToPageModel> Pages { get; }
        public ViewModelBase CurrentViewModel => _navigationStore.CurrentViewModel;
        public string Title => "VELTEFENRunner - " + _userStore.StoredUser?.Name + " @ " + _userStore.StoredLocation?.name;

        public ICommand ShowImagesCommand { get; }
        public ICommand EnableCameraButtonCommand { get; }
        public ICommand DisableCameraButtonCommand { get; }
        public ICommand LeaveOnlyCameraButtonCommand { get; }

        public MainWindowViewModel(NavigationStore navigationStore, WindowStore windowStore, UserStore userStore)
        {
            _navigationStore = navigationStore;
            _userStore = userStore;
            cli = new VELTEFENDataServiceClient();
            // The weigh screen and the in-yard list are kept in the store, so going back to them
            // finds the same screen; the other pages are built anew on each visit.
            navigationStore.WeighScreenViewModel = new WeighScreenViewModel(navigationStore, windowStore, userStore);
            navigationStore.InYardTicketsViewModel = new TicketsViewModel(navigationStore, windowStore, userStore, true);
            Pages = new List<NavigateToPageModel>
            {
                new NavigateToPageModel(navigationStore, () => navigationStore.WeighScreenViewModel, "Weigh Screen"),
                new NavigateToPageModel(navigationStore, () => new TicketsViewModel(navigationStore, windowStore, userStore, false), "Tickets"),
                new NavigateToPageModel(navigationStore, () => navigationStore.InYardTicketsViewModel, "In Yard"),
            };
            // Only an administrator edits the other users' permissions.
            if (userStore.StoredUser?.userPermissions?.isAdmin == true)
                Pages.Add(new NavigateToPageModel(navigationStore, () => new PermissionsViewModel(userStore), "Permissions"));

            ShowImagesCommand = new ShowImagesCommand(navigationStore, cli);
            EnableCameraButtonCommand = new EnableCameraButtonCommand(navigationStore.WeighScreenViewModel, windowStore);
            DisableCameraButtonCommand = new DisableCameraButtonCommand(windowStore);
            LeaveOnlyCameraButtonCommand = new LeaveOnlyCameraButtonCommand(windowStore, cli);

            navigationStore.CurrentViewModelChanged += OnCurrentViewModelChanged;
            navigationStore.CurrentViewModel = navigationStore.WeighScreenViewModel;
        }

        /// <summary>
        /// The weigh screen shows the camera and print controls, a tickets list only the camera
        /// button (for the selected ticket's images), any other page none.
        /// </summary>
        private void OnCurrentViewModelChanged()
        {
            OnPropertyChanged(nameof(CurrentViewModel));
            if (CurrentViewModel is WeighScreenViewModel)
                EnableCameraButtonCommand.Execute(null);
            else if (CurrentViewModel is TicketsViewModel)
                LeaveOnlyCameraButtonCommand.Execute(null);
            else
                DisableCameraButtonCommand.Execute(null);
        }
    }
}
