/*
 * Drives the login window. Half a second after construction, a timer loads the list of locations
 * into the login view model. Execute validates the entered login ID for the selected location
 * through the data service. On success it stores the user and location in the UserStore, builds a
 * main window whose MainWindowViewModel shares the navigation, window and user stores, and makes
 * it both the current and the main window. An invalid user sees the service's message through
 * AlertUser.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using VELTEFENRunner.Models;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    class LoginCommand : CommandBase
    {
        /// <summary>
        /// This field hides the inherited cli field. The instance created in the constructor is the
        /// one both the timer callback and Execute use.
        /// </summary>
        private VELTEFENDataServiceClient cli;
        private LoginInfoModel _LoginInfoModel;
        private LoginInfo LoginInfo;
        private WindowStore _windowStore;
        private NavigationStore _navigationStore;
        private UserStore _userStore;
        private LoginViewModel _loginViewModel;
        private System.Threading.Timer viewTimer;

        public LoginCommand(WindowStore _winStore, NavigationStore _navStore, UserStore _usrStore, LoginInfoModel _logInfo, LoginViewModel loginViewModel)
        {

            cli = new VELTEFENDataServiceClient();
            _windowStore = _winStore;
            _navigationStore = _navStore;
            _LoginInfoModel = _logInfo;
            _userStore = _usrStore;
            _loginViewModel = loginViewModel;
            // Due time and period are both 500 ms, but the callback stops the timer as its first
            // step, so the location load runs on the first tick.
            viewTimer = new System.Threading.Timer(viewTimerElapsed, "Startup", 500, 500);
        }

        #region Timers
        private void viewTimerElapsed(Object? state)
        {
            viewTimer.Change(Timeout.Infinite, Timeout.Infinite);
            if (state == null) return;
            if (state.ToString() == "Startup")
            {
                try
                {
                    _loginViewModel.Locations = cli.GetLocations();
                    _loginViewModel.selLocation();
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Critical Error: " + ex.Message, "Critical Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    // If loading locations fails, the process ends with exit code 1 once the
                    // message box is closed.
                    Environment.Exit(1);
                }
            }
        }

        #endregion

        public override void Execute(object parameter)
        {
            try
            {

                _loginViewModel.AlertUser("Gathering Data...");
                LoginInfo = cli.ValidateUser(_LoginInfoModel.SelectedLocation, _LoginInfoModel.LoginID);
                if (LoginInfo.isValidUser)
                {
                    cli.WriteInfoLog("User logged in.", "Login ID: " + LoginInfo._LoginID);
                    _loginViewModel.AlertUser("Gathering Data...");
                    Mouse.OverrideCursor = Cursors.Wait;
                    _userStore.StoredUser = LoginInfo.user;
                    _userStore.StoredLocation = _LoginInfoModel.SelectedLocation;
                    cli.WriteInfoLog("Creating Main Window", "");
                    MainWindow window = CreateMainWindow(_navigationStore);
                    // Assigning CurrentWindow closes the window stored there before (if any),
                    // centres and shows the new one, and raises CurrentWindowChanged.
                    _windowStore.CurrentWindow = window;
                    _windowStore.MainWindow = window;
                    Mouse.OverrideCursor = null;
                }
                else
                {
                    _loginViewModel.AlertUser(LoginInfo.Message);
                }

            }
            catch (Exception ex)
            {
                cli.WriteErrorLog(ex.Message, "Failed to login");
                System.Diagnostics.Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        #region Windows
        private MainWindow CreateMainWindow(NavigationStore _navStore)
        {
            return new MainWindow()
            {
                DataContext = new MainWindowViewModel(_navStore, _windowStore, _userStore)
            };
        }
        #endregion
    }
}
