/*
 * Tracks the application's windows. Assigning CurrentWindow closes the previous one, centres and
 * shows the new one, and raises CurrentWindowChanged. MainWindow and loginWindow are plain
 * references that commands use to reach controls.
 */
using System;
using System.Windows;

namespace VELTEFENRunner.Stores
{
    public class WindowStore
    {
        private Window _windowBase;
        /// <summary>
        /// Setting CurrentWindow does not change this field; LoginCommand assigns both separately.
        /// </summary>
        private MainWindow _mainWindow;
        private LoginWindow _loginWindow;
        

        public Window CurrentWindow
        {
            get
            {
                return _windowBase;
            }
            set
            {
                if (_windowBase != null) _windowBase.Close();
                _windowBase = value;
                // Every window assigned here is centred on screen before it is shown.
                _windowBase.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                _windowBase.Show();
                OnCurrentWindowChanged();
            }
        }
        public MainWindow MainWindow
        {
            get
            {
                return _mainWindow;
            }
            set
            {
                _mainWindow = value;
            }
        }

        public LoginWindow loginWindow
        {
            get { return _loginWindow; }
            set { _loginWindow = value; }
        }

 
        public event Action CurrentWindowChanged;

        private void OnCurrentWindowChanged()
        {
            CurrentWindowChanged?.Invoke();
        }

    }
}
