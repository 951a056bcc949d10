' Reads and writes typed values as WCF message headers under one fixed namespace, inside the
' current OperationContext. The Current getter reads the incoming headers, and its setter replaces
' any same-named outgoing header; ValueFromHeaders does the lookup for any header collection.
' ReaderWriterKeys supplies the header names.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
''' <summary>Define a header using a namespace </summary>
Public Class MELRADEXMsgHeader(Of T)

    Public Shared Property Current(ByVal HeaderName As String) As T
        Get
            Dim context As OperationContext = OperationContext.Current
            ' Outside a service call there is no context, so the getter returns the default of T
            ' instead of failing.
            If context Is Nothing Then Return Nothing
            Return ValueFromHeaders(context.IncomingMessageHeaders, HeaderName)
        End Get
        Set(ByVal value As T)
            Dim context As OperationContext = OperationContext.Current
            ' remove incase there is a header already
            context.OutgoingMessageHeaders.RemoveAll(HeaderName, HeaderNamespace)
            Dim havalue As New MessageHeader(Of T)(value)
            context.OutgoingMessageHeaders.Add(havalue.GetUntypedHeader(HeaderName, HeaderNamespace))
        End Set
    End Property

    Public Shared ReadOnly Property ValueFromHeaders(ByVal Headers As MessageHeaders, ByVal HeaderName As String) As T
        Get
            Dim idex As Integer = Headers.FindHeader(HeaderName, HeaderNamespace)
            ' FindHeader returns -1 when the header is absent, so a missing header yields Nothing,
            ' or zero for value types.
            If idex >= 0 Then
                Return Headers.GetHeader(Of T)(idex)
            End If
            Return Nothing
        End Get
    End Property

    Private Shared HeaderNamespace As String = "MELRADEX"
End Class

''' <summary>Names of the headers the file-IO reader and writer put on each message (namespace "MELRADEX").</summary>
Public Class MELRADEXMsgHeader
    Public Class ReaderWriterKeys
        Public Const JobId As String = "JobId"
        Public Const TaskId As String = "TaskId"
        Public Const TaskIdR As String = "TaskIdR"
    End Class
End Class
