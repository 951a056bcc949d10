Imports System.Text

''' <summary>
''' Exception that carries a numbered error code, severity, category, merged message text and a
''' stack trace, and can write itself to the application log when created.
''' </summary>
<Serializable()> _
Public Class MELRADEXException
    Inherits Exception

    ''' <summary>
    ''' May be Nothing. Every use checks for it; without it the stack trace is taken with debug mode
    ''' off and nothing is logged through it.
    ''' </summary>
    Protected Property m_cMELRADEX() As MELRADEXCommon                   ' MELRADEXCommon object.

    Private m_ErrNumber As Integer = 0                  ' Error code.
    Private m_Message As String = ""                    ' Error message.
    Private m_StackTrace As String = ""                 ' Call stack trace.
    Private m_EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_None
    Private m_EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.None

    ''' <summary>
    ''' Same as the next constructor, with logging turned on.
    ''' </summary>
    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, ByVal Message As String, Optional ByVal ErrNumber As Integer = 0)
        Me.New(cMELRADEX, Message, True, ErrNumber)
    End Sub

    ''' <summary>
    ''' Builds the exception from a message and number only. The stack trace is captured and logged
    ''' only when there is a number or some message text.
    ''' </summary>
    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, ByVal Message As String, ByVal Trace As Boolean, Optional ByVal ErrNumber As Integer = 0)
        m_cMELRADEX = cMELRADEX
        m_Message = Message
        m_ErrNumber = ErrNumber
        ' Done before logging so the logged text already includes the decoded system error text.
        AddDecodedAPIError()
        ' Capture stack-trace information.
        If m_ErrNumber <> 0 OrElse Len(m_Message) > 0 Then
            ' Get a stack trace of the code that generated this exception.
            If m_cMELRADEX IsNot Nothing Then
                m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
            Else
                m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
            End If
            ' Logs ToString() only after every field is set, so the entry shows the number,
            ' message and stack trace.
            If Trace Then
                If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), True, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' MELRADEX custom value.
    ''' </summary>
    Private _AppValue1 As Short
    Public Property AppValue1() As Short
        Get
            Return _AppValue1
        End Get
        Set(ByVal value As Short)
            _AppValue1 = value
        End Set
    End Property

    ''' <summary>
    ''' MELRADEX custom value.
    ''' </summary>
    Private _AppValue2 As Short
    Public Property AppValue2() As Short
        Get
            Return _AppValue2
        End Get
        Set(ByVal value As Short)
            _AppValue2 = value
        End Set
    End Property

    ''' <summary>
    ''' Negative error numbers carry system API error codes. The decoded text is appended only once,
    ''' so repeated calls through the ErrNumber setter do not duplicate it.
    ''' </summary>
    Private Sub AddDecodedAPIError()
        If m_ErrNumber < 0 Then
            Dim ErrorText As String = MELRADEXCommon.DecodeAPIError(m_ErrNumber)
            If Len(ErrorText) > 0 AndAlso Not m_Message.Contains(ErrorText) Then
                m_Message &= Environment.NewLine & ErrorText
            End If
        End If
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        Me.New(Message, InnerException, True)
    End Sub

    ''' <summary>
    ''' Creates a new MELRADEXException with information from the specified InnerException.
    ''' </summary>
    ''' <param name="Message">Exception message.</param>
    ''' <param name="InnerException">Exception to add to this MELRADEXException.</param>
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception, ByVal Trace As Boolean)
        ' The base gets an empty message because Message is overridden to return m_Message. The
        ' inner exception is kept so MELRADEX_ExceptionMessage can walk into it.
        MyBase.New("", InnerException)

        ' Always 1010 with Warning/Exception, whatever the inner exception's type. No type mapping
        ' through AddNew happens here.
        m_ErrNumber = 1010
        m_EventCategory = MELRADEXCommon.EventCategory.Exception
        m_EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning
        m_Message = If(Message, "")

        ' The stack trace comes from the inner exception, not from this constructor's caller.
        m_StackTrace = MELRADEXCommon.MELRADEX_RemoveStringsInParens(InnerException.StackTrace)
        ' An exception that was never thrown has no stack trace. Fall back to the current call
        ' stack.
        If Len(m_StackTrace) = 0 Then
            If m_cMELRADEX IsNot Nothing Then
                m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
            Else
                m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
            End If
        End If
        If Trace Then
            ' This constructor has no MELRADEXCommon of its own, so it logs through the shared
            ' MELRADEXMsgManager4 instance, and only once that instance is initialized.
            If MELRADEXMsgManager4.IsMELRADEXCommonInitialized AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), True, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates a new MELRADEXException with information from the specified Exception.
    ''' </summary>
    ''' <param name="cMELRADEX">Specifies MELRADEXCommon object.</param>
    ''' <param name="Exception">Exception to convert to an MELRADEXException.</param>
    ''' <param name="Number">Error number.</param>
    ''' <param name="Desc">Error message.</param>
    ''' <param name="EventSeverity">Severity of the event.</param>
    ''' <param name="EventCategory">Event category.</param>
    ''' <param name="Suffix">Extra information to add to Desc.</param>
    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, Optional ByVal Exception As Exception = Nothing, Optional Number As Integer = 0, Optional Desc As String = "", Optional EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning, Optional EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.Exception, Optional Suffix As String = "")
        Me.New(cMELRADEX, True, Exception, Number, Desc, EventSeverity, EventCategory, Suffix)
    End Sub

    ''' <summary>
    ''' Main constructor. It records the stack trace, merges the exception and description through
    ''' AddNew, then optionally logs.
    ''' </summary>
    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, ByVal Trace As Boolean, Optional ByVal Exception As Exception = Nothing, Optional Number As Integer = 0, Optional Desc As String = "", Optional EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning, Optional EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.Exception, Optional Suffix As String = "")
        m_cMELRADEX = cMELRADEX

        ' Stack traces are kept only for Warning and above. Lower severities keep an empty trace,
        ' and ToString prints none.
        If EventSeverity >= MELRADEXCommon.EventSeverity.Event_Warning Then
            If Exception Is Nothing Then
                If m_cMELRADEX IsNot Nothing Then
                    m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
                Else
                    m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
                End If
            Else
                ' Remove the text in parentheses.
                m_StackTrace = MELRADEXCommon.MELRADEX_RemoveStringsInParens(Exception.StackTrace)
                ' Empty when the exception was never thrown. Use the current call stack instead.
                If Len(m_StackTrace) = 0 Then
                    If m_cMELRADEX IsNot Nothing Then
                        m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
                    Else
                        m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
                    End If
                End If
            End If
        Else
            m_StackTrace = ""
        End If

        ' Must run before logging, because ToString() reads the number and message that AddNew
        ' sets.
        AddNew(Exception, Number, Desc, EventSeverity, EventCategory, Suffix)

        If Trace Then
            If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                m_cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), True, True)
            End If
        End If
    End Sub

    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, ByVal EventSeverity As MELRADEXCommon.EventSeverity, ByVal EventCategory As MELRADEXCommon.EventCategory, ByVal Message As String, ByVal ErrNumber As Integer, ByVal StackTrace As String, Optional ByVal InnerException As System.Exception = Nothing)
        Me.New(cMELRADEX, EventSeverity, EventCategory, Message, ErrNumber, StackTrace, True, InnerException)
    End Sub

    ''' <summary>
    ''' Stores the given values as they are, with no exception-type mapping. An empty stack trace is
    ''' replaced by the current one. CreateMELRADEXException uses this with Trace False.
    ''' </summary>
    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, ByVal EventSeverity As MELRADEXCommon.EventSeverity, ByVal EventCategory As MELRADEXCommon.EventCategory, ByVal Message As String, ByVal ErrNumber As Integer, ByVal StackTrace As String, ByVal Trace As Boolean, Optional ByVal InnerException As System.Exception = Nothing)
        MyBase.New("", InnerException)
        m_cMELRADEX = cMELRADEX
        m_ErrNumber = ErrNumber
        m_EventSeverity = EventSeverity
        m_EventCategory = EventCategory
        m_Message = Message
        m_StackTrace = StackTrace
        If Len(m_StackTrace) = 0 Then
            If m_cMELRADEX IsNot Nothing Then
                m_StackTrace = MELRADEXCommon.StackTrace(m_cMELRADEX.DebugMode, 2)
            Else
                m_StackTrace = MELRADEXCommon.StackTrace(False, 2)
            End If
        End If
        ' Called after m_Message is set, so decoded system error text is appended to the caller's
        ' message.
        AddDecodedAPIError()

        If Trace Then
            If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                m_cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), True, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the exception details.
    ''' </summary>
    ''' <param name="Exception">If supplied, the Number, Desc, EventSeverity, and EventCategory are extracted from Exception.</param>
    ''' <param name="Number">Error number.</param>
    ''' <param name="Desc">Additional information.</param>
    ''' <param name="EventSeverity">Severity of the event.</param>  
    ''' <param name="EventCategory">Category of the event.</param>
    ''' <param name="Suffix">Extra information to add to Desc.</param>
    Public Sub AddNew(Optional ByVal Exception As Exception = Nothing, Optional ByVal Number As Integer = 0, Optional ByVal Desc As String = "", Optional ByVal EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_None, Optional ByVal EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.None, Optional ByVal Suffix As String = "")
        ' Sets the exception details.
        '
        ' Exception is converted to an MELRADEX exception number (unless Number<>0 is specified). EventSeverity and 
        ' EventCategory are only given defaults when the MELRADEX exception number is changed.
        Dim ExceptionText As String = ""                    ' Text for exception.
        Dim MELRADEXExceptionNumber As Integer                   ' MELRADEX error number corresponding to exception.

        ' Maps the exception type only when no explicit Number is given. The first TypeOf branch
        ' that matches wins, so branch order decides the number for derived types.
        If Number = 0 AndAlso Exception IsNot Nothing Then
            ' MELRADEXExceptionNumber is the MELRADEX error number corresponding to the exception type.
            If TypeOf Exception Is MELRADEXException Then
                ' The exception is an MELRADEX exception.
                Dim MELRADEXEx As MELRADEXException = DirectCast(Exception, MELRADEXException)
                ' A wrapped MELRADEXException keeps its own number. A zero number becomes 1046.
                MELRADEXExceptionNumber = MELRADEXEx.ErrNumber
                If MELRADEXExceptionNumber = 0 Then
                    MELRADEXExceptionNumber = 1046
                End If
                ' Override the event severity and category.
                If EventSeverity = MELRADEXCommon.EventSeverity.Event_None Then
                    ' Inherited only where the caller left the "none" defaults.
                    EventSeverity = MELRADEXEx.EventSeverity
                End If
                If EventCategory = MELRADEXCommon.EventCategory.None Then
                    EventCategory = MELRADEXEx.EventCategory
                End If
                MELRADEXEx = Nothing
                ' *****************************************************************************************************************
                ' The following exceptions are in the System namespace, each derived type ahead of
                ' its base type.
                ' *****************************************************************************************************************
            ElseIf TypeOf Exception Is UnauthorizedAccessException Then
                ' UnauthorizedAccessException, Access denied.
                MELRADEXExceptionNumber = -5
            ElseIf TypeOf Exception Is NullReferenceException Then
                ' Attempted to read or write protected memory.
                MELRADEXExceptionNumber = 1025
            ElseIf TypeOf Exception Is AppDomainUnloadedException Then
                ' Attempts to unload an application domain.
                MELRADEXExceptionNumber = 1026
            ElseIf TypeOf Exception Is ApplicationException Then
                MELRADEXExceptionNumber = 1027
            ElseIf TypeOf Exception Is ArgumentNullException Then
                ' Null argument that is passed to a method that doesn't accept it.
                MELRADEXExceptionNumber = 1029
            ElseIf TypeOf Exception Is ArgumentOutOfRangeException Then
                ' Argument value is out of range.
                MELRADEXExceptionNumber = 1030
            ElseIf TypeOf Exception Is ArrayTypeMismatchException Then
                ' Attempting to store the wrong type of object in an array.
                MELRADEXExceptionNumber = 1032
            ElseIf TypeOf Exception Is BadImageFormatException Then
                ' Image file format is invalid.
                MELRADEXExceptionNumber = 1033
            ElseIf TypeOf Exception Is CannotUnloadAppDomainException Then
                ' Attempt to unload an application domain fails.
                MELRADEXExceptionNumber = 1034
            ElseIf TypeOf Exception Is DivideByZeroException Then
                ' Attempted to divide by zero.
                MELRADEXExceptionNumber = 1036
            ElseIf TypeOf Exception Is DllNotFoundException Then
                ' Dynamic link library DLL is not found.
                MELRADEXExceptionNumber = 1037
            ElseIf TypeOf Exception Is DuplicateWaitObjectException Then
                ' An object appears more than once in an array of synchronization objects.
                MELRADEXExceptionNumber = 1038
            ElseIf TypeOf Exception Is ArgumentException Then
                ' Non-null argument that is passed to a method.
                MELRADEXExceptionNumber = 1028
            ElseIf TypeOf Exception Is FormatException Then
                ' Argument or parameter has invalid format.
                MELRADEXExceptionNumber = 1039
            ElseIf TypeOf Exception Is IndexOutOfRangeException Then
                ' Array index is either negative or beyond the upper bound.
                MELRADEXExceptionNumber = 1040
            ElseIf TypeOf Exception Is InvalidCastException Then
                ' Explicit conversion from data type to another is not valid.
                MELRADEXExceptionNumber = 1041
            ElseIf TypeOf Exception Is NotFiniteNumberException Then
                ' Floating point value is positive infinity, negative infinity, or Not a Number (NaN).
                MELRADEXExceptionNumber = 1043
            ElseIf TypeOf Exception Is ObjectDisposedException Then
                ' Operation is performed on a disposed object.
                MELRADEXExceptionNumber = 1044
            ElseIf TypeOf Exception Is InvalidOperationException Then
                ' Method call is invalid for object's current state.
                MELRADEXExceptionNumber = 1042
            ElseIf TypeOf Exception Is OverflowException Then
                ' Arithmetic, casting, or conversion operation results in an overflow.
                MELRADEXExceptionNumber = 1045

            ElseIf TypeOf Exception Is ArithmeticException Then
                ' Error in an arithmetic, casting, or conversion operation.
                MELRADEXExceptionNumber = 1031
                ' *****************************************************************************************************************
                ' The following exceptions are not in the System namespace.
                ' *****************************************************************************************************************
            ElseIf TypeOf Exception Is System.IO.DirectoryNotFoundException Then
                ' Negative numbers are system API error codes, decoded to text further down.
                MELRADEXExceptionNumber = -3
                ' Path/directory is invalid or doesn't exist.
            ElseIf TypeOf Exception Is System.IO.DriveNotFoundException Then
                MELRADEXExceptionNumber = -15
                ' Drive is invalid or doesn't exist.
            ElseIf TypeOf Exception Is System.IO.EndOfStreamException Then
                MELRADEXExceptionNumber = -38
                ' Read beyond the end of a stream.

            ElseIf TypeOf Exception Is System.IO.FileLoadException Then
                ' Assembly or file found but cannot be loaded.
            ElseIf TypeOf Exception Is System.IO.FileNotFoundException Then
                ' FileNotFoundException, File not found.
                MELRADEXExceptionNumber = -2

            ElseIf TypeOf Exception Is System.IO.InternalBufferOverflowException Then
                ' Internal buffer overflow.

            ElseIf TypeOf Exception Is System.IO.InvalidDataException Then
                ' File is in an invalid format.
                MELRADEXExceptionNumber = -13

            ElseIf TypeOf Exception Is System.IO.PathTooLongException Then
                ' Path is too long and exceeds OS path-length limitations.
                MELRADEXExceptionNumber = -123
            ElseIf TypeOf Exception Is System.Data.ConstraintException Then
                MELRADEXExceptionNumber = 1047
                ' System.Data.ConstraintException, Tries to carry out an action which violates a constraint.

            ElseIf TypeOf Exception Is System.Data.DBConcurrencyException Then
                MELRADEXExceptionNumber = 1049
                ' System.Data.DBConcurrencyException, Attempts to change row that doesn't exist.

            ElseIf TypeOf Exception Is System.Data.DeletedRowInaccessibleException Then
                ' System.Data.DeletedRowInaccessibleException, Accesses a deleted row in a DataSet.
                MELRADEXExceptionNumber = 1050

            ElseIf TypeOf Exception Is System.Data.DuplicateNameException Then
                ' System.Data.DuplicateNameException, Certain objects in the DataSet share the same name.
                MELRADEXExceptionNumber = 1051

            ElseIf TypeOf Exception Is System.Data.EvaluateException Then
                ' System.Data.EvaluateException, Evaluate of the Expression fails.
                MELRADEXExceptionNumber = 1052

            ElseIf TypeOf Exception Is System.Data.InRowChangingEventException Then
                ' System.Data.InRowChangingEventException, RowChanging event is raise in DataSet.
                MELRADEXExceptionNumber = 1053

            ElseIf TypeOf Exception Is System.Data.InvalidConstraintException Then
                ' System.Data.InvalidConstraintException, When relationships are non-existance.
                MELRADEXExceptionNumber = 1054

            ElseIf TypeOf Exception Is System.Data.MissingPrimaryKeyException Then
                ' System.Data.MissingPrimaryKeyException, Accesses a row that does not have primary key defined.
                MELRADEXExceptionNumber = 1056

            ElseIf TypeOf Exception Is System.Data.NoNullAllowedException Then
                ' System.Data.NoNullAllowedException, Trys to set NULL with Columns that do not allow NULL.
                MELRADEXExceptionNumber = 1057

            ElseIf TypeOf Exception Is System.Data.OperationAbortedException Then
                ' System.Data.OperationAbortedException, Any events occur in the editing process of a DataRow such as pressing Escape key.
                MELRADEXExceptionNumber = 1058

            ElseIf TypeOf Exception Is System.Data.RowNotInTableException Then
                ' System.Data.RowNotInTableException, Edits a row that does not exist in a table.
                MELRADEXExceptionNumber = 1059

            ElseIf TypeOf Exception Is System.Data.SyntaxErrorException Then
                ' System.Data.SyntaxErrorException, Error in a syntax.
                MELRADEXExceptionNumber = 1060

            ElseIf TypeOf Exception Is System.Data.SyntaxErrorException Then
                ' System.Data.SyntaxErrorException, Error in a syntax.
                MELRADEXExceptionNumber = 1061

            ElseIf TypeOf Exception Is System.Data.InvalidExpressionException Then
                ' System.Data.InvalidExpressionException, Expression is invalid.
                MELRADEXExceptionNumber = 1055

            ElseIf TypeOf Exception Is System.Data.TypedDataSetGeneratorException Then
                ' System.Data.TypedDataSetGeneratorException, Certain objects share the same name.
                MELRADEXExceptionNumber = 1062

            ElseIf TypeOf Exception Is System.Data.VersionNotFoundException Then
                ' System.Data.VersionNotFoundException, Retrieves data but version of the data is inexistent.
                MELRADEXExceptionNumber = 1063

            ElseIf TypeOf Exception Is System.Data.DataException Then
                MELRADEXExceptionNumber = 1048
                ' System.Data.DataException, ADO.NET related exception.

            Else
                ' Fallback for any exception type not listed.
                MELRADEXExceptionNumber = 1024
                ' Exception other than those listed above.
            End If

            ' Defaults apply only when the caller gave no severity. The category is replaced along
            ' with it, even if one was passed.
            If EventSeverity = MELRADEXCommon.EventSeverity.Event_None Then
                ' Default event severity and category.
                EventSeverity = MELRADEXCommon.EventSeverity.Event_Warning
                EventCategory = MELRADEXCommon.EventCategory.Exception
            End If
        ElseIf Number = Integer.MinValue Then
            ' Integer.MinValue means "no number". It skips type mapping and leaves the number 0,
            ' even when an Exception is given.
            MELRADEXExceptionNumber = 0
        Else
            ' Number is the MELRADEX error number.
            MELRADEXExceptionNumber = Number
        End If

        ' Merges Desc with the exception text. Example: Desc "Save failed" and
        ' "System.IO.IOException: Disk full" give "Save failed" + newline +
        ' "System.IO.IOException: Disk full". If either text contains the other, only the longer
        ' one is kept.
        Dim ExceptionMsg As String = MELRADEX_ExceptionMessage(Exception)
        If Len(Desc) = 0 Then
            ExceptionText = ExceptionMsg
        ElseIf Len(ExceptionMsg) > 0 Then
            If Len(ExceptionMsg) > Len(Desc) Then
                If ExceptionMsg.Contains(Desc) Then
                    ExceptionText = ExceptionMsg
                Else
                    ExceptionText = Desc & Environment.NewLine & ExceptionMsg
                End If
            Else
                If Desc.Contains(ExceptionMsg) Then
                    ExceptionText = Desc
                Else
                    ExceptionText = Desc & Environment.NewLine & ExceptionMsg
                End If
            End If
        Else
            ExceptionText = Desc
        End If

        ' Example: number -5 gives APIError 5, which is decoded to text below.
        Dim APIError As Integer              ' Small API error number. (This is positive.)
        If MELRADEXExceptionNumber < 0 Then
            APIError = -MELRADEXExceptionNumber
        Else
            APIError = 0
        End If
        If APIError <> 0 Then
            If MELRADEXExceptionNumber = 0 Then
                MELRADEXExceptionNumber = -(APIError And &HFFFF)
            End If
            ' The decoded text is added only if it is not already in the message, so re-wrapping
            ' does not repeat it.
            Dim LastDLLErrorText As String = MELRADEXCommon.DecodeAPIError(APIError)
            If Len(LastDLLErrorText) > 0 Then
                ' Add the API error text to the error text message.
                If Len(ExceptionText) = 0 Then
                    ExceptionText = LastDLLErrorText
                ElseIf Not ExceptionText.Contains(LastDLLErrorText) Then
                    ExceptionText &= Environment.NewLine & LastDLLErrorText
                End If
            End If
        End If

        ' The suffix is appended once and skipped when already present.
        If Len(Suffix) > 0 AndAlso Not ExceptionText.Contains(Suffix) Then
            ExceptionText &= Environment.NewLine & Suffix
        End If

        ' The first nonzero number wins. Later AddNew calls do not replace it.
        If m_ErrNumber = 0 Then
            ' Override error number with specified Number.
            m_ErrNumber = MELRADEXExceptionNumber
        End If
        ' Joins onto an existing message. "Open failed" + "Access denied" gives "Open failed.
        ' Access denied". "Open failed." gets only a space, and text ending in a newline or space
        ' gets no separator.
        If Len(m_Message) > 0 Then
            If Right(m_Message, Len(Environment.NewLine)) = Environment.NewLine OrElse Right(m_Message, 1) = " " Then
                ' Text is already attached.
                m_Message &= ExceptionText
            ElseIf Right(m_Message, 1) = "." Then
                m_Message &= " " & ExceptionText
            Else
                m_Message &= ". " & ExceptionText
            End If
        Else
            m_Message = ExceptionText
        End If

        ' Severity only ever rises. The category follows the severity that won, so a
        ' lower-severity AddNew leaves both unchanged.
        If EventSeverity > m_EventSeverity Then
            m_EventSeverity = EventSeverity
            m_EventCategory = EventCategory
        End If
    End Sub

    ''' <summary>
    ''' Exception message.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    ''' <summary>
    ''' Sets the error message.
    ''' </summary>
    ''' <param name="NewMessage">Message to set.</param>
    Public Sub SetMessage(ByVal NewMessage As String)
        ' Nothing is stored as "" so Contains and Length calls elsewhere do not fail.
        m_Message = If(NewMessage, "")
    End Sub

    ''' <summary>
    ''' Conditionally adds the message to this object's text.
    ''' </summary>
    ''' <param name="NewMessage">Message that will be conditionally added</param>
    Public Sub AddMessage(ByVal NewMessage As String)
        ' Skipped when the text is already present. An empty string is always "contained", so it
        ' is a no-op.
        If NewMessage IsNot Nothing Then
            If Not m_Message.Contains(NewMessage) Then
                If m_Message.Length > 0 Then
                    m_Message &= Environment.NewLine
                End If
                m_Message &= NewMessage
            End If
        End If
    End Sub

    ''' <summary>
    ''' Conditionally adds the message before this object's text.
    ''' </summary>
    ''' <param name="NewMessage">Message that will be conditionally prefixed</param>
    Public Sub AddMessagePrefix(ByVal NewMessage As String)
        ' Like AddMessage, but puts the new text first, on its own line.
        If NewMessage IsNot Nothing Then
            If Not m_Message.Contains(NewMessage) Then
                If m_Message.Length > 0 Then
                    m_Message = NewMessage & Environment.NewLine & m_Message
                Else
                    m_Message = NewMessage
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Call stack trace for the exception.
    ''' </summary>
    Public Overrides ReadOnly Property StackTrace() As String
        Get
            Return m_StackTrace
        End Get
    End Property

    ''' <summary>
    ''' Sets the stack trace.
    ''' </summary>
    ''' <param name="NewStackTrace">Stack trace to set.</param>
    Public Sub SetStackTrace(ByVal NewStackTrace As String)
        ' Nothing is stored as "" so later Contains calls do not fail.
        m_StackTrace = If(NewStackTrace, "")
    End Sub

    ''' <summary>
    ''' Conditionally adds the stack trace to this object's call stack information.
    ''' </summary>
    ''' <param name="NewStackTrace">The new stack trace to conditionally add.</param>
    Public Sub AddStackTrace(ByVal NewStackTrace As String)
        ' Skipped when this trace already contains the new text, so merging the same trace twice
        ' adds nothing.
        If NewStackTrace IsNot Nothing Then
            If Not m_StackTrace.Contains(NewStackTrace) Then
                If m_StackTrace.Length > 0 Then
                    m_StackTrace &= Environment.NewLine
                End If
                m_StackTrace &= NewStackTrace
            End If
        End If
    End Sub

    Public Property EventSeverity() As MELRADEXCommon.EventSeverity
        Get
            Return m_EventSeverity
        End Get
        Set(ByVal value As MELRADEXCommon.EventSeverity)
            ' Zero or negative values are ignored, so the setter cannot lower the severity to
            ' zero.
            If value > 0 Then
                m_EventSeverity = value
            End If
        End Set
    End Property

    Public Property EventCategory() As MELRADEXCommon.EventCategory
        Get
            Return m_EventCategory
        End Get
        Set(ByVal Category As MELRADEXCommon.EventCategory)
            ' A zero category is ignored.
            If Category <> 0 Then
                m_EventCategory = Category
            End If
        End Set
    End Property

    Public Property ErrNumber() As Integer
        Get
            Return m_ErrNumber
        End Get
        Set(ByVal value As Integer)
            ' Zero is ignored. A negative number also appends its decoded system error text to the
            ' message.
            If value <> 0 Then
                m_ErrNumber = value
                AddDecodedAPIError()
            End If
        End Set
    End Property

    Public ReadOnly Property ErrNumberFormatted() As String
        Get
            ' Numbers above 1000 also show hex, e.g. 1024 gives "1024 0x400". Negative numbers
            ' show two's-complement hex plus decoded text, e.g. -5 gives "-5 0xfffffffb ..."
            ' followed by the text.
            If m_ErrNumber > 0 Then
                If m_ErrNumber > 1000 Then
                    Return String.Format("{0} 0x{0:x}", m_ErrNumber)
                Else
                    Return m_ErrNumber.ToString()
                End If
            ElseIf m_ErrNumber < 0 Then
                Return String.Format("{0} 0x{0:x} {1}", m_ErrNumber, MELRADEXCommon.DecodeAPIError(-m_ErrNumber))
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns a string containing the Message for the specified exception, including all inner exception messages.
    ''' </summary>
    Public Shared Function MELRADEX_ExceptionMessage(ByVal Exception As Exception) As String
        ' Displays the detailed exception message, including all inner exception messages.
        '
        ' Avoid binary comparison of exception types since the behaviour
        ' may change across different versions of the framework.

        Dim ExMsg As New StringBuilder(1024)

        ' A Nothing exception gives an empty string.
        DisplayEx(ExMsg, Exception)

        Dim ExText As String = ExMsg.ToString()
        Return ExText
    End Function

    Private Shared Sub DisplayEx(ByVal ExMsg As StringBuilder, ByVal Ex As Exception)
        ' Displays the detailed exception message, recursively including all inner exception messages.
        If Ex IsNot Nothing Then
            If ExMsg.Length > 0 Then
                ExMsg.Append(Environment.NewLine)
            End If
            ' Only the label is written for an AggregateException, not its own message or Data.
            ' Each inner exception follows on its own line.
            If TypeOf Ex Is AggregateException Then
                ExMsg.Append("AggregateException: ")
                ' System.AggregateException.
                Dim AggrEx As AggregateException = DirectCast(Ex, AggregateException)
                If AggrEx.InnerExceptions IsNot Nothing Then
                    For Each InnerEx As Exception In AggrEx.InnerExceptions
                        DisplayEx(ExMsg, InnerEx)
                    Next
                End If
            Else
                ' The type name is prefixed unless the message already starts with it.
                ' MELRADEXException messages get no prefix.
                If Not TypeOf Ex Is MELRADEXException Then
                    Dim TypeText As String = Ex.GetType().ToString()
                    If Not Ex.Message.StartsWith(TypeText) Then
                        ExMsg.Append(TypeText)
                        ExMsg.Append(": ")
                    End If
                End If
                ExMsg.Append(Ex.Message)
                ExMsg.Append(MELRADEX_ExceptionData(Ex))

                ' Recurses down the InnerException chain, one line group per level.
                If Ex.InnerException IsNot Nothing Then
                    DisplayEx(ExMsg, Ex.InnerException)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ex must not be Nothing. Each Data entry becomes its own line, e.g. "ExKey=Id, ExValue=42  ",
    ''' and a null key or value prints as "Nothing".
    ''' </summary>
    Public Shared Function MELRADEX_ExceptionData(ByVal ex As Exception) As String
        Dim ExceptionInfo As String = ""
        If ex.Data IsNot Nothing Then
            Dim ExEnum As IDictionaryEnumerator = ex.Data.GetEnumerator()
            While ExEnum.MoveNext()
                Dim ExEntry As DictionaryEntry = ExEnum.Current
                Dim ExKey As String = "Nothing"
                If ExEntry.Key IsNot Nothing Then
                    ExKey = ExEntry.Key.ToString()
                End If
                Dim ExValue As String = "Nothing"
                If ExEntry.Value IsNot Nothing Then
                    ExValue = ExEntry.Value.ToString()
                End If

                ExceptionInfo &= Environment.NewLine & "ExKey=" & ExKey & ", ExValue=" & ExValue & "  "
            End While
        End If

        Return ExceptionInfo
    End Function

    ''' <summary>
    ''' Shallow copy of an MELRADEXException.
    ''' </summary>
    Public Function Clone() As MELRADEXException
        ' Perform a shallow copy.
        Dim NewEx As MELRADEXException = DirectCast(Me.MemberwiseClone(), MELRADEXException)
        ' MemberwiseClone already copies this reference. Both copies share the same MELRADEXCommon
        ' and inner exception.
        NewEx.m_cMELRADEX = m_cMELRADEX
        Return NewEx
    End Function

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function

    ''' <summary>
    ''' Returns a string containing the error message and optionally the stack trace.
    ''' </summary>
    ''' <returns>Returns a string containing the error message and optionally the stack trace.</returns>
    Public Overloads Function ToString(Indent As Integer) As String
        ' Header line, then the message with every line indented by Indent spaces, then the stack
        ' trace indented the same way.
        Dim IndentStr As String = ""
        If Indent > 0 Then
            IndentStr = New String(" "c, Indent)
        End If

        Dim ErrText As String = ""
        If m_ErrNumber <> 0 Then
            ErrText &= ", ErrNumber=" & ErrNumberFormatted()
        End If
        If AppValue1 <> 0 Then
            ErrText &= String.Format(", AppValue1={0:n0}", AppValue1)
        End If
        If AppValue2 <> 0 Then
            ErrText &= String.Format(", AppValue2={0:n0}", AppValue2)
        End If

        ' Example header: "MELRADEXException EventSeverity=Event_Warning, EventCategory=Exception,
        ' ErrNumber=1024 0x400". The message part also includes this exception's Data and inner
        ' exception messages.
        Dim ExceptionInfo As String = String.Format(IndentStr & "MELRADEXException EventSeverity={0}, EventCategory={1}", m_EventSeverity.ToString(), m_EventCategory.ToString()) & ErrText _
            & Environment.NewLine & IndentStr & Replace(MELRADEX_ExceptionMessage(Me), Environment.NewLine, Environment.NewLine & IndentStr)

        ' The stack trace is printed only above Information and only when not empty.
        If m_EventSeverity > MELRADEXCommon.EventSeverity.Event_Information AndAlso Len(m_StackTrace) > 0 Then
            ExceptionInfo &= Environment.NewLine & IndentStr & Replace(m_StackTrace, Environment.NewLine, Environment.NewLine & IndentStr)
        End If

        Return ExceptionInfo
    End Function

End Class
