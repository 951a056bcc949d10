Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports ProtoBuf.ServiceModel

''' <summary>
''' Service interface to allow service to call back into clients
''' </summary>
''' <remarks></remarks>
Public Interface IFileIOCallback

    'Note this method doesn't need a reply since clients don't support sending a FileIORequest
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub FileIOResponse(ByVal Request As FileTaskRequest)

    ''' <summary>
    ''' Two-way twin of FileIOResponse. The service waits for the client's FileTaskRequestReply, and
    ''' a client-side fault comes back to it instead of being lost as it would be with the one-way
    ''' form.
    ''' </summary>
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function FileIOResponseWithReply(ByVal Request As FileTaskRequest) _
        As FileTaskRequestReply

    'In the hosted service connection scenario, FileIORequests can be from Hub to Scheduler etc.
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub FileIORequestViaCallback(ByVal Request As FileTaskRequest)
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function FileIORequestViaCallbackWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply

    'Browse using a callback
    <OperationContract(IsOneWay:=True)> Sub BrowseResponse(ByVal BrowseRequest As BrowseRequest)     'FileIORequest is also used here
    ''' <summary>
    ''' Neither browse callback carries ProtoBehavior, so BrowseRequest is sent with the default
    ''' data contract serializer, not protobuf-net.
    ''' </summary>
    <OperationContract(IsOneWay:=False)> Function BrowseResponseWithReply(ByVal BrowseRequest As BrowseRequest) As FileTaskRequestReply     'FileIORequest is also used here

    'Permit antivirus package to detect storage providers via callback
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub CallbackConnectionStatus(ByVal ConnectionStatus As ConnectionStatus)
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function CallbackConnectionStatusWithReply(ByVal ConnectionStatus As ConnectionStatus) As ConnectionStatus

    'Monitor progress of a copy block task (e.g. FileFileSystem backups) via callback
    <OperationContract(IsOneWay:=True)> Sub CallbackPingCopyBlockTask(ByVal TaskId As Guid)
    ''' <summary>
    ''' Returns a String, so unlike the one-way ping the caller learns that the client received it.
    ''' </summary>
    <OperationContract(IsOneWay:=False)> Function CallbackPingCopyBlockTaskWithReply(ByVal TaskId As Guid) As String


End Interface
