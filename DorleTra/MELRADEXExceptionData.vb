Imports System.ServiceModel
Imports System.Text
Imports System.Runtime.Serialization

''' <summary>
''' Transferable representation of an exception.
''' </summary>
<DataContract()>
Public Class MELRADEXExceptionData
    ''' <summary>
    ''' Error number.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property ErrNumber() As Integer

    ''' <summary>
    ''' Message suitable for formatting and display.
    ''' </summary>
    <DataMember(Order:=2)>
    Public Property Message() As String

    ''' <summary>
    ''' StackTrace of the MELRADEXException (as opposed to the InnerExceptionStack, which is StackTrace of the InnerException).
    ''' </summary>
    <DataMember(Order:=3)>
    Public Property StackTrace() As String

    ''' <summary>
    ''' Severity of the event.
    ''' </summary>
    <DataMember(Order:=4)>
    Public Property EventSeverity() As MELRADEXCommon.EventSeverity

    ''' <summary>
    ''' Category of the event.
    ''' </summary>
    <DataMember(Order:=5)>
    Public Property EventCategory() As MELRADEXCommon.EventCategory

    ''' <summary>
    ''' Text of the InnerException.
    ''' </summary>
    <DataMember(Order:=6)>
    Public Property InnerExceptionText() As String

    ''' <summary>
    ''' MELRADEX custom value.
    ''' </summary>
    <DataMember(Order:=7)>
    Public Property AppValue1() As Short
    ''' <summary>
    ''' MELRADEX custom value.
    ''' </summary>
    <DataMember(Order:=8)>
    Public Property AppValue2() As Short

    Public Overrides Function ToString() As String
        Dim ExText As String = ToString(0)
        Return ExText
    End Function

    ''' <summary>
    ''' Same layout as MELRADEXException.ToString(Indent), but the message is prefixed "Message="
    ''' and the inner exception text is indented separately.
    ''' </summary>
    Public Overloads Function ToString(Indent As Integer) As String
        Dim IndentStr As String = ""
        If Indent > 0 Then
            IndentStr = New String(" "c, Indent)
        End If

        Dim ErrText As String = ""
        If ErrNumber > 0 Then
            ErrText = ", ErrNumber=" & ErrNumber.ToString()
        ElseIf ErrNumber < 0 Then
            ' A negative number is shown as a positive DLLErrNumber. Example: -5 gives
            ' "DLLErrNumber=5 0x5" followed by its decoded text.
            ErrText = String.Format(", DLLErrNumber={0} 0x{0:x} {1}", -ErrNumber, MELRADEXCommon.DecodeAPIError(-ErrNumber))
        End If
        If AppValue1 <> 0 Then
            ErrText &= String.Format(", AppValue1={0:n0}", AppValue1)
        End If
        If AppValue2 <> 0 Then
            ErrText &= String.Format(", AppValue2={0:n0}", AppValue2)
        End If

        Dim ExText As String = String.Format(IndentStr & "MELRADEXExceptionData EventSeverity={0}, EventCategory={1}", EventSeverity.ToString(), EventCategory.ToString()) & ErrText _
    & Environment.NewLine & IndentStr & "Message=" & Message
        ' Printed above Information even when StackTrace is empty.
        If EventSeverity > MELRADEXCommon.EventSeverity.Event_Information Then
            ExText &= Environment.NewLine & IndentStr & String.Format("StackTrace={0}", StackTrace)
        End If
        If Len(InnerExceptionText) > 0 Then
            ExText &= Environment.NewLine & IndentStr & Replace(InnerExceptionText, Environment.NewLine, Environment.NewLine & IndentStr)
        End If

        Return ExText
    End Function

    ''' <summary>
    ''' Walks a WCF ExceptionDetail chain iteratively and builds the same one-line-per-level text as
    ''' MELRADEX_ExceptionMessage.
    ''' </summary>
    Public Shared Function MELRADEX_ExceptionDetailsMessage(ByVal ExceptionDet As ExceptionDetail) As String
        ' Display the detailed exception message, including all inner exception messages.
        ' Avoid binary comparison of exception types since the behaviour
        ' may change across different versions of the framework.

        Dim ExMsg As New StringBuilder(512)

        Dim Ex As ExceptionDetail = ExceptionDet
        While Ex IsNot Nothing
            If ExMsg.Length > 0 Then
                ExMsg.Append(Environment.NewLine)
            End If
            ' No type prefix for types ending in MELRADEXException, or when the message already
            ' starts with the type name.
            If Not Ex.Type.EndsWith("MELRADEXException") AndAlso Not Ex.Message.StartsWith(Ex.Type) Then
                ExMsg.Append(Ex.Type)
                ExMsg.Append(": ")
            End If
            ExMsg.Append(Ex.Message)
            Ex = Ex.InnerException
        End While

        Dim ExText As String = ExMsg.ToString()
        Return ExText
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The inner exception is flattened to text because only these data members cross the service
    ''' boundary.
    ''' </summary>
    Public Sub New(ByVal MELRADEXEx As MELRADEXException)
        With MELRADEXEx
            ErrNumber = .ErrNumber
            Message = .Message
            StackTrace = .StackTrace
            EventSeverity = .EventSeverity
            EventCategory = .EventCategory
            AppValue1 = MELRADEXEx.AppValue1
            AppValue2 = MELRADEXEx.AppValue2
            If .InnerException IsNot Nothing Then
                InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(.InnerException)
            End If
        End With
    End Sub

    Public Sub New(ByVal ex As Exception)
        ' The cast picks the MELRADEXCommon overload over New(Message, InnerException). With no
        ' MELRADEXCommon nothing is logged. The wrapper has no InnerException, so the exception
        ' text ends up in Message and InnerExceptionText stays empty.
        Dim MELRADEXEx As New MELRADEXException(CType(Nothing, MELRADEXCommon), ex)
        With MELRADEXEx
            ErrNumber = .ErrNumber
            Message = .Message
            StackTrace = .StackTrace
            EventSeverity = .EventSeverity
            EventCategory = .EventCategory
            AppValue1 = MELRADEXEx.AppValue1
            AppValue2 = MELRADEXEx.AppValue2
            If .InnerException IsNot Nothing Then
                InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(.InnerException)
            End If
        End With
    End Sub

    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, ByVal ex As Exception)
        ' Unlike the constructor above, this logs when cMELRADEX has an active log.
        Dim MELRADEXEx As New MELRADEXException(cMELRADEX, ex)
        With MELRADEXEx
            ErrNumber = .ErrNumber
            Message = .Message
            StackTrace = .StackTrace
            EventSeverity = .EventSeverity
            EventCategory = .EventCategory
            AppValue1 = MELRADEXEx.AppValue1
            AppValue2 = MELRADEXEx.AppValue2
            If .InnerException IsNot Nothing Then
                InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(.InnerException)
            End If
        End With
    End Sub

    Public Sub New(ByVal ErrNumber As Integer, ByVal Message As String, ByVal EventSeverity As MELRADEXCommon.EventSeverity, ByVal EventCategory As MELRADEXCommon.EventCategory)
        Me.ErrNumber = ErrNumber
        Me.Message = Message
        Me.EventSeverity = EventSeverity
        Me.EventCategory = EventCategory
        ' The stack trace is taken where this object is built.
        Me.StackTrace = MELRADEXCommon.StackTrace(False, 1)
    End Sub

    ''' <summary>
    ''' Rebuilds an exception on the receiving side. The inner exception text is folded into the
    ''' message because no inner exception object is carried.
    ''' </summary>
    Public Function CreateMELRADEXException(cMELRADEX As MELRADEXCommon) As MELRADEXException
        Dim msg As String = Message
        If Len(InnerExceptionText) > 0 Then
            msg &= Environment.NewLine & InnerExceptionText
        End If
        ' Trace False keeps the rebuild from writing a second log entry for the same error.
        Dim MELRADEXEx As New MELRADEXException(cMELRADEX, EventSeverity, EventCategory, msg, ErrNumber, StackTrace, False)
        MELRADEXEx.AppValue1 = AppValue1
        MELRADEXEx.AppValue2 = AppValue2
        Return MELRADEXEx
    End Function

    Public Function Clone() As MELRADEXExceptionData
        ' All members are value types or strings, so the shallow copy shares nothing that can
        ' change.
        Dim Copy As MELRADEXExceptionData = DirectCast(MemberwiseClone(), MELRADEXExceptionData)
        Return Copy
    End Function

End Class
