using System;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    public class WeighScreenViewModel : ViewModelBase
    {
        public VELTEFENDataServiceClient cli;
        public bool ImageBtnEnabled { get; set; }
        public bool stopWeigh { get; set; }
        public bool IsInbound { get; set; }
        public bool IsVoided { get; set; }
        public bool JobNumFocus { get; set; }
        public bool ProductFocus { get; set; }
        public bool ScaleFocus { get; set; }
        public bool GrossAllowed { get; set; }
        public bool TareAllowed { get; set; }
        public bool NetAllowed { get; set; }
        public bool TonsAllowed { get; set; }
        public bool TotalAllowed { get; set; }
        public bool GrossEnabled { get; set; }
        public bool TareEnabled { get; set; }
        public bool NetEnabled { get; set; }
        public bool TotalEnabled { get; set; }
        public bool IsCustomWeightVisible { get; set; }
        public JobBroker SelectedBroker { get; set; }
        public Hauler SelectedHauler { get; set; }
        public JobDetails SelectedJob { get; set; }
        public JobProduct SelectedProduct { get; set; }
        public Scale SelectedScale { get; set; }
        public Truck SelectedTruck { get; set; }
        public double TareWeight { get; set; }
        public Guid TicketID { get; set; }
        public WeighInfo weighInfo { get; set; }

        public WeighScreenViewModel(NavigationStore navigationStore, WindowStore windowStore, UserStore userStore)
        {
            cli = new VELTEFENDataServiceClient();
        }

        public void clearAllFields() { }
        public void sendWeighInfo() { }
        public void Refresh() { }
    }
}
