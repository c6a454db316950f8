Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

' The rest of the Niksms service reference (Reference.vb holds the contract and its enums): the client, the data
' contracts and the request/response messages that the contract names, written from their callers. The endpoint
' (binding and address) is the client endpoint of app.config.
Namespace NiksmsWebservice

#Region "Client"
    ''' <summary>
    ''' Client of the Niksms web service. The endpoint comes from the application configuration (contract
    ''' NiksmsWebservice.INiksmsWebservice).
    ''' </summary>
    Partial Public Class NiksmsWebserviceClient
        Inherits System.ServiceModel.ClientBase(Of SMSQueue.NiksmsWebservice.INiksmsWebservice)

        ''' <summary>
        ''' The parameterless constructor lets ClientBase take the client endpoint that the
        ''' configuration lists for the INiksmsWebservice contract; with none, or with more than
        ''' one, construction fails.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Picks the endpoint by its name in the configuration's client section, for when several
        ''' endpoints serve the contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        ''' <summary>Sends one text to the numbers of the model; the result carries the id the service gave it.</summary>
        Public Function GroupSms(ByVal security As SMSQueue.NiksmsWebservice.AuthenticationModel, ByVal model As SMSQueue.NiksmsWebservice.GroupSmsModel) As SMSQueue.NiksmsWebservice.ReturnSmsModel
            ' GroupSms wraps its arguments twice: the body object holds security and model, and
            ' the request holds that body as its only body element.
            Dim inValue As New SMSQueue.NiksmsWebservice.GroupSmsRequest(New SMSQueue.NiksmsWebservice.GroupSmsRequestBody(security, model))
            ' Channel is the proxy for INiksmsWebservice that ClientBase opens on first use;
            ' faults and communication errors are not caught here and reach the caller as
            ' exceptions.
            Dim retVal As SMSQueue.NiksmsWebservice.GroupSmsResponse = MyBase.Channel.GroupSms(inValue)
            ' The result element is optional in the answer (EmitDefaultValue False), so an answer
            ' without it gives the caller Nothing rather than a model.
            Return retVal.Body.GroupSmsResult
        End Function
    End Class
#End Region

#Region "Data contracts"
    <System.Runtime.Serialization.DataContractAttribute(Name:="GroupSmsModel", [Namespace]:="http://tempuri.org/")>
    Partial Public Class GroupSmsModel
        ''' <summary>
        ''' Message has no Order, so the serializer writes it before the ordered members;
        ''' SenderNumber, Numbers, SendType, SendOn and YourMessageId then follow by Order. A member
        ''' left as Nothing is omitted from the XML rather than sent empty.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> Public Property Message As String
        <DataMember(EmitDefaultValue:=False, Order:=1)> Public Property SenderNumber As String
        <DataMember(EmitDefaultValue:=False, Order:=2)> Public Property Numbers As SMSQueue.NiksmsWebservice.ArrayOfString
        ''' <summary>
        ''' SendType and SendOn are IsRequired, so they are always written; a SendOn never set goes
        ''' out as Date's default value.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=3)> Public Property SendType As SMSQueue.NiksmsWebservice.OperatorSmsSendType
        <DataMember(IsRequired:=True, Order:=4)> Public Property SendOn As Date
        ''' <summary>
        ''' Optional list of ids; when it is Nothing, no element is sent.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False, Order:=5)> Public Property YourMessageId As SMSQueue.NiksmsWebservice.ArrayOfLong
    End Class

    ''' <summary>The answer to a send: the id the service gave the message.</summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="ReturnSmsModel", [Namespace]:="http://tempuri.org/")>
    Partial Public Class ReturnSmsModel
        ''' <summary>
        ''' Id is IsRequired, so reading an answer that has no Id element fails with a serialization
        ''' error rather than leaving Id at 0.
        ''' </summary>
        <DataMember(IsRequired:=True)> Public Property Id As Long
    End Class

    ''' <summary>
    ''' A List(Of String) that the serializer writes as an ArrayOfString element, with one child
    ''' element named "string" for each item, in the namespace of the other contracts.
    ''' </summary>
    <System.Runtime.Serialization.CollectionDataContractAttribute(Name:="ArrayOfString", [Namespace]:="http://tempuri.org/", ItemName:="string")>
    Public Class ArrayOfString
        Inherits System.Collections.Generic.List(Of String)
    End Class

    ''' <summary>
    ''' The same shape for numbers: an ArrayOfLong element with one "long" child per item.
    ''' </summary>
    <System.Runtime.Serialization.CollectionDataContractAttribute(Name:="ArrayOfLong", [Namespace]:="http://tempuri.org/", ItemName:="long")>
    Public Class ArrayOfLong
        Inherits System.Collections.Generic.List(Of Long)
    End Class
#End Region

#Region "GroupSms messages"
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)>
    Partial Public Class GroupSmsRequest
        ''' <summary>
        ''' Because the message is not wrapped, this member alone fills the SOAP body, as the
        ''' element GroupSms; the fields of the body object become its children.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GroupSms", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As SMSQueue.NiksmsWebservice.GroupSmsRequestBody

        ''' <summary>
        ''' Lets the message be created empty and its Body set afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The constructor GroupSms uses, with the body already built.
        ''' </summary>
        Public Sub New(ByVal Body As SMSQueue.NiksmsWebservice.GroupSmsRequestBody)
            MyBase.New()
            Me.Body = Body
        End Sub
    End Class

    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>
    Partial Public Class GroupSmsRequestBody
        ''' <summary>
        ''' Order 0 and 1 put security before model inside the GroupSms element; either one left as
        ''' Nothing is omitted from the XML.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False, Order:=0)> Public security As SMSQueue.NiksmsWebservice.AuthenticationModel
        <DataMember(EmitDefaultValue:=False, Order:=1)> Public model As SMSQueue.NiksmsWebservice.GroupSmsModel

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Fills both parts in one step; GroupSms passes its own arguments straight through.
        ''' </summary>
        Public Sub New(ByVal security As SMSQueue.NiksmsWebservice.AuthenticationModel, ByVal model As SMSQueue.NiksmsWebservice.GroupSmsModel)
            MyBase.New()
            Me.security = security
            Me.model = model
        End Sub
    End Class

    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)>
    Partial Public Class GroupSmsResponse
        ''' <summary>
        ''' On the answer, the SOAP body is the element GroupSmsResponse; GroupSms reads the result
        ''' from Body.GroupSmsResult.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GroupSmsResponse", [Namespace]:="http://tempuri.org/", Order:=0)>
        Public Body As SMSQueue.NiksmsWebservice.GroupSmsResponseBody
    End Class

    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>
    Partial Public Class GroupSmsResponseBody
        ''' <summary>
        ''' The service's ReturnSmsModel, or Nothing when the answer omits it.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False, Order:=0)> Public GroupSmsResult As SMSQueue.NiksmsWebservice.ReturnSmsModel
    End Class
#End Region

#Region "Messages of the operations the program does not call"
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class AsyncGroupSmsRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class AsyncGroupSmsResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GroupSmsWithPatternRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GroupSmsWithPatternResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class AsyncGroupSmsWithPatternRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class AsyncGroupSmsWithPatternResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class PtpSmsRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class PtpSmsResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class AsyncPtpSmsRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class AsyncPtpSmsResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetCreditRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetCreditResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetDiscountCreditRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetDiscountCreditResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetPanelExpireDateRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetPanelExpireDateResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetReceiveSmsRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetReceiveSmsResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class ResetReceiveSmsVisitedStatusRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class ResetReceiveSmsVisitedStatusResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetSmsDeliveryRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetSmsDeliveryResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetSmsDeliveryWithClientIdRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetSmsDeliveryWithClientIdResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetServertimeRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetServertimeResponse
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetSenderNumbersRequest
    End Class
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> Partial Public Class GetSenderNumbersResponse
    End Class
#End Region

End Namespace
