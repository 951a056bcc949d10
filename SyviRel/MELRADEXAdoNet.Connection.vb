' Holds the connection settings for either a SQL Server database (through SqlClient) or a Jet file
' (through OleDb), and turns them into one connection string. The JetPath, SQLDBName and
' SQLServerName setters each call BuildConnectionString, which normalises local server names and
' rebuilds m_DBConnString while holding ClassLock. The DBConnString setter works the other way: it
' parses a raw string back into those same fields. The parameter helpers bind values to commands
' and log them while the log is active. CloseDB closes the connection, and can also dispose it,
' but it refuses to do so while a transaction or TransactionScope is open.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Transactions
Imports DorleTra
Imports DalvaTix.MELRADEXCrypto

Partial Public Class MELRADEXAdoNet
    Implements IDisposable


    Public AllowSQLPrepares As Boolean = False

    ''' <summary>
    ''' Compared against 9 by IsSqlServer2005, MaxTextLength and MaxTextLengthNum, so a value of 0
    ''' selects the branches for older servers and Jet.
    ''' </summary>
    Private m_SqlVersionNum As Integer 'eg. 2000=8, 2005=9
    Private m_JetPath As String = ""
    Private m_SQLServerName As String = ""
    Private m_SQLDBName As String = ""
    ''' <summary>
    ''' Stored negated so that the default False means pooling is on; it is read and written through
    ''' ConnectionPooling.
    ''' </summary>
    Private m_NoConnPooling As Boolean
    ''' <summary>
    ''' Either composed by BuildConnectionString from the fields above, or assigned raw through
    ''' DBConnString, which parses it back into those fields.
    ''' </summary>
    Private m_DBConnString As String = "" '.ConnectionString
    ''' <summary>
    ''' CloseDB sets this to False for good when the server is older than version 9.
    ''' </summary>
    Private m_UseTransactionScope As Boolean

    Private m_SQLTransaction As New List(Of SqlTransaction)
    Private m_OLETransaction As New Stack(Of OleDbTransaction)
    Private m_TransactionScope As New Stack(Of TransactionScope)
    ''' <summary>
    ''' CloseDB treats any value of 0 or more as an open transaction and refuses to close.
    ''' </summary>
    Private m_TransNestIndex As Integer = -1 'Nesting count of Transactions, -1 is none

    Private m_AllowTruncate As Boolean = True
    ''' <summary>
    ''' Cleared together with the thread name only after CloseDB has actually closed the connection.
    ''' </summary>
    Private m_ConnectionThreadId As Integer
    Private m_ConnectionThreadName As String

    Private m_StmtCache As New System.Text.StringBuilder

    ''' <summary>The name of the file within the DB Infolder</summary>
    Private m_DBInfoFileName As String = "MELRADEXAdoNet.xml"

    Private _SQLFailoverPartner As String = ""
    ''' <summary>
    ''' Register1 and Register2 hold raw values that BuildConnectionString passes through
    ''' Symmetric.TranslateFrom to get the user ID and password; an empty Register1 selects
    ''' integrated security instead.
    ''' </summary>
    Private _Register1 As String
    Private _Register2 As String

    ''' <summary>
    ''' Assigns values by index to parameters already on the command, so Params(0) goes to
    ''' Parameters(0), and a Nothing entry is sent as DBNull. Params must not have more entries than
    ''' the command has parameters, because an index past the end throws; that exception is attached
    ''' and rethrown.
    ''' </summary>
    Private Sub SetSQLParameterValues(ByVal SQLCommand As System.Data.SqlClient.SqlCommand, ByVal Params() As Object)
        Dim I As Integer

        Try
            If Params IsNot Nothing Then
                For I = LBound(Params) To UBound(Params)
                    SQLCommand.Parameters(I).Value = If(Params(I), DBNull.Value)
                Next
            End If

            ' While logging is active this writes one line such as Parameters=("5","abc").
            If SQLCommand.Parameters.Count > 0 AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim Sb As New System.Text.StringBuilder(512)
                Sb.Append("Parameters=(")
                For Each DbParam As SqlParameter In SQLCommand.Parameters
                    Sb.Append("""") : Sb.Append(MELRADEXMsgManager4.cMELRADEX.MELRADEX_StringFromObj(DbParam.Value)) : Sb.Append(""",")
                Next
                ' Count > 0 guarantees at least one entry, so this drops exactly the final comma.
                Sb.Remove(Sb.Length - 1, 1)
                Sb.Append(")")

                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(Sb.ToString, False, True)
            End If

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            ' A bare Throw keeps the original stack trace after AssertErrAttach has run.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' OleDb counterpart of SetSQLParameterValues, with the same index mapping, null handling and
    ''' log format.
    ''' </summary>
    Private Sub SetOleParameterValues(ByVal OleCommand As System.Data.OleDb.OleDbCommand, ByVal Params() As Object)
        Dim I As Integer

        Try
            If Params IsNot Nothing Then
                For I = LBound(Params) To UBound(Params)
                    OleCommand.Parameters(I).Value = If(Params(I), DBNull.Value)
                Next
            End If

            If OleCommand.Parameters.Count > 0 AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim Sb As New System.Text.StringBuilder(512)
                Sb.Append("Parameters=(")
                For Each DbParam As OleDbParameter In OleCommand.Parameters
                    Sb.Append("""") : Sb.Append(MELRADEXMsgManager4.cMELRADEX.MELRADEX_StringFromObj(DbParam.Value)) : Sb.Append(""",")
                Next
                Sb.Remove(Sb.Length - 1, 1)
                Sb.Append(")")

                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(Sb.ToString, False, True)
            End If
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates one new OleDbParameter per Params entry and adds them in order, inferring each type
    ''' from the runtime value through VarType. Each parameter is either given its value directly
    ''' or, when ParamSrcColumn is supplied, bound to a DataTable column so that a data adapter
    ''' fills it from each row. The parameters are then logged as name=value pairs.
    ''' </summary>
    Private Sub LoadOleParameters(ByVal OleCommand As System.Data.OleDb.OleDbCommand, ByVal Params() As Object, ByVal ParamNames() As String, ByVal ParamSrcColumn() As String)
        Try
            If Params IsNot Nothing Then
                For I As Integer = LBound(Params) To UBound(Params)
                    Dim DbParam As New OleDbParameter

                    'Set parameter names
                    If ParamNames IsNot Nothing Then
                        ' When ParamNames has fewer entries than Params, the extra parameters get
                        ' generated names: with two names and three values the third becomes
                        ' @Param2. A name without a leading "@" gets one, so "Qty" becomes "@Qty".
                        ' When ParamNames is Nothing, no name is set at all.
                        If I < UBound(ParamNames) + 1 Then
                            DbParam.ParameterName = ParamNames(I)
                            If Not DbParam.ParameterName.StartsWith("@") Then DbParam.ParameterName = "@" & DbParam.ParameterName
                        Else
                            DbParam.ParameterName = "@Param" & I.ToString
                        End If
                    End If

                    With DbParam
                        'Set the parameter type (directly yields the .NET datatype)
                        Select Case VarType(Params(I))
                            Case VariantType.Integer
                                DbParam.DbType = DbType.Int32
                            Case VariantType.Short
                                DbParam.DbType = DbType.Int16
                            Case VariantType.Date
                                DbParam.OleDbType = OleDbType.Date
                            Case VariantType.Single
                                DbParam.DbType = DbType.Single
                            Case VariantType.Double
                                DbParam.DbType = DbType.Double
                            Case VariantType.Decimal, VariantType.Long
                                DbParam.DbType = DbType.Currency
                            Case VariantType.String
                                DbParam.DbType = DbType.String
                                DbParam.Size = MaxTextLengthNum
                            Case VariantType.Boolean
                                DbParam.DbType = DbType.Boolean
                            Case VariantType.Byte
                                DbParam.DbType = DbType.Byte
                            Case Else
                                'Not standard variables.
                                If Params(I) Is Nothing OrElse TypeOf Params(I) Is DBNull Then
                                    'Null value: the provider default type is kept.
                                ElseIf Params(I).GetType Is GetType(Guid) Then
                                    DbParam.DbType = DbType.Guid
                                Else
                                    ' Any other non-null type, such as a Char or an array, stops
                                    ' the whole load with this exception.
                                    Throw New ApplicationException("Unknown variable type parameter=" & VarType(Params(I)).ToString & " for parameter=" & I)
                                End If

                        End Select

                        'Set parameter name to input/output
                        .Direction = ParameterDirection.Input

                        'Set the source to the Data table and column
                        If ParamSrcColumn Is Nothing Then
                            'Use the direct parameter value
                            .Value = If(Params(I), DBNull.Value)
                            .SourceColumnNullMapping = False
                        Else
                            ' Each ParamSrcColumn entry is either "Column" or "Column Version".
                            ' For example, "Price Original" binds column Price to the Original row
                            ' version, while "Price" alone uses Current. ParamSrcColumn needs an
                            ' entry for every index in Params.
                            .SourceColumnNullMapping = True
                            Dim Pos As Integer = ParamSrcColumn(I).IndexOf(" ")
                            ' A space at position 0 fails this test, so the whole string, leading
                            ' space included, is used as the column name.
                            If Pos > 0 Then
                                Dim SourceColumn As String = ParamSrcColumn(I).Substring(0, Pos)
                                Dim SourceVersion As String = ParamSrcColumn(I).Substring(Pos + 1)
                                .SourceColumn = SourceColumn
                                ' A version word other than these four leaves SourceVersion at the
                                ' parameter's default.
                                Select Case SourceVersion
                                    Case "Original"
                                        .SourceVersion = DataRowVersion.Original
                                    Case "Current"
                                        .SourceVersion = DataRowVersion.Current
                                    Case "Default"
                                        .SourceVersion = DataRowVersion.Default
                                    Case "Proposed"
                                        .SourceVersion = DataRowVersion.Proposed
                                End Select
                            Else
                                .SourceColumn = ParamSrcColumn(I)
                                .SourceVersion = DataRowVersion.Current
                            End If
                        End If
                    End With

                    OleCommand.Parameters.Add(DbParam)
                Next
            End If


            If OleCommand.Parameters.Count > 0 AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim Sb As New System.Text.StringBuilder(512)
                With Sb
                    For Each DbParam As OleDbParameter In OleCommand.Parameters
                        ' Produces text such as @Qty="3", @Name="x", and the trailing comma and
                        ' space are removed next.
                        .AppendFormat("{0}=""{1}"", ", DbParam.ParameterName, MELRADEXMsgManager4.cMELRADEX.MELRADEX_StringFromObj(DbParam.Value))
                    Next
                    .Remove(Sb.Length - 2, 2)
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(.ToString, False, True)
                End With
            End If
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates the mutex that serialises CloseDB and BuildConnectionString. It then assigns
    ''' clsMELRADEX to MELRADEXMsgManager4.cMELRADEX, which every logging and helper call in this
    ''' class reads.
    ''' </summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon)
        ClassLock = New Threading.Mutex(False)
        MELRADEXMsgManager4.cMELRADEX = clsMELRADEX
        MELRADEXMsgManager4.MELRADEX_MsgToken(-4207955002383636410L, True)
    End Sub

    ''' <summary>
    ''' Closes the connection. The request is ignored while a transaction is active.
    ''' </summary>
    ''' <param name="ReleaseConnection">If true, dispose connection and release connection pool.</param>
    Public Sub CloseDB(Optional ByVal ReleaseConnection As Boolean = False)
        Dim RtnPos As Integer

        Try
            ' The wait happens inside the Try, so the Finally block releases the mutex on every
            ' path, including the early Exit Sub returns below.
            ClassLock.WaitOne()
            RtnPos = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.CloseDB", -2)

            'Do not close while in transaction. Avoids premature connection close.
            If m_TransNestIndex >= 0 Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Close request ignored because a transaction is active. ", True, True)
                Exit Sub
            End If

            ' Once cleared here the flag stays off, so the ambient Transaction.Current check below
            ' applies only to version 9 and later.
            If Not IsSqlServer2005 Then m_UseTransactionScope = False
            If m_UseTransactionScope Then
                If Transaction.Current IsNot Nothing Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Close request ignored because a TransactionScope is active. ", True, True)
                    Exit Sub
                End If
            End If

            ' m_SQLServer decides which of the two connections is closed; the other one is left as
            ' it is.
            If m_SQLServer Then
                If SQLDBConnection IsNot Nothing Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive AndAlso SQLDBConnection.State <> ConnectionState.Open Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Before attempting close, SQLDBConnection.State=" & SQLDBConnection.State.ToString, True, True)
                    SQLDBConnection.Close()
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Connection closed successfully. ", True, True)
                    ' Prepared commands are cleared before the connection object is disposed and
                    ' dropped; without ReleaseConnection the connection is only closed and can be
                    ' reopened.
                    If ReleaseConnection Then
                        ClearPreparedCmds()
                        SQLDBConnection.Dispose()
                        SQLDBConnection = Nothing
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Connection disposed. ", True, True)
                    End If
                End If
            Else
                If OleDBConnection IsNot Nothing Then
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive AndAlso OleDBConnection.State <> ConnectionState.Open Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Before attempting close, OleDBConnection.State=" & OleDBConnection.State.ToString, True, True)
                    OleDBConnection.Close()
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Connection closed successfully. ", True, True)
                    ' A Static local is initialised on the first pass through this line to 15
                    ' minutes ahead. For example, if the first close happens at minute 0, closes
                    ' before minute 15 only close the connection. A close at minute 20 disposes
                    ' it, releases the pool and moves the deadline to minute 35.
                    Static DatabaseCloseTime As Date = Date.UtcNow.AddMinutes(15)
                    If ReleaseConnection OrElse Date.UtcNow >= DatabaseCloseTime Then
                        'Periodically release connection to workaround MSAccess write data cache, 15 minutes seems sufficient
                        DatabaseCloseTime = Date.UtcNow.AddMinutes(15)
                        ClearPreparedCmds()
                        OleDBConnection.Dispose()
                        OleDBConnection = Nothing
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Connection disposed. ", True, True)
                        ' Releases the OleDb object pool and forces a collection so the dropped
                        ' connection is finalised before the next open.
                        System.Data.OleDb.OleDbConnection.ReleaseObjectPool()
                        GC.Collect()
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Connection pool released. ", True, True)
                    End If
                End If
            End If

            ' The early exits above skip these lines, so the recorded thread identity survives a
            ' refused close.
            m_ConnectionThreadId = 0
            m_ConnectionThreadName = ""
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RtnPos)
            ClassLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds m_DBConnString and m_SQLServer from the individual fields: a SQL Server string when
    ''' SQLDBName is set, otherwise a Jet string when JetPath is set, otherwise an empty string.
    ''' There is no Catch here, so exceptions reach the caller after the mutex is released.
    ''' </summary>
    Private Sub BuildConnectionString()
        Dim TokenList() As String

        Try
            ClassLock.WaitOne()
            ' Prepared commands are cleared first because the connection string they were built
            ' for is about to change.
            ClearPreparedCmds()

            'Standardize Sql ServerName allowing .  (local)  (localhost)
            If Len(m_SQLServerName) = 0 Then m_SQLServerName = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetComputerName
            ' Splitting into at most two parts keeps everything after the first backslash as the
            ' instance name. Because the value is lowercased first, the instance name comes out
            ' lowercase: "(local)\Inst" becomes the computer name followed by "\inst".
            TokenList = LCase(m_SQLServerName).Split(New Char() {"\"c}, 2)    'sss \ ddd  or sss  or .\ddd  local\ddd
            If TokenList(0) = "." OrElse TokenList(0) = "local" OrElse TokenList(0) = "(local)" OrElse _
                    TokenList(0) = "localhost" OrElse TokenList(0) = "(localhost)" Then
                If TokenList.Length = 1 Then
                    m_SQLServerName = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetComputerName
                Else
                    m_SQLServerName = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetComputerName & "\" & TokenList(1)
                End If
            End If

            'Do the same for failover instance
            If Len(SQLFailoverPartner) > 0 Then
                ' Reads the failover name through the SQLFailoverPartner property but writes the
                ' normalised name straight to the backing field.
                TokenList = LCase(SQLFailoverPartner).Split(New Char() {"\"c}, 2)    'sss \ ddd  or sss  or .\ddd  local\ddd
                If TokenList(0) = "." OrElse TokenList(0) = "local" OrElse TokenList(0) = "(local)" OrElse _
                        TokenList(0) = "localhost" OrElse TokenList(0) = "(localhost)" Then
                    If TokenList.Length = 1 Then
                        _SQLFailoverPartner = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetComputerName
                    Else
                        _SQLFailoverPartner = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetComputerName & "\" & TokenList(1)
                    End If
                End If
            End If

            ' When SQLDBName and JetPath are both set, the database name wins and the result is a
            ' SQL Server string.
            If Len(m_SQLDBName) > 0 Then
                m_SQLServer = True
                Dim ConnStrb As New SqlConnectionStringBuilder
                ConnStrb.DataSource = m_SQLServerName
                ConnStrb.FailoverPartner = _SQLFailoverPartner
                ConnStrb.InitialCatalog = m_SQLDBName
                ConnStrb.MultipleActiveResultSets = True
                ' With an empty Register1, Register2 is ignored; otherwise both values are
                ' translated, using argument 1 for the user ID and 2 for the password.
                If Len(Register1) = 0 Then
                    ConnStrb.IntegratedSecurity = True
                Else
                    ConnStrb.UserID = Symmetric.TranslateFrom(Register1, 1)
                    ConnStrb.Password = Symmetric.TranslateFrom(Register2, 2)
                End If
                If m_NoConnPooling Then ConnStrb.Pooling = False
                m_DBConnString = ConnStrb.ConnectionString
                ConnStrb = Nothing

            ElseIf Len(m_JetPath) > 0 Then
                m_SQLServer = False
                m_DBConnString = "Provider=Microsoft.Jet.OLEDB.4.0;"
                m_DBConnString &= "Data Source=" & m_JetPath & ";"
                ' Pooling is switched off here only when it was disabled through
                ' ConnectionPooling; otherwise nothing is appended.
                If m_NoConnPooling Then m_DBConnString &= "OLE DB Services = -4;"
            Else
                m_SQLServer = False
                m_DBConnString = String.Empty
            End If

        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Sub

    Public Property JetPath() As String
        Get
            Return m_JetPath
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            ' Only a change is logged, but the rebuild below always runs, so assigning the same
            ' value again still clears the prepared commands.
            If value <> m_JetPath Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXAdoNet Set JetPath={0}", value), True, True)
                m_JetPath = value
            End If
            BuildConnectionString()
        End Set
    End Property

    Public Property SQLDBName() As String
        Get
            Return m_SQLDBName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            If value <> m_SQLDBName Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXAdoNet Set SQLDBName={0}", value), True, True)
                m_SQLDBName = value
            End If
            BuildConnectionString()
        End Set
    End Property

    Public Property SQLServerName() As String
        Get
            Return m_SQLServerName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            If value <> m_SQLServerName Then
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXAdoNet Set SQLServerName={0}", value), True, True)
                m_SQLServerName = value
            End If
            BuildConnectionString()
        End Set
    End Property

    Public Property Register1() As String
        Get
            Return _Register1
        End Get
        Set(ByVal value As String)
            _Register1 = value
        End Set
    End Property

    Public Property Register2() As String
        Get
            Return _Register2
        End Get
        Set(ByVal value As String)
            _Register2 = value
        End Set
    End Property

    ''' <summary>
    ''' The setter rebuilds only when a connection string already exists. If that string was
    ''' assigned raw through DBConnString, the rebuild replaces it with one composed from the parsed
    ''' fields, so any other keywords in it are lost.
    ''' </summary>
    Public Property ConnectionPooling() As Boolean
        Get
            Return Not (m_NoConnPooling)
        End Get
        Set(ByVal value As Boolean)
            m_NoConnPooling = Not value
            If Len(m_DBConnString) > 0 Then BuildConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' Keeps the assigned string exactly as given and does not call BuildConnectionString.
    ''' Assigning Nothing when the value is already empty changes nothing, because VB compares
    ''' Nothing equal to "".
    ''' </summary>
    Public Property DBConnString() As String
        Get
            Return m_DBConnString
        End Get
        Set(ByVal value As String)
            If value <> m_DBConnString Then
                m_DBConnString = value '< Can contain Driver={Microsoft Access Driver (*.mdb)};DBQ=D:\Data\MELRADEX.mdb" > 'small letters ok
                m_SQLServer = False
                ' Every parsed field and the pooling flag are reset before the string is examined,
                ' so nothing from the previous string remains.
                m_JetPath = ""
                m_SQLDBName = ""
                m_SQLServerName = ""
                _SQLFailoverPartner = ""
                m_NoConnPooling = False

                ' The checks are case-insensitive and run in this order: Jet provider first, then
                ' Database=, then initial catalog=. Only the initial catalog branch fills the
                ' server name, and a string matching none of them leaves the class neither Jet nor
                ' SQL Server.
                If InStr(m_DBConnString, "Provider=Microsoft.Jet.OLEDB.4.0", CompareMethod.Text) > 0 Then
                    m_JetPath = ExtractOperand(m_DBConnString, "Data Source")

                ElseIf InStr(m_DBConnString, "Database=", CompareMethod.Text) > 0 Then
                    m_SQLServer = True
                    m_SQLDBName = ExtractOperand(m_DBConnString, "Database")

                ElseIf InStr(m_DBConnString, "initial catalog=", CompareMethod.Text) > 0 Then
                    m_SQLServer = True
                    m_SQLDBName = ExtractOperand(m_DBConnString, "initial catalog")
                    m_SQLServerName = ExtractOperand(m_DBConnString, "Server")

                End If
                _SQLFailoverPartner = ExtractOperand(m_DBConnString, "Failover Partner")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Finds Keyword case-insensitively and returns its value in the original case, up to the next
    ''' ";" or the end of the string; it returns "" when the keyword is absent.
    ''' </summary>
    Private Function ExtractOperand(ByRef FullString As String, ByVal Keyword As String, Optional ByVal RemoveOperand As Boolean = False) As String
        Dim Pos1 As Integer
        Dim Pos2 As Integer
        ExtractOperand = ""

        'Dont delimit on embedded semicolon.
        Dim TempStr As String
        ' The leading ";" lets the first pair match the same ";keyword=" pattern as all later
        ' pairs. The Extended Properties opening quote is replaced by ";", so the value of that
        ' keyword starts with a delimiter.
        TempStr = Replace(";" & FullString, "Extended Properties=""", "Extended Properties=;", 1, -1, CompareMethod.Text)

        ' Lowercasing both sides gives a case-insensitive match, and InStr returns a 1-based
        ' position, or 0 when nothing is found.
        Pos1 = InStr(LCase(TempStr), ";" & LCase(Keyword) & "=", CompareMethod.Binary)
        If Pos1 <> 0 Then
            ' Skips the ";", the keyword and the "=". In ";Data Source=C:\a.mdb;X=1" the match is
            ' at 1, the keyword is 11 characters long, and 1 + 13 = 14 is where "C" starts.
            Pos1 = Pos1 + Len(Keyword) + 2
            Pos2 = InStr(Pos1, TempStr, ";", CompareMethod.Binary)
            ' For the last pair with no trailing ";", the value runs to the end; in the example
            ' the next ";" is at 22, so Mid(14, 8) returns "C:\a.mdb".
            If Pos2 = 0 Then Pos2 = Len(TempStr) + 1
            ExtractOperand = Mid(TempStr, Pos1, Pos2 - Pos1)

            If RemoveOperand Then
                'Adjust pos1 to include the keyword.
                Pos1 = Pos1 - Len(Keyword) - 1
                Mid(TempStr, Pos1, Pos2 - Pos1 + 1) = "" 'Remove keyword and operand, leaving the delimiter
                FullString = Mid(TempStr, 2) 'Remove first inserted delimeter
            End If
        End If
    End Function

    Public ReadOnly Property DatabaseName() As String
        Get
            If m_SQLServer Then
                Return m_SQLDBName
            Else
                Dim x As String = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetFileFromPath(m_JetPath)
                ' Drops the last four characters of the file name, so "C:\Data\Sales.mdb" gives
                ' "Sales".
                Return Left(x, Len(x) - 4) 'remove .mdb
            End If
        End Get
    End Property

    ''' <summary>Database Path for either Sql or Jet.</summary>
    Public ReadOnly Property DatabasePath() As String
        Get
            If m_SQLServer Then
                ' Message 2046 is used as a format string, with the database name as {0} and the
                ' server name as {1}.
                Return String.Format(MELRADEXMsgManager4.MELRADEX_Msg(2046), m_SQLDBName, m_SQLServerName)
            Else
                Return m_JetPath
            End If
        End Get
    End Property

    ''' <summary>Database path for bak, LockFolder}</summary>
    Public ReadOnly Property LockPath() As String
        Get
            Dim sFolderName As String

            If m_SQLServer Then
                ' The DB info folder is the default; a "LockFolder" control value overrides it,
                ' and a trailing backslash is ensured.
                sFolderName = Me.DBInfoFolder
                sFolderName = MELRADEXMsgManager4.cMELRADEX.MELRADEX_BackslashAtEnd(Me.ControlValueGet("LockFolder", sFolderName), "\")
                If Not IO.Directory.Exists(sFolderName) Then
                    ' A failed create is only logged, so the returned folder may not exist.
                    Try 'Exception here if say C:\Temp requires elevated privilage.
                        IO.Directory.CreateDirectory(sFolderName)
                    Catch ex As Exception
                        MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
                    End Try
                End If
            Else
                ' For Jet, this is the folder of the UNC form of JetPath.
                sFolderName = MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetDirFromPath(MELRADEXMsgManager4.cMELRADEX.MELRADEX_UNCPath(m_JetPath), True)
            End If
            Return sFolderName
        End Get
    End Property

    Public ReadOnly Property IsJet() As Boolean
        Get
            ' A raw DBConnString using some other driver leaves JetPath empty and m_SQLServer
            ' False, so both IsJet and IsSqlServer return False.
            Return Len(m_JetPath) > 0 And Not m_SQLServer
        End Get
    End Property

    Public ReadOnly Property IsSqlServer() As Boolean
        Get
            Return m_SQLServer
        End Get
    End Property

    Public ReadOnly Property IsSqlServer2005() As Boolean
        Get
            ' Version 9 corresponds to SQL 2005 according to the m_SqlVersionNum comment, so this
            ' is true for 2005 and later.
            Return m_SqlVersionNum >= 9
        End Get
    End Property

    ''' <summary>
    ''' Text form of the limit. It differs from MaxTextLengthNum only on version 9 and later without
    ''' AsIndex, where it returns "Max" instead of 4000; Jet gives 255 whether or not AsIndex is
    ''' set.
    ''' </summary>
    Public ReadOnly Property MaxTextLength(Optional ByVal AsIndex As Boolean = False) As String
        Get
            If m_SqlVersionNum >= 9 Then
                If AsIndex Then
                    Return "400" 'Values longer than 900 bytes cause create index error.
                Else
                    Return "Max"
                End If
            ElseIf m_SQLServer Then
                If AsIndex Then
                    Return "400"
                Else
                    Return "2000"
                End If
            Else
                Return "255"
            End If
        End Get
    End Property

    ''' <summary>
    ''' LoadOleParameters uses the non-index value of this as the Size of every string parameter.
    ''' </summary>
    Public ReadOnly Property MaxTextLengthNum(Optional ByVal AsIndex As Boolean = False) As Integer
        Get
            If m_SqlVersionNum >= 9 Then
                If AsIndex Then
                    Return 400 'Values longer than 900 bytes cause create index error.
                Else
                    Return 4000
                End If
            ElseIf m_SQLServer Then
                If AsIndex Then
                    Return 400
                Else
                    Return 2000
                End If
            Else
                Return 255
            End If
        End Get
    End Property
End Class
