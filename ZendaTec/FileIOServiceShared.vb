' Declares two WCF contracts whose operations use protobuf-net serialization through
' ProtoBehavior. The callback interface offers most notifications twice: as a one-way send and as
' a request-reply variant that returns a string. The UDP contract accepts file task requests one
' way, and its ServiceKnownType entries list the concrete types its messages may carry.
#Region "Imports"

Imports System
Imports System.ServiceModel
Imports ProtoBuf
Imports FileWindow
Imports System.Windows.Automation
Imports DorleTra

#End Region

''' <summary>
''' Callback contract for status, command and license traffic, with each operation's serializer
''' chosen per operation by ProtoBehavior.
''' </summary>
Public Interface ISPIStatusCallback

    ''' <summary>
    ''' A one-way call returns as soon as the message is sent, so the sender gets no result and no
    ''' fault from the receiver.
    ''' </summary>
    <OperationContract(IsOneWay:=True), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Sub CallbackObjectChanged(ByVal ObjectChange As ObjectChange, ByVal ComServiceId As Guid)
    ''' <summary>
    ''' The WithReply form blocks the caller until the receiver returns its string.
    ''' </summary>
    <OperationContract(), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Function CallbackObjectChangedWithReply(ByVal ObjectChange As ObjectChange, byval ComServiceId As Guid) As String
    <OperationContract(IsOneWay:=True), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Sub CallbackStatusPublisherRequest(ByVal StatusNeedChangeInfo As PublisherRequest)
    <OperationContract(), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Function CallbackStatusPublisherRequestWithReply(ByVal StatusNeedChangeInfo As PublisherRequest) As String

    <OperationContract(IsOneWay:=True), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Sub CallbackStatusPackages(ByVal StatusPackages() As StatusPackage, ByVal ComServiceId As Guid)
    <OperationContract(), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Function CallbackStatusPackagesWithReply(ByVal StatusPackages() As StatusPackage, ByVal ComServiceId As Guid) As String
    <OperationContract(IsOneWay:=True), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Sub CallbackCommand(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid)
    <OperationContract(), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Function CallbackCommandWithReply(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) As String

    <OperationContract(IsOneWay:=True), ProtoBuf.ServiceModel.ProtoBehavior()> _
   Sub CallbackCommandCompleted(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid)
    <OperationContract(), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Function CallbackCommandCompletedWithReply(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) As String

    ''' <summary>
    ''' Request-reply: the caller waits for the LicenseUpdate that the receiver returns.
    ''' </summary>
    <OperationContract(IsOneWay:=False), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Function CallbackLicenseUpdate(ByVal ServiceLicenses As LicenseUpdate) As LicenseUpdate

    <OperationContract(IsOneWay:=False), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Function MergeConfigCallback(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData

End Interface


''' <summary>
''' Known types let the serializer accept these listed concrete types where message members are
''' declared more generally.
''' </summary>
<ServiceContract(Namespace:="http://vendor.example/FileIOService")> _
<ServiceKnownType(GetType(ShellObject))> _
<ServiceKnownType(GetType(SPISQLServer))> _
<ServiceKnownType(GetType(MELRADEXSqlBackupFile))> _
<ServiceKnownType(GetType(MELRADEXSqlDatabase))> _
<ServiceKnownType(GetType(SqlFileItem))> _
<ServiceKnownType(GetType(CloudObject))> _
Public Interface IUdpFileIOService

    ''' <summary>
    ''' One-way, so the requester gets no reply from this call.
    ''' </summary>
    <OperationContract(IsOneWay:=True), ProtoBuf.ServiceModel.ProtoBehavior()> _
    Sub UdpFileIORequest(ByVal Request As FileTaskRequest)
End Interface
