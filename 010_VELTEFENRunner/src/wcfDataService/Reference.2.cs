namespace wcfDataService {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="SaveTicketInfoOUT", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class SaveTicketInfoOUT : object {
        
        private System.Guid _brokerOidField;
        
        private System.Guid _customerOidField;
        
        private double _grossField;
        
        private System.Guid _haulerOidField;
        
        private System.Guid _inboundOidField;
        
        private bool _isVoidedField;
        
        private string _jobCommentsField;
        
        private System.Guid _jobOidField;
        
        private string _jobPONumberField;
        
        private double _netField;
        
        private System.DateTime _outTimeField;
        
        private System.Guid _productOidField;
        
        private wcfDataService.Scale _scaleField;
        
        private double _tareField;
        
        private string _truckNotesField;
        
        private System.Guid _truckOidField;
        
        private System.Guid _userOidField;
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _brokerOid {
            get {
                return this._brokerOidField;
            }
            set {
                this._brokerOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _customerOid {
            get {
                return this._customerOidField;
            }
            set {
                this._customerOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public double _gross {
            get {
                return this._grossField;
            }
            set {
                this._grossField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _haulerOid {
            get {
                return this._haulerOidField;
            }
            set {
                this._haulerOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _inboundOid {
            get {
                return this._inboundOidField;
            }
            set {
                this._inboundOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool _isVoided {
            get {
                return this._isVoidedField;
            }
            set {
                this._isVoidedField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string _jobComments {
            get {
                return this._jobCommentsField;
            }
            set {
                this._jobCommentsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _jobOid {
            get {
                return this._jobOidField;
            }
            set {
                this._jobOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string _jobPONumber {
            get {
                return this._jobPONumberField;
            }
            set {
                this._jobPONumberField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public double _net {
            get {
                return this._netField;
            }
            set {
                this._netField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime _outTime {
            get {
                return this._outTimeField;
            }
            set {
                this._outTimeField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _productOid {
            get {
                return this._productOidField;
            }
            set {
                this._productOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public wcfDataService.Scale _scale {
            get {
                return this._scaleField;
            }
            set {
                this._scaleField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public double _tare {
            get {
                return this._tareField;
            }
            set {
                this._tareField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string _truckNotes {
            get {
                return this._truckNotesField;
            }
            set {
                this._truckNotesField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _truckOid {
            get {
                return this._truckOidField;
            }
            set {
                this._truckOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid _userOid {
            get {
                return this._userOidField;
            }
            set {
                this._userOidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="Accumulations", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Accumulations : object {
        
        private System.Collections.Generic.List<wcfDataService.ProductAccumulations> productAccumulationsField;
        
        private wcfDataService.TimePeriod timePeriodField;
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<wcfDataService.ProductAccumulations> productAccumulations {
            get {
                return this.productAccumulationsField;
            }
            set {
                this.productAccumulationsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public wcfDataService.TimePeriod timePeriod {
            get {
                return this.timePeriodField;
            }
            set {
                this.timePeriodField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ProductAccumulations", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class ProductAccumulations : object {
        
        private System.Guid ProductOIDField;
        
        private System.Nullable<float> RemainingQuantityField;
        
        private System.Nullable<int> RemainingScheduleItemsField;
        
        private System.Nullable<int> TotalAccumulationLoadsField;
        
        private System.Nullable<float> TotalAccumulationTonsField;
        
        private System.Nullable<float> TotalJobTonsField;
        
        private System.Nullable<int> TotalVoidedLoadsField;
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid ProductOID {
            get {
                return this.ProductOIDField;
            }
            set {
                this.ProductOIDField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<float> RemainingQuantity {
            get {
                return this.RemainingQuantityField;
            }
            set {
                this.RemainingQuantityField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> RemainingScheduleItems {
            get {
                return this.RemainingScheduleItemsField;
            }
            set {
                this.RemainingScheduleItemsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> TotalAccumulationLoads {
            get {
                return this.TotalAccumulationLoadsField;
            }
            set {
                this.TotalAccumulationLoadsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<float> TotalAccumulationTons {
            get {
                return this.TotalAccumulationTonsField;
            }
            set {
                this.TotalAccumulationTonsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<float> TotalJobTons {
            get {
                return this.TotalJobTonsField;
            }
            set {
                this.TotalJobTonsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> TotalVoidedLoads {
            get {
                return this.TotalVoidedLoadsField;
            }
            set {
                this.TotalVoidedLoadsField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="Job", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Job : object {
        
        private System.Nullable<System.Guid> CustomerOidField;
        
        private System.Guid JobOidField;
        
        private System.Nullable<System.Guid> TaxCodeOidField;
        
        private string _commentsField;
        
        private bool _isVoidedField;
        
        private string _jobField;
        
        private string _jobDescriptionField;
        
        private string _poNumberField;
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> CustomerOid {
            get {
                return this.CustomerOidField;
            }
            set {
                this.CustomerOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid JobOid {
            get {
                return this.JobOidField;
            }
            set {
                this.JobOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> TaxCodeOid {
            get {
                return this.TaxCodeOidField;
            }
            set {
                this.TaxCodeOidField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string _comments {
            get {
                return this._commentsField;
            }
            set {
                this._commentsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool _isVoided {
            get {
                return this._isVoidedField;
            }
            set {
                this._isVoidedField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string _job {
            get {
                return this._jobField;
            }
            set {
                this._jobField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string _jobDescription {
            get {
                return this._jobDescriptionField;
            }
            set {
                this._jobDescriptionField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string _poNumber {
            get {
                return this._poNumberField;
            }
            set {
                this._poNumberField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="configData", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Config")]
    public class configData : object {
        
        private string apiKeyField;
        
        private string apiUrlField;
        
        private string imgServiceUrlField;
        
        private string sqlCNField;
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string apiKey {
            get {
                return this.apiKeyField;
            }
            set {
                this.apiKeyField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string apiUrl {
            get {
                return this.apiUrlField;
            }
            set {
                this.apiUrlField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string imgServiceUrl {
            get {
                return this.imgServiceUrlField;
            }
            set {
                this.imgServiceUrlField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string sqlCN {
            get {
                return this.sqlCNField;
            }
            set {
                this.sqlCNField = value;
            }
        }
    }
}
