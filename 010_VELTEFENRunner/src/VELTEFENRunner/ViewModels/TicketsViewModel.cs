using System;
using System.Collections.Generic;
using System.Windows.Input;
using VELTEFENRunner.Commands;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    /// <summary>
    /// The tickets of the user's location: those dated from StartDate to the end of EndDate, or on
    /// the in-yard page those still in the yard. Read again each time the page is shown
    /// (NavigationStore calls resetData).
    /// </summary>
    public class TicketsViewModel : ViewModelBase
    {
        public VELTEFENDataServiceClient cli;
        private readonly WindowStore _windowStore;
        private readonly UserStore _userStore;
        private List<Ticket> _tickets;
        private Ticket _selectedItem;
        private DateTime _startDate = DateTime.Today;
        private DateTime _endDate = DateTime.Today;

        public bool InYard { get; }
        public ICommand SwitchToInYardCommand { get; }

        public TicketsViewModel(NavigationStore navigationStore, WindowStore windowStore, UserStore userStore, bool inYard)
        {
            _windowStore = windowStore;
            _userStore = userStore;
            InYard = inYard;
            cli = new VELTEFENDataServiceClient();
            SwitchToInYardCommand = new SwitchToInYardCommand(navigationStore);
        }

        public List<Ticket> Tickets { get => _tickets; private set { _tickets = value; OnPropertyChanged(); } }

        /// <summary>
        /// The camera button shows the selected ticket's pictures: it is open while one is selected.
        /// </summary>
        public Ticket SelectedItem
        {
            get => _selectedItem;
            set { _selectedItem = value; OnPropertyChanged(); if (_windowStore != null) SetCameraButton(value != null); }
        }

        private void SetCameraButton(bool enabled)
        {
            if (_windowStore.MainWindow != null) _windowStore.MainWindow.btnCameraPictures.IsEnabled = enabled;
        }

        public DateTime StartDate { get => _startDate; set { _startDate = value; OnPropertyChanged(); resetData(); } }
        public DateTime EndDate { get => _endDate; set { _endDate = value; OnPropertyChanged(); resetData(); } }

        public void resetData()
        {
            SelectedItem = null;
            Tickets = InYard ? cli.GetInYardTickets(_userStore.StoredLocation)
                : cli.GetAllTickets(_userStore.StoredLocation, StartDate.Date, EndDate.Date.AddDays(1));
        }
    }
}
