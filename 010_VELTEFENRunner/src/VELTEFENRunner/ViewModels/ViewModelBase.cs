using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace VELTEFENRunner.ViewModels
{
    /// <summary>
    /// Base of every view model: tells bound views when a property changes.
    /// </summary>
    public class ViewModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
