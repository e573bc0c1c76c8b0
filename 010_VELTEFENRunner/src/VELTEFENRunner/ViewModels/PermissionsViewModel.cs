using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    public class PermissionsViewModel : ViewModelBase
    {
        public User SentUser { get; set; }

        public PermissionsViewModel(UserStore userStore)
        {
        }
    }
}
