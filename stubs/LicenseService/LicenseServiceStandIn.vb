' Stands in for the licence web service (LicenseService.asmx) that DalvaTix.MELRADEXLicServ.MELRADEXLicenseService
' calls, which can't be had here. It serves this machine (loopback) only and refuses every request with a SOAP fault.
Imports System.Net

Public Class LicenseServiceStandIn
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener()

    ''' <summary>Listens at Url, the service address the settings hold; it must name this machine.</summary>
    Public Sub New(Url As String)
        Dim Address As New Uri(Url)
        If Not Address.IsLoopback Then Throw New ArgumentException("Not an address of this machine: " & Url)
        Listener.Prefixes.Add(Address.GetLeftPart(UriPartial.Authority) & "/")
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
