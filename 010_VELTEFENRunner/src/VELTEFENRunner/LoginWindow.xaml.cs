using System.Windows;
using System.Windows.Controls;

namespace VELTEFENRunner
{
    /// <summary>
    /// Interaction logic for LoginWindow.xaml
    /// </summary>
    public partial class LoginWindow : Window
    {
        public LoginWindow()
        {
            // imgLogo and tbError stay null until this call loads the XAML markup.
            InitializeComponent();
        }
    }
}
