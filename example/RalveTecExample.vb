Imports System.ServiceModel
Imports DorleTra
Imports RalveTec
Imports WcfServices
Imports ZendaTec

Module RalveTecExample
  ''' <summary>The status bus joined to the status service (its stand-in on loopback): status published comes back to the subscriber.</summary>
  Sub Run(Common As MELRADEXCommon)
    Using Server As WcfStandIn = WcfStandIn.Start()
      ' The InstanceContext routes the service's duplex callbacks to
      ' MELRADEXStatusBus.CallbackStatus.
      Dim Proxy As ISPIStatus = New DuplexChannelFactory(Of ISPIStatus)(New InstanceContext(MELRADEXStatusBus.CallbackStatus), WcfStandIn.Binding(), Server.StatusAddress).CreateChannel()
      ' Both pointers must be set before the bus's Subscribe and Publish, because those calls go
      ' through them to the proxy.
      MELRADEXStatusBus.ptrSubscribe = AddressOf Proxy.Subscribe
      MELRADEXStatusBus.ptrPublish = AddressOf Proxy.Publish
      Dim Arrived As New Threading.ManualResetEventSlim
      ' The handler reads Pkgs(0), so it needs at least one package, and it signals Arrived.
      MELRADEXStatusBus.ptrCallbackStatusPackages = Sub(Pkgs, Id)
                                                      Console.WriteLine("Status package for job {0} with {1} lock(s)", Pkgs(0).JobId, Pkgs(0).LockStatuses.Length)
                                                      Arrived.Set()
                                                    End Sub
      MELRADEXStatusBus.Subscribe(New SubscribeRequest With {.ComServiceId = Guid.NewGuid})
      ' The StatusChange flag marks LockStatuses as the changed part, and the package carries one
      ' lock.
      MELRADEXStatusBus.Publish(New PublisherInfo With {.JobId = Guid.NewGuid, .LockStatuses = {New LockStatus With {.FileName = "q1.xlsx"}}, .StatusChange = PublisherInfo.StatusChangeFlags.LockStatuses})
      ' The result is ignored: if nothing arrives, the wait just ends after 10 seconds.
      Arrived.Wait(10000)
      ' Abort drops the channel at once, without a graceful close.
      CType(Proxy, IClientChannel).Abort()
    End Using
  End Sub
End Module
