/*
 * Declares the data contracts and the client used to talk to a remote WCF data service over basic
 * HTTP. The client class forwards every call to a channel typed by IWRQDataService, which is
 * created from the binding and address built in its static helpers. Each constructor that takes an
 * endpoint configuration replaces that address with the URL read from the app's config file.
 * Callers usually build a Location, Hauler or Truck and pass it in. They get back contract objects
 * such as DataCollections, or a WeighInfo that holds an InboundTruck and a list of JobDetails with
 * their brokers and products.
 */
namespace wcfDataService {
    /// <summary>
    /// The contract Name and Namespace on each class, not the C# class name or the .NET namespace,
    /// decide how it matches the service's schema. Changing either string makes the data unreadable
    /// to the other side. DebuggerStepThrough makes the debugger step over these accessors.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="Hauler", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Hauler : object {
        
        /// <summary>
        /// DataMember sits on the properties, not on the backing fields, so these field names can
        /// change freely; only the property names appear in messages.
        /// </summary>
        private System.Guid HaulerOidField;
        
        private string _haulerCodeField;
        
        private string _haulerNameField;
        
        /// <summary>
        /// A non-nullable Guid, so the member is always written and is never absent, unlike the
        /// nullable ids in the job classes.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid HaulerOid {
            get {
                return this.HaulerOidField;
            }
            set {
                this.HaulerOidField = value;
            }
        }
        
        /// <summary>
        /// DataMember has no Name here, so the element name in the message is the property name
        /// exactly, leading underscore included. Renaming the property breaks the match with the
        /// service.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _haulerCode {
            get {
                return this._haulerCodeField;
            }
            set {
                this._haulerCodeField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _haulerName {
            get {
                return this._haulerNameField;
            }
            set {
                this._haulerNameField = value;
            }
        }
    }

    /// <summary>
    /// Shares the _haulerCode member name with Hauler, but nothing in this code links a truck to a
    /// hauler; any matching is done by callers or the service. Hauler and Truck are passed together
    /// to GetWeighInfo.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="Truck", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Truck : object {
        
        /// <summary>
        /// TruckOid is a value-type Guid, so a Truck built without setting it still sends a value
        /// rather than leaving the member out.
        /// </summary>
        private System.Guid TruckOidField;
        
        private string _haulerCodeField;
        
        private string _maxLoadField;
        
        private string _notesField;
        
        private string _notes2Field;
        
        private string _notes3Field;
        
        private string _truckCodeField;
        
        private string _truckNumberField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid TruckOid {
            get {
                return this.TruckOidField;
            }
            set {
                this.TruckOidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _haulerCode {
            get {
                return this._haulerCodeField;
            }
            set {
                this._haulerCodeField = value;
            }
        }
        
        /// <summary>
        /// The load limit is carried as text, so any comparison or arithmetic on it needs the
        /// caller to parse it, and a null or non-numeric value must be handled there.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _maxLoad {
            get {
                return this._maxLoadField;
            }
            set {
                this._maxLoadField = value;
            }
        }
        
        /// <summary>
        /// The three notes members are separate strings with no ordering or length rule enforced
        /// here; each one travels as its own element.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _notes {
            get {
                return this._notesField;
            }
            set {
                this._notesField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _notes2 {
            get {
                return this._notes2Field;
            }
            set {
                this._notes2Field = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _notes3 {
            get {
                return this._notes3Field;
            }
            set {
                this._notes3Field = value;
            }
        }
        
        /// <summary>
        /// _truckCode and _truckNumber are two separate strings; this class does not check them
        /// against each other.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _truckCode {
            get {
                return this._truckCodeField;
            }
            set {
                this._truckCodeField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _truckNumber {
            get {
                return this._truckNumberField;
            }
            set {
                this._truckNumberField = value;
            }
        }
    }

    /// <summary>
    /// The result type of GetWeighInfo and the input of GetImageDataOutbound, so one WeighInfo can
    /// be fetched and then handed straight back to the service.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="WeighInfo", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class WeighInfo : object {
        
        /// <summary>
        /// Set only by deserialization or by callers; if the reply leaves this member out, it stays
        /// null, so check it before reading tare or the ids.
        /// </summary>
        private InboundTruck inboundTruckField;
        
        /// <summary>
        /// A plain bool, so a missing element reads as false rather than unknown.
        /// </summary>
        private bool isInYardField;
        
        private string truckCommentsField;
        
        /// <summary>
        /// Members missing from a message are not set by the DataContractSerializer, so this list
        /// can be null rather than empty; iterate only after a null check.
        /// </summary>
        private System.Collections.Generic.List<JobDetails> weighJobsField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public InboundTruck inboundTruck {
            get {
                return this.inboundTruckField;
            }
            set {
                this.inboundTruckField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public bool isInYard {
            get {
                return this.isInYardField;
            }
            set {
                this.isInYardField = value;
            }
        }
        
        /// <summary>
        /// WeighInfo and JobDetails each carry their own truckComments member; the two are separate
        /// values and nothing here copies one into the other.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string truckComments {
            get {
                return this.truckCommentsField;
            }
            set {
                this.truckCommentsField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<JobDetails> weighJobs {
            get {
                return this.weighJobsField;
            }
            set {
                this.weighJobsField = value;
            }
        }
    }

    /// <summary>
    /// Every id here is a nullable Guid, so each may arrive as nil. Callers must test HasValue
    /// before using .Value, which throws InvalidOperationException when the id is empty.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="InboundTruck", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class InboundTruck : object {
        
        private System.Nullable<System.Guid> brokerOidField;
        
        private System.Nullable<System.DateTime> dateInField;
        
        private System.Nullable<System.Guid> inboundOidField;
        
        private System.Nullable<System.Guid> jobOidField;
        
        private System.Nullable<System.Guid> productOidField;
        
        private double tareField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> brokerOid {
            get {
                return this.brokerOidField;
            }
            set {
                this.brokerOidField = value;
            }
        }
        
        /// <summary>
        /// Nullable, so a truck with no recorded time in has no date rather than DateTime.MinValue.
        /// The DateTime's Kind goes with it through the serializer.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> dateIn {
            get {
                return this.dateInField;
            }
            set {
                this.dateInField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> inboundOid {
            get {
                return this.inboundOidField;
            }
            set {
                this.inboundOidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> jobOid {
            get {
                return this.jobOidField;
            }
            set {
                this.jobOidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> productOid {
            get {
                return this.productOidField;
            }
            set {
                this.productOidField = value;
            }
        }
        
        /// <summary>
        /// A non-nullable double, so an absent value reads as 0; code that subtracts it from a
        /// gross weight cannot tell a missing tare from a zero tare.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public double tare {
            get {
                return this.tareField;
            }
            set {
                this.tareField = value;
            }
        }
    }

    /// <summary>
    /// Holds both single selected ids (brokerId, productId) and the lists of candidates (brokers,
    /// products). Nothing in this class ensures the selected id appears in its list.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="JobDetails", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class JobDetails : object {
        
        private System.Nullable<System.Guid> brokerIdField;
        
        /// <summary>
        /// May be null after deserialization for the same reason as weighJobs; each JobBroker item
        /// carries its own nullable brokerOid.
        /// </summary>
        private System.Collections.Generic.List<JobBroker> brokersField;
        
        private string customerCodeField;
        
        private string customerDescriptionField;
        
        private System.Nullable<System.Guid> customerIdField;
        
        private string customerLocationField;
        
        private string jobCodeField;
        
        private string jobCommentsField;
        
        private string jobDescriptionField;
        
        private System.Nullable<System.Guid> jobIdField;
        
        private string jobPONumberField;
        
        /// <summary>
        /// loadSetPoint, todaysLoadCount and loadsFulfilled are independent members; this class
        /// does not compute the flag from the two counts. Whatever sets them keeps them consistent.
        /// </summary>
        private int loadSetPointField;
        
        private bool loadsFulfilledField;
        
        private System.Nullable<System.Guid> productIdField;
        
        /// <summary>
        /// List of JobProduct items. Their id member is productGuid, while the selected id on
        /// JobDetails is productId, so comparisons must use the two different names.
        /// </summary>
        private System.Collections.Generic.List<JobProduct> productsField;
        
        private int todaysLoadCountField;
        
        private string truckCommentsField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> brokerId {
            get {
                return this.brokerIdField;
            }
            set {
                this.brokerIdField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<JobBroker> brokers {
            get {
                return this.brokersField;
            }
            set {
                this.brokersField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string customerCode {
            get {
                return this.customerCodeField;
            }
            set {
                this.customerCodeField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string customerDescription {
            get {
                return this.customerDescriptionField;
            }
            set {
                this.customerDescriptionField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> customerId {
            get {
                return this.customerIdField;
            }
            set {
                this.customerIdField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string customerLocation {
            get {
                return this.customerLocationField;
            }
            set {
                this.customerLocationField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string jobCode {
            get {
                return this.jobCodeField;
            }
            set {
                this.jobCodeField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string jobComments {
            get {
                return this.jobCommentsField;
            }
            set {
                this.jobCommentsField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string jobDescription {
            get {
                return this.jobDescriptionField;
            }
            set {
                this.jobDescriptionField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> jobId {
            get {
                return this.jobIdField;
            }
            set {
                this.jobIdField = value;
            }
        }
        
        /// <summary>
        /// The PO number is free text and may be null; no format is enforced on this side.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string jobPONumber {
            get {
                return this.jobPONumberField;
            }
            set {
                this.jobPONumberField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public int loadSetPoint {
            get {
                return this.loadSetPointField;
            }
            set {
                this.loadSetPointField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public bool loadsFulfilled {
            get {
                return this.loadsFulfilledField;
            }
            set {
                this.loadsFulfilledField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> productId {
            get {
                return this.productIdField;
            }
            set {
                this.productIdField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<JobProduct> products {
            get {
                return this.productsField;
            }
            set {
                this.productsField = value;
            }
        }
        
        /// <summary>
        /// An int that defaults to 0 when the member is missing, so a reply without it looks like a
        /// job with no loads today.
        /// </summary>
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public int todaysLoadCount {
            get {
                return this.todaysLoadCountField;
            }
            set {
                this.todaysLoadCountField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string truckComments {
            get {
                return this.truckCommentsField;
            }
            set {
                this.truckCommentsField = value;
            }
        }
    }

    /// <summary>
    /// Item type of JobDetails.brokers. Unlike Broker, whose BrokerOid is a non-nullable Guid, this
    /// brokerOid can be nil.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="JobBroker", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class JobBroker : object {
        
        private string brokerCodeField;
        
        private string brokerNameField;
        
        private System.Nullable<System.Guid> brokerOidField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string brokerCode {
            get {
                return this.brokerCodeField;
            }
            set {
                this.brokerCodeField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string brokerName {
            get {
                return this.brokerNameField;
            }
            set {
                this.brokerNameField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> brokerOid {
            get {
                return this.brokerOidField;
            }
            set {
                this.brokerOidField = value;
            }
        }
    }

    /// <summary>
    /// Item type of JobDetails.products; its nullable productGuid is what a caller would match
    /// against JobDetails.productId.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="JobProduct", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class JobProduct : object {
        
        private string productCodeField;
        
        private string productDescriptionField;
        
        private System.Nullable<System.Guid> productGuidField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string productCode {
            get {
                return this.productCodeField;
            }
            set {
                this.productCodeField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string productDescription {
            get {
                return this.productDescriptionField;
            }
            set {
                this.productDescriptionField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> productGuid {
            get {
                return this.productGuidField;
            }
            set {
                this.productGuidField = value;
            }
        }
    }

    /// <summary>
    /// The key passed to most service operations, including GetDataCollections, GetAllTickets,
    /// GetInYardTickets, ValidateUser and GetScales, and returned in a list by GetLocations.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="Location", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Location : object {
        
        /// <summary>
        /// Non-nullable Guid, so a Location built locally without it still sends a value; Location
        /// objects taken from GetLocations carry the service's value.
        /// </summary>
        private System.Guid CompanyOidField;
        
        private string codeField;
        
        private string nameField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid CompanyOid {
            get {
                return this.CompanyOidField;
            }
            set {
                this.CompanyOidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string code {
            get {
                return this.codeField;
            }
            set {
                this.codeField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
    }

    /// <summary>
    /// Returned by GetDataCollections for one Location. It bundles four independent lists, any of
    /// which may be null if the reply leaves it out.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="DataCollections", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class DataCollections : object {
        
        private System.Collections.Generic.List<Broker> _brokerListField;
        
        private System.Collections.Generic.List<Hauler> _haulerListField;
        
        private System.Collections.Generic.List<Scale> _scaleListField;
        
        private System.Collections.Generic.List<Truck> _truckListField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<Broker> _brokerList {
            get {
                return this._brokerListField;
            }
            set {
                this._brokerListField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<Hauler> _haulerList {
            get {
                return this._haulerListField;
            }
            set {
                this._haulerListField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<Scale> _scaleList {
            get {
                return this._scaleListField;
            }
            set {
                this._scaleListField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<Truck> _truckList {
            get {
                return this._truckListField;
            }
            set {
                this._truckListField = value;
            }
        }
    }

    /// <summary>
    /// Element type of DataCollections._brokerList. Its id is a required Guid, while CompanyOid is
    /// nullable, so a broker may come back with no company.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="Broker", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Broker : object {
        
        private System.Guid BrokerOidField;
        
        private System.Nullable<System.Guid> CompanyOidField;
        
        private string _brokerField;
        
        private string _brokerDescriptionField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid BrokerOid {
            get {
                return this.BrokerOidField;
            }
            set {
                this.BrokerOidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.Guid> CompanyOid {
            get {
                return this.CompanyOidField;
            }
            set {
                this.CompanyOidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _broker {
            get {
                return this._brokerField;
            }
            set {
                this._brokerField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string _brokerDescription {
            get {
                return this._brokerDescriptionField;
            }
            set {
                this._brokerDescriptionField = value;
            }
        }
    }

    /// <summary>
    /// Element type of DataCollections._scaleList and of GetScales' result. Each scale has both an
    /// int scaleId and a Guid oid; this class does not relate them.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="Scale", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Scale : object {
        
        /// <summary>
        /// Camera list for this scale; null when the member is absent, so guard before enumerating.
        /// </summary>
        private System.Collections.Generic.List<Camera> CamerasField;
        
        private System.Guid oidField;
        
        private string printerNameField;
        
        private int scaleIdField;
        
        private string scaleNameField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<Camera> Cameras {
            get {
                return this.CamerasField;
            }
            set {
                this.CamerasField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid oid {
            get {
                return this.oidField;
            }
            set {
                this.oidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string printerName {
            get {
                return this.printerNameField;
            }
            set {
                this.printerNameField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public int scaleId {
            get {
                return this.scaleIdField;
            }
            set {
                this.scaleIdField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string scaleName {
            get {
                return this.scaleNameField;
            }
            set {
                this.scaleNameField = value;
            }
        }
    }

    /// <summary>
    /// Camera settings with capture URL, user name and password as plain string members, so they
    /// travel as ordinary elements in the message body.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.Runtime.Serialization.DataContractAttribute(Name="Camera", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Camera : object {
        
        private string cameraNameField;
        
        private string captureURLField;
        
        private System.Guid oidField;
        
        private string passwordField;
        
        private string userNameField;
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string cameraName {
            get {
                return this.cameraNameField;
            }
            set {
                this.cameraNameField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string captureURL {
            get {
                return this.captureURLField;
            }
            set {
                this.captureURLField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public System.Guid oid {
            get {
                return this.oidField;
            }
            set {
                this.oidField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string password {
            get {
                return this.passwordField;
            }
            set {
                this.passwordField = value;
            }
        }
        
        [global::System.Runtime.Serialization.DataMemberAttribute()]
        public string userName {
            get {
                return this.userNameField;
            }
            set {
                this.userNameField = value;
            }
        }
    }

    /// <summary>
    /// Client for IWRQDataService built on ClientBase. One instance owns one channel; calls made
    /// through it share the binding settings, including the cookie handling set in
    /// GetBindingForEndpoint.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    public class VELTEFENDataServiceClient : global::System.ServiceModel.ClientBase<IWRQDataService>, IWRQDataService {
        
        /// <summary>
        /// Runs at the end of each configuration-based constructor and overwrites Endpoint.Address,
        /// so the address passed to base() is only temporary. The clientCredentials argument is not
        /// read here.
        /// </summary>
        private static void ConfigureEndpoint(global::System.ServiceModel.Description.ServiceEndpoint serviceEndpoint, global::System.ServiceModel.Description.ClientCredentials clientCredentials) {

            // Reads the settings each time a client is built, so a change to the config file takes
            // effect for the next client created.
            var connConfig = VELTEFENRunner.Config.AppConfig.getConfigData(true);
            // new Uri throws if wcfDTOUrl is null or not an absolute URI, and that exception comes
            // out of the constructor. The EndpointAddress built here also carries a DNS endpoint
            // identity.
            serviceEndpoint.Address = new global::System.ServiceModel.EndpointAddress(new System.Uri(connConfig.wcfDTOUrl), new global::System.ServiceModel.DnsEndpointIdentity(""));
        }
        
        /// <summary>
        /// Builds the binding and the address from the single enum value, names the endpoint after
        /// it, then replaces the address through ConfigureEndpoint.
        /// </summary>
        public VELTEFENDataServiceClient() : 
                base(VELTEFENDataServiceClient.GetDefaultBinding(), VELTEFENDataServiceClient.GetDefaultEndpointAddress()) {
            // The endpoint name becomes the enum member's text,
            // "BasicHttpBinding_IWRQDataService", by way of ToString.
            this.Endpoint.Name = EndpointConfiguration.BasicHttpBinding_IWRQDataService.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        /// <summary>
        /// Any enum value other than BasicHttpBinding_IWRQDataService makes GetBindingForEndpoint
        /// throw InvalidOperationException before the base constructor runs.
        /// </summary>
        public VELTEFENDataServiceClient(EndpointConfiguration endpointConfiguration) : 
                base(VELTEFENDataServiceClient.GetBindingForEndpoint(endpointConfiguration), VELTEFENDataServiceClient.GetEndpointAddress(endpointConfiguration)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        /// <summary>
        /// The remoteAddress string is used only while the base is built: ConfigureEndpoint then
        /// sets the address from config, so the value passed in does not stay.
        /// </summary>
        public VELTEFENDataServiceClient(EndpointConfiguration endpointConfiguration, string remoteAddress) : 
                base(VELTEFENDataServiceClient.GetBindingForEndpoint(endpointConfiguration), new global::System.ServiceModel.EndpointAddress(remoteAddress)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        /// <summary>
        /// Same order as the string overload. The given EndpointAddress is replaced by the
        /// configured URL once the base constructor finishes.
        /// </summary>
        public VELTEFENDataServiceClient(EndpointConfiguration endpointConfiguration, global::System.ServiceModel.EndpointAddress remoteAddress) : 
                base(VELTEFENDataServiceClient.GetBindingForEndpoint(endpointConfiguration), remoteAddress) {
            this.Endpoint.Name = endpointConfiguration.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        /// <summary>
        /// The one constructor that skips ConfigureEndpoint and leaves Endpoint.Name unset, so the
        /// caller's binding and address are used as given.
        /// </summary>
        public VELTEFENDataServiceClient(global::System.ServiceModel.Channels.Binding binding, global::System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        /// <summary>
        /// Each operation forwards to base.Channel. ClientBase creates and opens the channel on
        /// first use, so the first call also pays the connection setup, and transport or fault
        /// exceptions reach the caller unchanged.
        /// </summary>
        public WeighInfo GetWeighInfo(Hauler hauler, Truck truck) {
            return base.Channel.GetWeighInfo(hauler, truck);
        }
        
        /// <summary>
        /// The Async variants return the channel's task directly; exceptions surface when the task
        /// is awaited, not when the method returns.
        /// </summary>
        public global::System.Threading.Tasks.Task<WeighInfo> GetWeighInfoAsync(Hauler hauler, Truck truck) {
            return base.Channel.GetWeighInfoAsync(hauler, truck);
        }
        
        /// <summary>
        /// Returns the DataCollections for the given Location; what is filtered by it is decided by
        /// the service.
        /// </summary>
        public DataCollections GetDataCollections(Location Location) {
            return base.Channel.GetDataCollections(Location);
        }
        
        public global::System.Threading.Tasks.Task<DataCollections> GetDataCollectionsAsync(Location Location) {
            return base.Channel.GetDataCollectionsAsync(Location);
        }
        
        /// <summary>
        /// StartDate and EndDate are passed through unchanged; no check here that StartDate is not
        /// after EndDate.
        /// </summary>
        public global::System.Collections.Generic.List<Ticket> GetAllTickets(Location Location, System.DateTime StartDate, System.DateTime EndDate) {
            return base.Channel.GetAllTickets(Location, StartDate, EndDate);
        }
        
        public global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<Ticket>> GetAllTicketsAsync(Location Location, System.DateTime StartDate, System.DateTime EndDate) {
            return base.Channel.GetAllTicketsAsync(Location, StartDate, EndDate);
        }
        
        public global::System.Collections.Generic.List<Ticket> GetInYardTickets(Location Location) {
            return base.Channel.GetInYardTickets(Location);
        }
        
        public global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<Ticket>> GetInYardTicketsAsync(Location Location) {
            return base.Channel.GetInYardTicketsAsync(Location);
        }
        
        /// <summary>
        /// Sends the PIN in the request along with the Location and returns whatever LoginInfo the
        /// service builds.
        /// </summary>
        public LoginInfo ValidateUser(Location Location, string UserPin) {
            return base.Channel.ValidateUser(Location, UserPin);
        }
        
        public global::System.Threading.Tasks.Task<LoginInfo> ValidateUserAsync(Location Location, string UserPin) {
            return base.Channel.ValidateUserAsync(Location, UserPin);
        }
        
        public global::System.Collections.Generic.List<Location> GetLocations() {
            return base.Channel.GetLocations();
        }
        
        public global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<Location>> GetLocationsAsync() {
            return base.Channel.GetLocationsAsync();
        }
        
        public global::System.Collections.Generic.List<User> GetAllUsers() {
            return base.Channel.GetAllUsers();
        }
        
        public global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<User>> GetAllUsersAsync() {
            return base.Channel.GetAllUsersAsync();
        }
        
        /// <summary>
        /// Looks a user up by PIN alone, without a Location, unlike ValidateUser.
        /// </summary>
        public User GetUser(string UserPin) {
            return base.Channel.GetUser(UserPin);
        }
        
        public global::System.Threading.Tasks.Task<User> GetUserAsync(string UserPin) {
            return base.Channel.GetUserAsync(UserPin);
        }
        
        /// <summary>
        /// Sends a whole User object; the RequestResult reports the outcome as returned by the
        /// service.
        /// </summary>
        public RequestResult SetUserPermissions(User user) {
            return base.Channel.SetUserPermissions(user);
        }
        
        public global::System.Threading.Tasks.Task<RequestResult> SetUserPermissionsAsync(User user) {
            return base.Channel.SetUserPermissionsAsync(user);
        }
        
        /// <summary>
        /// The IN and OUT saves take different request types but both return SaveTicketResult.
        /// </summary>
        public SaveTicketResult SaveTicketIN(SaveTicketInfoIN data) {
            return base.Channel.SaveTicketIN(data);
        }
        
        public global::System.Threading.Tasks.Task<SaveTicketResult> SaveTicketINAsync(SaveTicketInfoIN data) {
            return base.Channel.SaveTicketINAsync(data);
        }
        
        public SaveTicketResult SaveTicketOUT(SaveTicketInfoOUT data) {
            return base.Channel.SaveTicketOUT(data);
        }
        
        public global::System.Threading.Tasks.Task<SaveTicketResult> SaveTicketOUTAsync(SaveTicketInfoOUT data) {
            return base.Channel.SaveTicketOUTAsync(data);
        }
        
        /// <summary>
        /// Images for one ticket, keyed by its Guid.
        /// </summary>
        public global::System.Collections.Generic.List<ImageData> GetImageDataByTicket(System.Guid TicketOID) {
            return base.Channel.GetImageDataByTicket(TicketOID);
        }
        
        public global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<ImageData>> GetImageDataByTicketAsync(System.Guid TicketOID) {
            return base.Channel.GetImageDataByTicketAsync(TicketOID);
        }
        
        /// <summary>
        /// Takes the same WeighInfo shape that GetWeighInfo returns.
        /// </summary>
        public global::System.Collections.Generic.List<ImageData> GetImageDataOutbound(WeighInfo wi) {
            return base.Channel.GetImageDataOutbound(wi);
        }
        
        public global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<ImageData>> GetImageDataOutboundAsync(WeighInfo wi) {
            return base.Channel.GetImageDataOutboundAsync(wi);
        }
        
        public global::System.Collections.Generic.List<Scale> GetScales(Location location) {
            return base.Channel.GetScales(location);
        }
        
        public global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<Scale>> GetScalesAsync(Location location) {
            return base.Channel.GetScalesAsync(location);
        }
        
        /// <summary>
        /// jobOid is a required Guid here, whereas InboundTruck.jobOid and JobDetails.jobId are
        /// nullable, so callers must unwrap them first.
        /// </summary>
        public Accumulations GetAccumulations(System.Guid jobOid, TimePeriod timePeriod) {
            return base.Channel.GetAccumulations(jobOid, timePeriod);
        }
        
        public global::System.Threading.Tasks.Task<Accumulations> GetAccumulationsAsync(System.Guid jobOid, TimePeriod timePeriod) {
            return base.Channel.GetAccumulationsAsync(jobOid, timePeriod);
        }
        
        /// <summary>
        /// Returns the service's bool result; a false return is separate from an exception thrown
        /// by the channel.
        /// </summary>
        public bool VoidJob(Job job, User user) {
            return base.Channel.VoidJob(job, user);
        }
        
        public global::System.Threading.Tasks.Task<bool> VoidJobAsync(Job job, User user) {
            return base.Channel.VoidJobAsync(job, user);
        }
        
        /// <summary>
        /// Fetches a configData from the service; this is separate from the AppConfig data read in
        /// ConfigureEndpoint.
        /// </summary>
        public configData GetConfigData() {
            return base.Channel.GetConfigData();
        }
        
        public global::System.Threading.Tasks.Task<configData> GetConfigDataAsync() {
            return base.Channel.GetConfigDataAsync();
        }
        
        /// <summary>
        /// Void operations still wait for the service's reply over this binding, so a failing log
        /// call throws like any other.
        /// </summary>
        public void WriteErrorLog(string logMessage, string addiInfo) {
            base.Channel.WriteErrorLog(logMessage, addiInfo);
        }
        
        public global::System.Threading.Tasks.Task WriteErrorLogAsync(string logMessage, string addiInfo) {
            return base.Channel.WriteErrorLogAsync(logMessage, addiInfo);
        }
        
        public void WriteInfoLog(string logMessage, string addiInfo) {
            base.Channel.WriteInfoLog(logMessage, addiInfo);
        }
        
        public global::System.Threading.Tasks.Task WriteInfoLogAsync(string logMessage, string addiInfo) {
            return base.Channel.WriteInfoLogAsync(logMessage, addiInfo);
        }
        
        /// <summary>
        /// BeginOpen and EndOpen are reached through an ICommunicationObject cast, and
        /// Task.Factory.FromAsync wraps the pair so opening the channel can be awaited. Virtual so
        /// a subclass can replace it.
        /// </summary>
        public virtual global::System.Threading.Tasks.Task OpenAsync() {
            return global::System.Threading.Tasks.Task.Factory.FromAsync(((global::System.ServiceModel.ICommunicationObject)(this)).BeginOpen(null, null), new System.Action<global::System.IAsyncResult>(((global::System.ServiceModel.ICommunicationObject)(this)).EndOpen));
        }
        
        /// <summary>
        /// The only supported value yields a BasicHttpBinding with all size limits raised; any
        /// other value, such as a cast integer, reaches the throw.
        /// </summary>
        private static global::System.ServiceModel.Channels.Binding GetBindingForEndpoint(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.BasicHttpBinding_IWRQDataService)) {
                global::System.ServiceModel.BasicHttpBinding result = new global::System.ServiceModel.BasicHttpBinding();
                // 2147483647 below is also int.MaxValue. WCF requires MaxBufferSize to equal
                // MaxReceivedMessageSize under the default buffered transfer mode, so the two must
                // change together.
                result.MaxBufferSize = int.MaxValue;
                // Max reader quotas lift the limits on string length, array length and nesting
                // depth, which large lists such as tickets or image data may need.
                result.ReaderQuotas = global::System.Xml.XmlDictionaryReaderQuotas.Max;
                result.MaxReceivedMessageSize = 2147483647;
                // Keeps HTTP cookies from earlier replies and sends them on later calls made
                // through the same client instance.
                result.AllowCookies = true;
                return result;
            }
            // The error text includes the enum value, e.g. "Could not find endpoint with name
            // '1'." for an undefined value 1.
            throw new System.InvalidOperationException(string.Format("Could not find endpoint with name \'{0}\'.", endpointConfiguration));
        }
        
        /// <summary>
        /// Gives a fixed address for the one enum value; every constructor that calls this also
        /// calls ConfigureEndpoint, which replaces it.
        /// </summary>
        private static global::System.ServiceModel.EndpointAddress GetEndpointAddress(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.BasicHttpBinding_IWRQDataService)) {
                return new global::System.ServiceModel.EndpointAddress("http://dataservice.example:8005/VELTEFENDataService.svc/service");
            }
            throw new System.InvalidOperationException(string.Format("Could not find endpoint with name \'{0}\'.", endpointConfiguration));
        }
        
        /// <summary>
        /// Both default helpers route through the enum-based methods, so the parameterless
        /// constructor gets exactly the same binding as the enum constructor.
        /// </summary>
        private static global::System.ServiceModel.Channels.Binding GetDefaultBinding() {
            return VELTEFENDataServiceClient.GetBindingForEndpoint(EndpointConfiguration.BasicHttpBinding_IWRQDataService);
        }
        
        private static global::System.ServiceModel.EndpointAddress GetDefaultEndpointAddress() {
            return VELTEFENDataServiceClient.GetEndpointAddress(EndpointConfiguration.BasicHttpBinding_IWRQDataService);
        }
        
        /// <summary>
        /// Has a single member; its name is used as Endpoint.Name and is the only value the binding
        /// and address helpers accept.
        /// </summary>
        public enum EndpointConfiguration {
            
            BasicHttpBinding_IWRQDataService,
        }
    }
}
