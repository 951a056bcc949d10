' Stands in for the product's WCF services (file IO, status, journal), which this code talks to but does not hold.
' Start() hosts each on loopback net.tcp (SecurityMode None) on a free port; clients open duplex channels to the
' addresses with Binding().
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel

Public Class WcfStandIn
  Implements IDisposable

  Public ReadOnly FileIO As New FileIOServiceStandIn
  Public ReadOnly Status As New StatusServiceStandIn
  Public ReadOnly Jrnl As New JrnlServiceStandIn
  Public Property FileIOAddress As EndpointAddress
  Public Property StatusAddress As EndpointAddress
  Public Property JrnlAddress As EndpointAddress
  Private ReadOnly Hosts As New List(Of ServiceHost)
  Friend Shared ReadOnly Started As Date = Date.UtcNow

  ''' <summary>The binding the stand-in listens with; clients use the same.</summary>
  Public Shared Function Binding() As NetTcpBinding
    Return New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = 64 * 1024 * 1024}
  End Function

  ''' <summary>Hosts the three services, each on a free loopback port.</summary>
  Public Shared Function Start() As WcfStandIn
    Dim S As New WcfStandIn
    S.FileIOAddress = S.Host(S.FileIO, GetType(ZendaTec.IFileIOService), "FileIOService")
    S.StatusAddress = S.Host(S.Status, GetType(ZendaTec.ISPIStatus), "MELRADEXStatus")
    S.JrnlAddress = S.Host(S.Jrnl, GetType(ZendaTec.ISPIFileJrnl), "MELRADEXFileJrnl")
    Return S
  End Function

  Private Function Host(Service As Object, Contract As Type, Path As String) As EndpointAddress
    Dim Free As New TcpListener(IPAddress.Loopback, 0)
    Free.Start()
    Dim Port As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
    Free.Stop()
    Dim Address As New Uri(String.Format("net.tcp://127.0.0.1:{0}/{1}", Port, Path))
    Dim H As New ServiceHost(Service)
    H.AddServiceEndpoint(Contract, Binding(), Address)
    H.Open()
    Hosts.Add(H)
    Return New EndpointAddress(Address)
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    For Each H As ServiceHost In Hosts
      H.Abort()
    Next
    Hosts.Clear()
  End Sub
End Class

''' <summary>Calls each registered callback; one whose channel is gone is dropped.</summary>
Friend Module Callbacks
  Sub Send(Of T)(Targets As Dictionary(Of Guid, T), Action As Action(Of Guid, T))
    Dim Copy As KeyValuePair(Of Guid, T)()
    SyncLock Targets
      Copy = Targets.ToArray()
    End SyncLock
    For Each Target As KeyValuePair(Of Guid, T) In Copy
      Try
        Action(Target.Key, Target.Value)
      Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException
        SyncLock Targets
          Targets.Remove(Target.Key)
        End SyncLock
      End Try
    Next
  End Sub

  Function Caller(Of T)() As T
    Return OperationContext.Current.GetCallbackChannel(Of T)()
  End Function
End Module
