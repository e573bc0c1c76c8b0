using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    public class TicketsViewModel : ViewModelBase
    {
        public VELTEFENDataServiceClient cli;
        public Ticket SelectedItem { get; set; }

        public TicketsViewModel(NavigationStore navigationStore, UserStore userStore, bool inYard)
        {
            cli = new VELTEFENDataServiceClient();
        }

        public void resetData() { }
    }
}
