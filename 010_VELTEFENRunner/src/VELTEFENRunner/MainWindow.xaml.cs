/*
 * Main application window that disables the camera pictures button at startup, unchecks the menu
 * toggle whenever its mouse-up handler fires, and shuts down the whole process once the window has
 * closed.
 */
using System;
using wcfDataService;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.ServiceModel;
using VELTEFENRunner.ViewModels;
using VELTEFENRunner.Views;
using Microsoft.Win32;
using System.Net.Sockets;
using System.Web;
using System.Reflection.Metadata;
using NORLANIA.VELTEFEN.ScaleControl;
using LannoRex.Api;
using System.Net.Http;
using System.Text.Json;

namespace VELTEFENRunner
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
            btnCameraPictures.IsEnabled = false;
        }

        void UIElement_OnPreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MenuToggleButton.IsChecked = false;
        }
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            // Exit(0) ends the process with code 0 right after the base close logic runs, so any
            // other open windows or foreground threads cannot keep the application running.
            Environment.Exit(0);
        }
    }
}
