using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using NORLANIA.VELTEFEN.ScaleControl;
using VELTEFENRunner.Commands;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    /// <summary>
    /// The weigh screen. A truck without an open ticket weighs in (its tare, SaveTicketIN); a truck
    /// in the yard weighs out against its inbound ticket (gross, tare, net, SaveTicketOUT). The
    /// selected scale's live weight comes from 004's ScaleController.
    /// </summary>
    public class WeighScreenViewModel : ViewModelBase
    {
        public VELTEFENDataServiceClient cli;
        private readonly WindowStore _windowStore;
        private readonly UserStore _userStore;
        private ScaleController _scaleController;

        public ICommand RecordCommand { get; }
        public ICommand PutInYardCommand { get; }
        public ICommand SetVoidedCommand { get; }
        public ICommand CancelCommand { get; }
        public ICommand RefreshCommand { get; }
        public ICommand SetupUserCommand { get; }
        public ICommand FocusScaleCommand { get; }
        public ICommand FocusJobCommand { get; }
        public ICommand FocusProductCommand { get; }
        public ICommand SwitchToInYardCommand { get; }

        public WeighScreenViewModel(NavigationStore navigationStore, WindowStore windowStore, UserStore userStore)
        {
            _windowStore = windowStore;
            _userStore = userStore;
            cli = new VELTEFENDataServiceClient();
            RecordCommand = new RecordCommand(this, windowStore);
            PutInYardCommand = new PutInYardCommand(this, windowStore, userStore, cli);
            SetVoidedCommand = new SetVoidedCommand(this, windowStore);
            CancelCommand = new CancelWeighScreenCommand(this);
            RefreshCommand = new RefreshWeighScreenCommand(this);
            SetupUserCommand = new SetupUserCommand(userStore, this);
            FocusScaleCommand = new FocusScaleCommand(this);
            FocusJobCommand = new FocusJobCommand(this);
            FocusProductCommand = new FocusProductCommand(this);
            SwitchToInYardCommand = new SwitchToInYardCommand(navigationStore);
            Refresh();
        }

        #region Lists
        private List<Hauler> _haulers;
        private List<Truck> _allTrucks;
        private List<Truck> _trucks;
        private List<Scale> _scales;
        private List<JobDetails> _jobs;

        public List<Hauler> Haulers { get => _haulers; private set { _haulers = value; OnPropertyChanged(); } }
        /// <summary>
        /// The selected hauler's trucks.
        /// </summary>
        public List<Truck> Trucks { get => _trucks; private set { _trucks = value; OnPropertyChanged(); } }
        public List<Scale> Scales { get => _scales; private set { _scales = value; OnPropertyChanged(); } }
        public List<JobDetails> Jobs { get => _jobs; private set { _jobs = value; OnPropertyChanged(); } }
        public List<JobProduct> Products => SelectedJob?.products;
        public List<JobBroker> Brokers => SelectedJob?.brokers;
        public Accumulations Accumulations { get; private set; }
        /// <summary>
        /// Today's tons of the selected product on the selected job.
        /// </summary>
        public float? TodaysTons => Accumulations?.productAccumulations?.FirstOrDefault(p => p.ProductOID == SelectedProduct?.productGuid)?.TotalAccumulationTons;
        #endregion

        #region Selections
        private Hauler _selectedHauler;
        private Truck _selectedTruck;
        private Scale _selectedScale;
        private JobDetails _selectedJob;
        private JobProduct _selectedProduct;
        private JobBroker _selectedBroker;
        private WeighInfo _weighInfo;

        public Hauler SelectedHauler
        {
            get => _selectedHauler;
            set
            {
                _selectedHauler = value;
                OnPropertyChanged();
                Trucks = value == null ? null : _allTrucks?.Where(t => t._haulerCode == value._haulerCode).ToList();
                SelectedTruck = null;
            }
        }

        /// <summary>
        /// Choosing a truck asks the service whether it weighs in or out, and for its jobs.
        /// </summary>
        public Truck SelectedTruck
        {
            get => _selectedTruck;
            set
            {
                _selectedTruck = value;
                OnPropertyChanged();
                weighInfo = value == null || SelectedHauler == null ? null : cli.GetWeighInfo(SelectedHauler, value);
                InboundTruck inbound = weighInfo?.inboundTruck;
                IsInbound = inbound == null;
                Jobs = weighInfo?.weighJobs;
                TicketID = inbound?.inboundOid ?? Guid.Empty;
                SelectedJob = Jobs?.FirstOrDefault(j => inbound != null && j.jobId == inbound.jobOid);
                if (inbound != null)
                {
                    SelectedProduct = Products?.FirstOrDefault(p => p.productGuid == inbound.productOid) ?? SelectedProduct;
                    SelectedBroker = Brokers?.FirstOrDefault(b => b.brokerOid == inbound.brokerOid) ?? SelectedBroker;
                    TareWeight = inbound.tare;
                }
                // The truck's camera pictures from its way in exist only for a truck weighing out.
                ImageBtnEnabled = inbound != null;
                UpdateEnabledFields();
            }
        }

        /// <summary>
        /// Choosing a scale starts its live weight.
        /// </summary>
        public Scale SelectedScale
        {
            get => _selectedScale;
            set
            {
                _selectedScale = value;
                OnPropertyChanged();
                _scaleController?.Dispose();
                _scaleController = null;
                if (value == null) return;
                _scaleController = new ScaleController(_userStore.StoredLocation?.CompanyOid);
                _scaleController.ScaleDataUpdated += (s, e) => OnScaleWeight(e.Weight);
                _scaleController.ScaleStateUpdated += (s, e) => ScaleState = e.scaleState.ToString();
                _scaleController.ProcessInfoUpdated += (s, e) => { if (e.isError) cli.WriteErrorLog(e.Message, e.AddiMessage); };
                _scaleController.ActivateScale(value.oid);
            }
        }

        /// <summary>
        /// A job brings its products and brokers; its own product and broker are chosen first.
        /// </summary>
        public JobDetails SelectedJob
        {
            get => _selectedJob;
            set
            {
                _selectedJob = value;
                OnPropertyChanged();
                OnPropertyChanged(nameof(Products));
                OnPropertyChanged(nameof(Brokers));
                SelectedProduct = Products?.FirstOrDefault(p => p.productGuid == value.productId) ?? Products?.FirstOrDefault();
                SelectedBroker = Brokers?.FirstOrDefault(b => b.brokerOid == value.brokerId) ?? Brokers?.FirstOrDefault();
                Accumulations = value?.jobId == null ? null : cli.GetAccumulations(value.jobId.Value, TimePeriod.DAY);
                OnPropertyChanged(nameof(Accumulations));
                OnPropertyChanged(nameof(TodaysTons));
            }
        }

        public JobProduct SelectedProduct { get => _selectedProduct; set { _selectedProduct = value; OnPropertyChanged(); OnPropertyChanged(nameof(TodaysTons)); } }
        public JobBroker SelectedBroker { get => _selectedBroker; set { _selectedBroker = value; OnPropertyChanged(); } }
        public WeighInfo weighInfo { get => _weighInfo; set { _weighInfo = value; OnPropertyChanged(); } }
        #endregion

        #region Weights
        private double _grossWeight;
        private double _tareWeight;
        private double _netWeight;
        private string _scaleState;

        public double GrossWeight { get => _grossWeight; set { _grossWeight = value; OnPropertyChanged(); NetWeight = _grossWeight - _tareWeight; } }
        public double TareWeight { get => _tareWeight; set { _tareWeight = value; OnPropertyChanged(); NetWeight = _grossWeight - _tareWeight; } }
        public double NetWeight { get => _netWeight; set { _netWeight = value; OnPropertyChanged(); OnPropertyChanged(nameof(Tons)); } }
        /// <summary>
        /// Net in tons of 2000.
        /// </summary>
        public double Tons => NetWeight / 2000;
        public string ScaleState { get => _scaleState; private set { _scaleState = value; OnPropertyChanged(); } }

        /// <summary>
        /// A live reading is the tare of a truck weighing in and the gross of one weighing out,
        /// unless the weight is held (stopWeigh).
        /// </summary>
        public void OnScaleWeight(double weight)
        {
            if (stopWeigh) return;
            if (IsInbound) TareWeight = weight;
            else GrossWeight = weight;
        }
        #endregion

        #region Flags
        private bool _imageBtnEnabled, _stopWeigh, _isInbound = true, _isVoided;
        private bool _jobNumFocus, _productFocus, _scaleFocus;
        private bool _grossAllowed, _tareAllowed, _netAllowed, _tonsAllowed, _totalAllowed;
        private bool _grossEnabled, _tareEnabled, _netEnabled, _totalEnabled, _isCustomWeightVisible;

        /// <summary>
        /// Also sets the main window's camera button, once there is one.
        /// </summary>
        public bool ImageBtnEnabled
        {
            get => _imageBtnEnabled;
            set { _imageBtnEnabled = value; OnPropertyChanged(); if (_windowStore != null) SetCameraButton(value); }
        }

        private void SetCameraButton(bool enabled)
        {
            if (_windowStore.MainWindow != null) _windowStore.MainWindow.btnCameraPictures.IsEnabled = enabled;
        }

        /// <summary>
        /// Holds the weight shown: live readings no longer change it.
        /// </summary>
        public bool stopWeigh { get => _stopWeigh; set { _stopWeigh = value; OnPropertyChanged(); } }
        public bool IsInbound { get => _isInbound; set { _isInbound = value; OnPropertyChanged(); } }
        public bool IsVoided { get => _isVoided; set { _isVoided = value; OnPropertyChanged(); } }
        public bool JobNumFocus { get => _jobNumFocus; set { _jobNumFocus = value; OnPropertyChanged(); } }
        public bool ProductFocus { get => _productFocus; set { _productFocus = value; OnPropertyChanged(); } }
        public bool ScaleFocus { get => _scaleFocus; set { _scaleFocus = value; OnPropertyChanged(); } }
        public bool GrossAllowed { get => _grossAllowed; set { _grossAllowed = value; OnPropertyChanged(); UpdateEnabledFields(); } }
        public bool TareAllowed { get => _tareAllowed; set { _tareAllowed = value; OnPropertyChanged(); UpdateEnabledFields(); } }
        public bool NetAllowed { get => _netAllowed; set { _netAllowed = value; OnPropertyChanged(); UpdateEnabledFields(); } }
        public bool TonsAllowed { get => _tonsAllowed; set { _tonsAllowed = value; OnPropertyChanged(); } }
        public bool TotalAllowed { get => _totalAllowed; set { _totalAllowed = value; OnPropertyChanged(); UpdateEnabledFields(); } }
        public bool GrossEnabled { get => _grossEnabled; set { _grossEnabled = value; OnPropertyChanged(); } }
        public bool TareEnabled { get => _tareEnabled; set { _tareEnabled = value; OnPropertyChanged(); } }
        public bool NetEnabled { get => _netEnabled; set { _netEnabled = value; OnPropertyChanged(); } }
        public bool TotalEnabled { get => _totalEnabled; set { _totalEnabled = value; OnPropertyChanged(); } }
        public bool IsCustomWeightVisible { get => _isCustomWeightVisible; set { _isCustomWeightVisible = value; OnPropertyChanged(); } }

        /// <summary>
        /// A weight field can be typed in where the user may set it and the weigh uses it: the tare
        /// weighing in; gross, tare, net and total weighing out.
        /// </summary>
        private void UpdateEnabledFields()
        {
            bool outbound = SelectedTruck != null && !IsInbound;
            TareEnabled = TareAllowed;
            GrossEnabled = outbound && GrossAllowed;
            NetEnabled = outbound && NetAllowed;
            TotalEnabled = outbound && TotalAllowed;
        }
        #endregion

        public Guid TicketID { get; set; }
        private string _lastTicket;
        /// <summary>
        /// The service's answer to the last weigh sent.
        /// </summary>
        public string LastTicket { get => _lastTicket; private set { _lastTicket = value; OnPropertyChanged(); } }

        /// <summary>
        /// Sends the weigh: inbound as a new ticket with the tare, outbound (or voided) against the
        /// truck's inbound ticket. A refusal from the service is thrown to the calling command.
        /// </summary>
        public void sendWeighInfo()
        {
            Guid user = _userStore.StoredUser?.UserOid ?? Guid.Empty;
            SaveTicketResult result;
            if (IsInbound)
                result = cli.SaveTicketIN(new SaveTicketInfoIN
                {
                    _brokerOid = SelectedBroker?.brokerOid ?? Guid.Empty, _customerOid = SelectedJob?.customerId ?? Guid.Empty,
                    _haulerOid = SelectedHauler.HaulerOid, _jobOid = SelectedJob?.jobId ?? Guid.Empty, _productOid = SelectedProduct?.productGuid ?? Guid.Empty,
                    _inTime = DateTime.Now, _scale = SelectedScale, _tare = TareWeight, _truckOid = SelectedTruck.TruckOid, _userOid = user,
                    _truckNotes = SelectedJob?.truckComments, _jobComments = SelectedJob?.jobComments, _jobPONumber = SelectedJob?.jobPONumber,
                });
            else
                result = cli.SaveTicketOUT(new SaveTicketInfoOUT
                {
                    _brokerOid = SelectedBroker?.brokerOid ?? Guid.Empty, _customerOid = SelectedJob?.customerId ?? Guid.Empty,
                    _haulerOid = SelectedHauler.HaulerOid, _jobOid = SelectedJob?.jobId ?? Guid.Empty, _productOid = SelectedProduct?.productGuid ?? Guid.Empty,
                    _inboundOid = TicketID, _isVoided = IsVoided, _outTime = DateTime.Now, _scale = SelectedScale,
                    _gross = GrossWeight, _tare = TareWeight, _net = NetWeight, _truckOid = SelectedTruck.TruckOid, _userOid = user,
                    _truckNotes = SelectedJob?.truckComments, _jobComments = SelectedJob?.jobComments, _jobPONumber = SelectedJob?.jobPONumber,
                });
            if (result.isError) throw new InvalidOperationException(result.Message);
            LastTicket = result.Message;
            clearAllFields();
        }

        /// <summary>
        /// Empties the weigh; the scale stays selected.
        /// </summary>
        public void clearAllFields()
        {
            SelectedHauler = null;
            SelectedJob = null;
            GrossWeight = 0;
            TareWeight = 0;
            IsInbound = true;
            TicketID = Guid.Empty;
        }

        /// <summary>
        /// Reloads haulers, trucks and scales of the user's location and empties the weigh.
        /// </summary>
        public void Refresh()
        {
            DataCollections data = cli.GetDataCollections(_userStore.StoredLocation);
            _allTrucks = data._truckList;
            Haulers = data._haulerList;
            Scales = data._scaleList ?? cli.GetScales(_userStore.StoredLocation);
            clearAllFields();
        }
    }
}
