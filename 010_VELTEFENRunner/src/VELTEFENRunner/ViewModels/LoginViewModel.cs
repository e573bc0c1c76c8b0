using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using VELTEFENRunner.Commands;
using VELTEFENRunner.Models;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    /// <summary>
    /// State of the login window. The typed ID and chosen location live in the LoginInfoModel
    /// that LoginCommand reads.
    /// </summary>
    public class LoginViewModel : ViewModelBase
    {
        private readonly LoginInfoModel _loginInfoModel = new LoginInfoModel();
        private string _message;

        public ICommand LoginCommand { get; }

        public LoginViewModel(WindowStore windowStore, NavigationStore navigationStore, UserStore userStore)
        {
            LoginCommand = new LoginCommand(windowStore, navigationStore, userStore, _loginInfoModel, this);
        }

        public string LoginID
        {
            get { return _loginInfoModel.LoginID; }
            set { _loginInfoModel.LoginID = value; OnPropertyChanged(); }
        }

        public List<Location> Locations
        {
            get { return _loginInfoModel.Locations; }
            set { _loginInfoModel.Locations = value; OnPropertyChanged(); }
        }

        public Location SelectedLocation
        {
            get { return _loginInfoModel.SelectedLocation; }
            set { _loginInfoModel.SelectedLocation = value; OnPropertyChanged(); }
        }

        /// <summary>
        /// The line shown to the user under the login box.
        /// </summary>
        public string Message
        {
            get { return _message; }
            private set { _message = value; OnPropertyChanged(); }
        }

        public void AlertUser(string message)
        {
            Message = message;
        }

        /// <summary>
        /// Selects, in the freshly loaded list, the location chosen before (same CompanyOid), or the
        /// first one.
        /// </summary>
        public void selLocation()
        {
            Location previous = SelectedLocation;
            SelectedLocation = Locations?.FirstOrDefault(l => previous != null && l.CompanyOid == previous.CompanyOid)
                ?? Locations?.FirstOrDefault();
        }
    }
}
