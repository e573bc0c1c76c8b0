namespace wcfDataService {
    using System.Runtime.Serialization;
    using System;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name="TimePeriod", Namespace="http://schemas.datacontract.org/2004/07/NORLANIA.WRQDTO.Models.ScaleApp")]
    public enum TimePeriod : int {
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        DAY = 0,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        WEEK = 1,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        MONTH = 2,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        YEAR = 3,
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="wcfDataService.IWRQDataService")]
    public interface IWRQDataService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetWeighInfo", ReplyAction="http://tempuri.org/IWRQDataService/GetWeighInfoResponse")]
        WeighInfo GetWeighInfo(Hauler hauler, Truck truck);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetWeighInfo", ReplyAction="http://tempuri.org/IWRQDataService/GetWeighInfoResponse")]
        System.Threading.Tasks.Task<WeighInfo> GetWeighInfoAsync(Hauler hauler, Truck truck);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetDataCollections", ReplyAction="http://tempuri.org/IWRQDataService/GetDataCollectionsResponse")]
        DataCollections GetDataCollections(Location Location);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetDataCollections", ReplyAction="http://tempuri.org/IWRQDataService/GetDataCollectionsResponse")]
        System.Threading.Tasks.Task<DataCollections> GetDataCollectionsAsync(Location Location);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetAllTickets", ReplyAction="http://tempuri.org/IWRQDataService/GetAllTicketsResponse")]
        System.Collections.Generic.List<Ticket> GetAllTickets(Location Location, System.DateTime StartDate, System.DateTime EndDate);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetAllTickets", ReplyAction="http://tempuri.org/IWRQDataService/GetAllTicketsResponse")]
        System.Threading.Tasks.Task<System.Collections.Generic.List<Ticket>> GetAllTicketsAsync(Location Location, System.DateTime StartDate, System.DateTime EndDate);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetInYardTickets", ReplyAction="http://tempuri.org/IWRQDataService/GetInYardTicketsResponse")]
        System.Collections.Generic.List<Ticket> GetInYardTickets(Location Location);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetInYardTickets", ReplyAction="http://tempuri.org/IWRQDataService/GetInYardTicketsResponse")]
        System.Threading.Tasks.Task<System.Collections.Generic.List<Ticket>> GetInYardTicketsAsync(Location Location);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/ValidateUser", ReplyAction="http://tempuri.org/IWRQDataService/ValidateUserResponse")]
        LoginInfo ValidateUser(Location Location, string UserPin);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/ValidateUser", ReplyAction="http://tempuri.org/IWRQDataService/ValidateUserResponse")]
        System.Threading.Tasks.Task<LoginInfo> ValidateUserAsync(Location Location, string UserPin);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetLocations", ReplyAction="http://tempuri.org/IWRQDataService/GetLocationsResponse")]
        System.Collections.Generic.List<Location> GetLocations();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetLocations", ReplyAction="http://tempuri.org/IWRQDataService/GetLocationsResponse")]
        System.Threading.Tasks.Task<System.Collections.Generic.List<Location>> GetLocationsAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetAllUsers", ReplyAction="http://tempuri.org/IWRQDataService/GetAllUsersResponse")]
        System.Collections.Generic.List<User> GetAllUsers();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetAllUsers", ReplyAction="http://tempuri.org/IWRQDataService/GetAllUsersResponse")]
        System.Threading.Tasks.Task<System.Collections.Generic.List<User>> GetAllUsersAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetUser", ReplyAction="http://tempuri.org/IWRQDataService/GetUserResponse")]
        User GetUser(string UserPin);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetUser", ReplyAction="http://tempuri.org/IWRQDataService/GetUserResponse")]
        System.Threading.Tasks.Task<User> GetUserAsync(string UserPin);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/SetUserPermissions", ReplyAction="http://tempuri.org/IWRQDataService/SetUserPermissionsResponse")]
        RequestResult SetUserPermissions(User user);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/SetUserPermissions", ReplyAction="http://tempuri.org/IWRQDataService/SetUserPermissionsResponse")]
        System.Threading.Tasks.Task<RequestResult> SetUserPermissionsAsync(User user);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/SaveTicketIN", ReplyAction="http://tempuri.org/IWRQDataService/SaveTicketINResponse")]
        SaveTicketResult SaveTicketIN(SaveTicketInfoIN data);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/SaveTicketIN", ReplyAction="http://tempuri.org/IWRQDataService/SaveTicketINResponse")]
        System.Threading.Tasks.Task<SaveTicketResult> SaveTicketINAsync(SaveTicketInfoIN data);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/SaveTicketOUT", ReplyAction="http://tempuri.org/IWRQDataService/SaveTicketOUTResponse")]
        SaveTicketResult SaveTicketOUT(SaveTicketInfoOUT data);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/SaveTicketOUT", ReplyAction="http://tempuri.org/IWRQDataService/SaveTicketOUTResponse")]
        System.Threading.Tasks.Task<SaveTicketResult> SaveTicketOUTAsync(SaveTicketInfoOUT data);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetImageDataByTicket", ReplyAction="http://tempuri.org/IWRQDataService/GetImageDataByTicketResponse")]
        System.Collections.Generic.List<ImageData> GetImageDataByTicket(System.Guid TicketOID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetImageDataByTicket", ReplyAction="http://tempuri.org/IWRQDataService/GetImageDataByTicketResponse")]
        System.Threading.Tasks.Task<System.Collections.Generic.List<ImageData>> GetImageDataByTicketAsync(System.Guid TicketOID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetImageDataOutbound", ReplyAction="http://tempuri.org/IWRQDataService/GetImageDataOutboundResponse")]
        System.Collections.Generic.List<ImageData> GetImageDataOutbound(WeighInfo wi);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetImageDataOutbound", ReplyAction="http://tempuri.org/IWRQDataService/GetImageDataOutboundResponse")]
        System.Threading.Tasks.Task<System.Collections.Generic.List<ImageData>> GetImageDataOutboundAsync(WeighInfo wi);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetScales", ReplyAction="http://tempuri.org/IWRQDataService/GetScalesResponse")]
        System.Collections.Generic.List<Scale> GetScales(Location location);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetScales", ReplyAction="http://tempuri.org/IWRQDataService/GetScalesResponse")]
        System.Threading.Tasks.Task<System.Collections.Generic.List<Scale>> GetScalesAsync(Location location);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetAccumulations", ReplyAction="http://tempuri.org/IWRQDataService/GetAccumulationsResponse")]
        Accumulations GetAccumulations(System.Guid jobOid, TimePeriod timePeriod);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetAccumulations", ReplyAction="http://tempuri.org/IWRQDataService/GetAccumulationsResponse")]
        System.Threading.Tasks.Task<Accumulations> GetAccumulationsAsync(System.Guid jobOid, TimePeriod timePeriod);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/VoidJob", ReplyAction="http://tempuri.org/IWRQDataService/VoidJobResponse")]
        bool VoidJob(Job job, User user);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/VoidJob", ReplyAction="http://tempuri.org/IWRQDataService/VoidJobResponse")]
        System.Threading.Tasks.Task<bool> VoidJobAsync(Job job, User user);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetConfigData", ReplyAction="http://tempuri.org/IWRQDataService/GetConfigDataResponse")]
        configData GetConfigData();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/GetConfigData", ReplyAction="http://tempuri.org/IWRQDataService/GetConfigDataResponse")]
        System.Threading.Tasks.Task<configData> GetConfigDataAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/WriteErrorLog", ReplyAction="http://tempuri.org/IWRQDataService/WriteErrorLogResponse")]
        void WriteErrorLog(string logMessage, string addiInfo);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/WriteErrorLog", ReplyAction="http://tempuri.org/IWRQDataService/WriteErrorLogResponse")]
        System.Threading.Tasks.Task WriteErrorLogAsync(string logMessage, string addiInfo);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/WriteInfoLog", ReplyAction="http://tempuri.org/IWRQDataService/WriteInfoLogResponse")]
        void WriteInfoLog(string logMessage, string addiInfo);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWRQDataService/WriteInfoLog", ReplyAction="http://tempuri.org/IWRQDataService/WriteInfoLogResponse")]
        System.Threading.Tasks.Task WriteInfoLogAsync(string logMessage, string addiInfo);
    }
}
