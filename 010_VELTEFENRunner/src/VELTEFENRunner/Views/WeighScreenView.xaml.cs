/*
 * Code-behind for the weigh screen: once loaded, it runs the view model's user setup command and
 * moves keyboard focus to the scale, job or product box when the view model sets the matching
 * focus flag to true.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using VELTEFENRunner.ViewModels;

namespace VELTEFENRunner.Views
{
    /// <summary>
    /// Interaction logic for WeighScreenView.xaml
    /// </summary>
    public partial class WeighScreenView : UserControl
    {
        public WeighScreenView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Sets the weight fields from the user's permissions, and follows the view model's focus
        /// requests.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Nothing is set up or subscribed while the DataContext is not a WeighScreenViewModel.
            if (!(DataContext is WeighScreenViewModel vm)) return;
            vm.SetupUserCommand.Execute(null);
            // Removing before adding keeps a single subscription when Loaded fires more than once,
            // as WPF does each time the control re-enters the visual tree, so a focus request is
            // not handled twice.
            vm.PropertyChanged -= OnViewModelPropertyChanged;
            vm.PropertyChanged += OnViewModelPropertyChanged;
        }

        private void OnViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // The cast relies on this handler being attached only to a WeighScreenViewModel, as
            // UserControl_Loaded does.
            var vm = (WeighScreenViewModel)sender;
            // Only a change to true moves focus; setting a flag back to false does nothing.
            if (e.PropertyName == nameof(vm.ScaleFocus) && vm.ScaleFocus) ScaleBox.Focus();
            if (e.PropertyName == nameof(vm.JobNumFocus) && vm.JobNumFocus) JobBox.Focus();
            if (e.PropertyName == nameof(vm.ProductFocus) && vm.ProductFocus) ProductBox.Focus();
        }
    }
}
