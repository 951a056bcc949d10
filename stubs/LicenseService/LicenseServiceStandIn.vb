' Stands in for the licence web service (LicenseService.asmx) that DalvaTix.MELRADEXLicServ.MELRADEXLicenseService
' calls, which can't be had here. It serves this machine (loopback) only, on a free port, and refuses every request
' with a SOAP fault.
Imports System.Net
Imports System.Net.Sockets

Public Class LicenseServiceStandIn
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener()

    ''' <summary>The service address it listens at, for DalvaTix's licence service setting.</summary>
    Public ReadOnly Property Url As String

    ''' <summary>Listens on a free loopback port.</summary>
    Public Sub New()
        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Port))
        Url = String.Format("http://127.0.0.1:{0}/LicenseService.asmx", Port)
        Listener.Start()
        Listener.BeginGetContext(AddressOf Refuse, Nothing)
    End Sub

    Private Sub Refuse(Result As IAsyncResult)
        Dim Context As HttpListenerContext
        Try
            Context = Listener.EndGetContext(Result)
            Listener.BeginGetContext(AddressOf Refuse, Nothing)
        Catch ex As Exception
            Return ' the listener was closed
        End Try
        Dim Fault As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>Refused: " & Global.System.Security.SecurityElement.Escape(Context.Request.Headers("SOAPAction")) &
            "</faultstring><detail /></soap:Fault></soap:Body></soap:Envelope>"
        Dim Body As Byte() = Text.Encoding.UTF8.GetBytes(Fault)
        Context.Response.StatusCode = 500
        Context.Response.ContentType = "text/xml; charset=utf-8"
        Context.Response.OutputStream.Write(Body, 0, Body.Length)
        Context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
