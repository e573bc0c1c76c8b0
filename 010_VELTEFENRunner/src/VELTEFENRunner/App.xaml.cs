/*
 * Starts the application by creating one navigation, window and user store per App and handing all
 * three to the login view model, so the login screen shares that state. An update request runs
 * before the login window is built.
 */
namespace VELTEFENRunner
{
	using VELTEFENRunner.Stores;
	using VELTEFENRunner.ViewModels;
	using System.Windows;

	/// <summary>
	/// Interaction logic for App.xaml
	/// </summary>
	public partial class App : Application
	{
		private NavigationStore _navigationStore;
		private WindowStore _windowStore;
		private UserStore _userStore;

		public App() {
			_navigationStore = new NavigationStore();
			_windowStore = new WindowStore();
			_userStore = new UserStore();
		}

		protected override void OnStartup(StartupEventArgs e) {
			Updates.Update.RequestUpdates();
			_windowStore.CurrentWindow = CreateLoginWindow();
			base.OnStartup(e);
		}

		private LoginWindow CreateLoginWindow() {
			LoginWindow loginWindow = new LoginWindow();
			loginWindow.DataContext = new LoginViewModel(_windowStore, _navigationStore, _userStore);
			// The login window is stored in its own field as well as being set as the current
			// window in OnStartup.
			_windowStore.loginWindow = loginWindow;
			return loginWindow;
		}
	}
}
