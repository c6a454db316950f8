' Declares the client-side contract for a remote SOAP SMS web service: one interface whose
' operations send messages, query account data and read received and delivery information, plus
' three enums the service exchanges as data contract values. Callers reach the service through a
' WCF channel or client built on INiksmsWebservice. They pass each operation its own request
' message object and get back a matching response object. The Action and ReplyAction strings, the
' contract ConfigurationName and the enum member names all travel on the wire or into
' configuration, so each must match the service exactly.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Namespace NiksmsWebservice
    
    ''' <summary>
    ''' WCF builds the client proxy from this contract. ConfigurationName is the contract name that
    ''' client endpoint entries in the application configuration must reference, so renaming it
    ''' detaches those entries. Every operation is a blocking request-reply call in message style:
    ''' one request object in, one response object out.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="NiksmsWebservice.INiksmsWebservice")>  _
    Public Interface INiksmsWebservice
        
        ''' <summary>
        ''' Action is the SOAP action WCF sends with this call, and the service dispatches on it.
        ''' ReplyAction names the action expected on the reply. Each operation below carries its own
        ''' distinct pair.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GroupSms", ReplyAction:="http://tempuri.org/INiksmsWebservice/GroupSmsResponse")>  _
        Function GroupSms(ByVal request As SMSQueue.NiksmsWebservice.GroupSmsRequest) As SMSQueue.NiksmsWebservice.GroupSmsResponse
        
        ''' <summary>
        ''' Despite the prefix, this contract method blocks like GroupSms. Whatever differs lies in
        ''' the request type and the service's handling, not in how the client invokes it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/AsyncGroupSms", ReplyAction:="http://tempuri.org/INiksmsWebservice/AsyncGroupSmsResponse")>  _
        Function AsyncGroupSms(ByVal request As SMSQueue.NiksmsWebservice.AsyncGroupSmsRequest) As SMSQueue.NiksmsWebservice.AsyncGroupSmsResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GroupSmsWithPattern", ReplyAction:="http://tempuri.org/INiksmsWebservice/GroupSmsWithPatternResponse")>  _
        Function GroupSmsWithPattern(ByVal request As SMSQueue.NiksmsWebservice.GroupSmsWithPatternRequest) As SMSQueue.NiksmsWebservice.GroupSmsWithPatternResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/AsyncGroupSmsWithPattern", ReplyAction:="http://tempuri.org/INiksmsWebservice/AsyncGroupSmsWithPatternResponse")>  _
        Function AsyncGroupSmsWithPattern(ByVal request As SMSQueue.NiksmsWebservice.AsyncGroupSmsWithPatternRequest) As SMSQueue.NiksmsWebservice.AsyncGroupSmsWithPatternResponse
        
        ''' <summary>
        ''' PtpSms and AsyncPtpSms form a third send pair alongside GroupSms and
        ''' GroupSmsWithPattern, each with its own request and response types.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/PtpSms", ReplyAction:="http://tempuri.org/INiksmsWebservice/PtpSmsResponse")>  _
        Function PtpSms(ByVal request As SMSQueue.NiksmsWebservice.PtpSmsRequest) As SMSQueue.NiksmsWebservice.PtpSmsResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/AsyncPtpSms", ReplyAction:="http://tempuri.org/INiksmsWebservice/AsyncPtpSmsResponse")>  _
        Function AsyncPtpSms(ByVal request As SMSQueue.NiksmsWebservice.AsyncPtpSmsRequest) As SMSQueue.NiksmsWebservice.AsyncPtpSmsResponse
        
        ''' <summary>
        ''' Each operation has its own request type, so changing one operation's request shape never
        ''' alters another operation's message.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetCredit", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetCreditResponse")>  _
        Function GetCredit(ByVal request As SMSQueue.NiksmsWebservice.GetCreditRequest) As SMSQueue.NiksmsWebservice.GetCreditResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetDiscountCredit", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetDiscountCreditResponse")>  _
        Function GetDiscountCredit(ByVal request As SMSQueue.NiksmsWebservice.GetDiscountCreditRequest) As SMSQueue.NiksmsWebservice.GetDiscountCreditResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetPanelExpireDate", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetPanelExpireDateResponse")>  _
        Function GetPanelExpireDate(ByVal request As SMSQueue.NiksmsWebservice.GetPanelExpireDateRequest) As SMSQueue.NiksmsWebservice.GetPanelExpireDateResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetReceiveSms", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetReceiveSmsResponse")>  _
        Function GetReceiveSms(ByVal request As SMSQueue.NiksmsWebservice.GetReceiveSmsRequest) As SMSQueue.NiksmsWebservice.GetReceiveSmsResponse
        
        ''' <summary>
        ''' By name this pairs with GetReceiveSms, but the contract imposes no call order between
        ''' them, so any sequencing is the caller's responsibility.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/ResetReceiveSmsVisitedStatus", ReplyAction:="http://tempuri.org/INiksmsWebservice/ResetReceiveSmsVisitedStatusResponse")>  _
        Function ResetReceiveSmsVisitedStatus(ByVal request As SMSQueue.NiksmsWebservice.ResetReceiveSmsVisitedStatusRequest) As SMSQueue.NiksmsWebservice.ResetReceiveSmsVisitedStatusResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetSmsDelivery", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetSmsDeliveryResponse")>  _
        Function GetSmsDelivery(ByVal request As SMSQueue.NiksmsWebservice.GetSmsDeliveryRequest) As SMSQueue.NiksmsWebservice.GetSmsDeliveryResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetSmsDeliveryWithClientId", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetSmsDeliveryWithClientIdResponse")>  _
        Function GetSmsDeliveryWithClientId(ByVal request As SMSQueue.NiksmsWebservice.GetSmsDeliveryWithClientIdRequest) As SMSQueue.NiksmsWebservice.GetSmsDeliveryWithClientIdResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetServertime", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetServertimeResponse")>  _
        Function GetServertime(ByVal request As SMSQueue.NiksmsWebservice.GetServertimeRequest) As SMSQueue.NiksmsWebservice.GetServertimeResponse
        
        ''' <summary>
        ''' To add a service operation, add another OperationContract method here with its own
        ''' unique Action string, since WCF dispatches by action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/INiksmsWebservice/GetSenderNumbers", ReplyAction:="http://tempuri.org/INiksmsWebservice/GetSenderNumbersResponse")>  _
        Function GetSenderNumbers(ByVal request As SMSQueue.NiksmsWebservice.GetSenderNumbersRequest) As SMSQueue.NiksmsWebservice.GetSenderNumbersResponse
    End Interface
    
    ''' <summary>
    ''' DataContractSerializer writes an EnumMember that has no explicit Value as the member name,
    ''' not the integer. These names are therefore the wire format, and renaming any member breaks
    ''' exchange with the service. The DataContract Name and Namespace must also match the service's
    ''' XML type for values to deserialize.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="OperatorSmsSendType", [Namespace]:="http://tempuri.org/")>  _
    Public Enum OperatorSmsSendType As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Normal = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AudioMessageMinute = 1
        
        ''' <summary>
        ''' Member names such as AudioMessageSecod are the exact strings the service sends, so they
        ''' stay as they stand.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AudioMessageSecod = 2
    End Enum
    
    ''' <summary>
    ''' Successful is the only zero value, and the remaining 19 members each name a distinct
    ''' outcome. The integer values matter only inside this process, because serialization uses the
    ''' names.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="SmsReturn", [Namespace]:="http://tempuri.org/")>  _
    Public Enum SmsReturn As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Successful = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        UnknownError = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InsufficientCredit = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ForbiddenHours = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Filtered = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NoFilters = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PrivateNumberIsDisable = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ArgumentIsNullOrIncorrect = 7
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        MessageBodyIsNullOrEmpty = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PrivateNumberIsIncorrect = 9
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ReceptionNumberIsIncorrect = 10
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SentTypeIsIncorrect = 11
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Warning = 12
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PanelIsBlocked = 13
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SiteUpdating = 14
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AudioMessageNotAllowed = 15
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AudioMessageFileSizeNotAllowed = 16
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PanelExpired = 17
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InvalidUserNameOrPass = 18
        
        ''' <summary>
        ''' Receiving a name not listed in this enum makes deserialization throw rather than fall
        ''' back to a default, so any new service-side code needs a matching member added here.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        UserIsWaitForApprove = 19
    End Enum
    
    ''' <summary>
    ''' Status values run contiguously from NotFound at 0 to NotDeliveredLineIsBusy at 22, so
    ''' casting any integer in that range lands on a named member. As with the other enums, the
    ''' serialized form is the member name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="SmsStatus", [Namespace]:="http://tempuri.org/")>  _
    Public Enum SmsStatus As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotFound = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DoNotSend = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InQueue = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Sent = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InsufficientCredit = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Block = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliverdSmsAdvertisingBlock = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliverdBlackList = 7
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliverdDelay = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliverdCanceled = 9
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliverdNoViber = 10
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliverdFiltering = 11
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        WaitingForRecheckInOprator = 12
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        OpratorFault = 13
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliveredBlocked = 14
        
        ''' <summary>
        ''' SendedButStatusNotUpdated sits among the not-delivered codes, yet its name describes a
        ''' sent message. Code that sorts statuses into success and failure should check members one
        ''' by one rather than by numeric range.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SendedButStatusNotUpdated = 15
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliveredDuplicate = 16
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliveredBlockPanel = 17
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliveredUnknownNumber = 18
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        WaitingForDeliveryBeforeSend = 19
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliveredUnAccessible = 20
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliveredNotAnswered = 21
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotDeliveredLineIsBusy = 22
    End Enum
    
End Namespace
