using System.Windows;
using System.Windows.Controls;

namespace VELTEFENRunner.Views
{
    /// <summary>
    /// Interaction logic for PermissionsView.xaml
    /// </summary>
    public partial class PermissionsView : UserControl
    {
        public PermissionsView()
        {
            // UserList and the permission check boxes are null until this call returns.
            InitializeComponent();
        }
    }
}
