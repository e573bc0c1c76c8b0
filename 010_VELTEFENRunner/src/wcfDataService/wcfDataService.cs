namespace wcfDataService {
    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "Ticket", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Ticket {
        [System.Runtime.Serialization.DataMember]
        public Customer Customer {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public double Gross {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public Hauler Hauler {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Collections.Generic.List<ImageData> ImageData {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public double Net {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public Product Product {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public Scale Scale {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public double Tare {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid TicketOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Nullable<System.DateTime> Ticket_Date {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string Ticket_Number {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Nullable<System.DateTime> Time_In {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Nullable<System.DateTime> Time_Out {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string TransType {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public Truck Truck {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool isFirstPass {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "Customer", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Customer {
        [System.Runtime.Serialization.DataMember]
        public System.Nullable<System.Guid> CompanyOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid CustomerOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _customer {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _customerDescription {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "Product", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Product {
        [System.Runtime.Serialization.DataMember]
        public System.Guid ProductOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _productDescription {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _products {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "ImageData", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class ImageData {
        [System.Runtime.Serialization.DataMember]
        public string Base64 {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string CameraId {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.DateTime ImageDateTime {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string ImageDescription {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string TicketNumber {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string TruckId {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool isInbound {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "LoginInfo", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class LoginInfo {
        [System.Runtime.Serialization.DataMember]
        public string Message {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _LoginID {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool isValidUser {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public User user {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "User", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class User {
        [System.Runtime.Serialization.DataMember]
        public string ID {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Collections.Generic.List<Location> Locations {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string Name {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid UserOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public Permissions userPermissions {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "Permissions", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class Permissions {
        [System.Runtime.Serialization.DataMember]
        public bool CanSetGross {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool CanSetNet {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool CanSetTare {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool CanSetTotal {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool IsHasAllPermissions {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool isAdmin {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "RequestResult", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class RequestResult {
        [System.Runtime.Serialization.DataMember]
        public string Message {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool isError {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "SaveTicketInfoIN", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class SaveTicketInfoIN {
        [System.Runtime.Serialization.DataMember]
        public bool ResetToInYard {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid _brokerOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid _customerOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid _haulerOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.DateTime _inTime {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _jobComments {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid _jobOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _jobPONumber {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid _productOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public Scale _scale {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public double _tare {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string _truckNotes {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid _truckOid {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid _userOid {
            get;
            set;
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContract(Name = "SaveTicketResult", Namespace = "http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public class SaveTicketResult {
        [System.Runtime.Serialization.DataMember]
        public string Message {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public string TicketNumber {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public System.Guid TicketOID {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool isError {
            get;
            set;
        }
        [System.Runtime.Serialization.DataMember]
        public bool isInbound {
            get;
            set;
        }
    }
}
