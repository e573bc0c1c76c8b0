/*
 * Records a truck entering the yard. It copies the selected broker, hauler, job, product, scale,
 * truck, tare weight, truck notes and job details from the weigh screen view model, plus the
 * stored user, into a SaveTicketInfoIN and sends it with SaveTicketIN. If the result has no error
 * flag the weigh screen is cleared. In either case the camera button is then disabled and
 * stopWeigh is reset. Failures are logged through the client passed in.
 */
using System;
using System.Windows;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    class PutInYardCommand : CommandBase
    {
        private WeighScreenViewModel _weighScreenViewModel;
        private WindowStore _windowStore;
        private SaveTicketResult saveResult;
        private UserStore UserStore;
        private VELTEFENDataServiceClient client;

        public PutInYardCommand(WeighScreenViewModel WSViewModel, WindowStore winStore, UserStore userStore, VELTEFENDataServiceClient cli)
        {
            _weighScreenViewModel = WSViewModel;
            _windowStore = winStore;
            UserStore = userStore;
            client = cli;
        }

        public override void Execute(object parameter)
        {
            try
            {
                SaveTicketInfoIN inYardInfo = new SaveTicketInfoIN();
                // Nullable ids are copied only when they have a value; otherwise the field keeps
                // the value SaveTicketInfoIN starts with.
                if (_weighScreenViewModel.SelectedBroker.brokerOid.HasValue)
                    inYardInfo._brokerOid = _weighScreenViewModel.SelectedBroker.brokerOid.Value;
                // The hauler, truck, job, broker and stored user are dereferenced without checks,
                // so each must be set before Execute. A null one throws, and the catch block logs
                // it and shows it.
                inYardInfo._haulerOid = _weighScreenViewModel.SelectedHauler.HaulerOid;
                if (_weighScreenViewModel.SelectedJob.customerId.HasValue)
                    inYardInfo._customerOid = _weighScreenViewModel.SelectedJob.customerId.Value;
                inYardInfo._userOid = UserStore.StoredUser.UserOid;
                if (_weighScreenViewModel.SelectedJob.jobId.HasValue)
                    inYardInfo._jobOid = _weighScreenViewModel.SelectedJob.jobId.Value;
                if (_weighScreenViewModel.SelectedJob.productId.HasValue)
                    inYardInfo._productOid = _weighScreenViewModel.SelectedProduct.productGuid.Value;
                inYardInfo._inTime = DateTime.Now;
                inYardInfo.ResetToInYard = false;
                inYardInfo._scale = _weighScreenViewModel.SelectedScale;
                inYardInfo._tare = _weighScreenViewModel.TareWeight;
                inYardInfo._truckNotes = _weighScreenViewModel.SelectedJob.truckComments;
                inYardInfo._truckOid = _weighScreenViewModel.SelectedTruck.TruckOid;
                inYardInfo._jobComments = _weighScreenViewModel.SelectedJob.jobComments; 
                inYardInfo._jobPONumber = _weighScreenViewModel.SelectedJob.jobPONumber; 
                // ResetToInYard is set to false above and to true here, so the request goes out
                // with true.
                inYardInfo.ResetToInYard = true;
                saveResult = client.SaveTicketIN(inYardInfo);
                if (!saveResult.isError) 
                    _weighScreenViewModel.clearAllFields();

                // These two steps run whether or not the save reported an error; only the field
                // clearing depends on the result.
                _windowStore.MainWindow.btnCameraPictures.IsEnabled = false;
                _weighScreenViewModel.stopWeigh = false;
            }
            catch (Exception e)
            {
                client.WriteErrorLog(e.Message, "Failed to put a ticket InYard.");
                System.Diagnostics.Debug.WriteLine(e.Message);
                MessageBox.Show(e.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }
        
        
    }
}
