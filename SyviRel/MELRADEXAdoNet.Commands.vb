' Runs SQL through either SqlClient or OleDb, chosen by m_SQLServer. It can fill a DataTable
' through a data adapter, run a one-off non-query or scalar command, or run a command that is
' handed back to the caller by reference. Each public routine follows the same steps: it takes
' ClassLock, pushes a routine id and calls OpenDatabase. It then does its work inside a Do While
' loop whose exceptions go to HandleDataException; the loop runs again only when that call leaves
' LoopAgain True. A handled error that ends the loop is rethrown with the SQL text appended.
' CloseDB(False) runs only when OpenDatabase reported PrevConnected True, then the routine id is
' popped and ClassLock released; new commands get parameters from LoadSQLParameters or
' LoadOleParameters, while reused commands only receive new values.
Imports System.Text
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports DorleTra

Partial Public Class MELRADEXAdoNet
    Implements IDisposable

#Region "Public Variables"

    ''' <summary>
    ''' Public so callers can reach the OleDb connection. FillDataTable creates it from
    ''' m_DBConnString when it is Nothing, and the OleDb branches bind the commands they build to
    ''' it.
    ''' </summary>
    Public OleDBConnection As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' SqlClient counterpart of OleDBConnection, used when m_SQLServer is True. FillDataTable
    ''' creates it lazily from m_DBConnString, while ExecuteCmd and ExecutePreparedCmd bind commands
    ''' to it as it stands.
    ''' </summary>
    Public SQLDBConnection As System.Data.SqlClient.SqlConnection

#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Selects the provider for each call in this file: True routes work through SqlClient objects,
    ''' False through OleDb objects.
    ''' </summary>
    Private m_SQLServer As Boolean

#End Region

    ''' <summary>
    ''' Loads the result of SQL into a DataTable, returns it through DT and returns the adapter's
    ''' row count through RecordsLoaded. The target is DT if given, else Table, else a new table;
    ''' unless Append is True it is cleared first. When a command is passed in through SQLCommand or
    ''' OleCommand, its CommandText, CommandType and timeout are kept and only its connection,
    ''' transaction and parameter values are refreshed, so SQL is then used only in the error
    ''' message.
    ''' </summary>
    Public Sub FillDataTable(ByVal SQL As String, Optional ByRef DT As DataTable = Nothing, _
                             Optional CommandType As CommandType = CommandType.Text, _
                             Optional CommandTimeout As Integer = 600, _
                             Optional ByVal Params() As Object = Nothing, _
                             Optional ByVal ParamNames() As String = Nothing, _
                             Optional ByVal Append As Boolean = False, _
                             Optional Table As DataTable = Nothing, _
                             Optional ByRef RecordsLoaded As Integer = Nothing, _
                             Optional ByRef SQLCommand As SqlCommand = Nothing, _
                             Optional ByRef OleCommand As OleDbCommand = Nothing, _
                             Optional ByVal UsePrepare As Boolean = False)
        ' Starts True so the loop runs at least once. Each pass sets it False, and another pass
        ' happens only if HandleDataException leaves it True.
        Dim LoopAgain As Boolean = True
        ' Assigned only in the SQL Server branch when this call creates the command. It tells the
        ' inner Finally to dispose that command and set the ByRef argument to Nothing.
        Dim DisposeCommand As Boolean
        ' Filled by OpenDatabase. When True, the outer Finally calls CloseDB(False) once, after
        ' all retries.
        Dim PrevConnected As Boolean
        ' Deadline handed to HandleDataException with each exception. Because it is computed once
        ' before the loop, every retry of one call shares the same 12-minute UTC window.
        Dim DataTimeout As Date = DateTime.UtcNow.AddMinutes(12)
        ' CurRetryLoop, DoRetry and CaptureError carry retry bookkeeping across passes. They are
        ' handed to HandleDataException with every exception and are not read anywhere else in
        ' this method.
        Dim CurRetryLoop As Integer
        Dim DoRetry As Boolean
        Dim CaptureError As Boolean
        Dim RoutineId As Integer

        ' The outer Try makes sure ClassLock is released and the routine id popped even when a
        ' retry ends in an exception.
        Try

            'Single thread this routine
            ClassLock.WaitOne()

            ' The id is kept so the outer Finally pops exactly this entry.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.FillDataTable", -2)
            ' Forcing UsePrepare off makes DisposeCommand below always True, so a SqlCommand
            ' created here is disposed rather than handed back to the caller.
            UsePrepare = False

            ' Opened once, outside the retry loop. ExecuteCmd and ExecutePreparedCmd instead call
            ' OpenDatabase on every pass.
            Call OpenDatabase("", PrevConnected, True)

            Do While LoopAgain = True

                Try

                    ' Nothing for an Integer is 0, so a failed pass never leaves behind a count
                    ' from an earlier attempt.
                    RecordsLoaded = Nothing
                    ' Cleared first so that a pass finishing without an exception ends the loop.
                    LoopAgain = False

                    If CommandType <> System.Data.CommandType.Text Then UsePrepare = False
                    'Ensure we don't duplicate records in the table
                    If DT Is Nothing Then
                        ' Table is used only when DT is Nothing; if both are supplied, Table is
                        ' ignored.
                        If Table Is Nothing Then
                            DT = New DataTable
                        Else
                            ' The caller's table object is used directly, so rows land in Table
                            ' itself and DT refers to the same object.
                            DT = Table
                            If Append = False Then
                                DT.Clear()

                                cMELRADEX.cMELRADEXLog.InsertMsg("Table cleared of all records. ", True, True)
                            End If
                        End If
                    Else
                        ' On a retry DT is already set, so this branch runs and drops any rows a
                        ' failed pass loaded. With Append True those rows stay, and the refill is
                        ' applied on top of them.
                        If Append = False Then
                            DT.Clear()

                            cMELRADEX.cMELRADEXLog.InsertMsg("Table cleared of all records. ", True, True)
                        End If
                    End If

                    ' Everything up to the Fill is repeated once per provider, so a change to one
                    ' branch usually needs the same change in the other.
                    If m_SQLServer = True Then

                        'Make sure basic objects exists.
                        If SQLDBConnection Is Nothing Then
                            ' Created but not opened here. A data adapter's Fill opens a closed
                            ' connection itself and closes it again afterwards.
                            SQLDBConnection = New System.Data.SqlClient.SqlConnection
                            SQLDBConnection.ConnectionString = m_DBConnString
                        End If
                        ' When no command is supplied, one is built from SQL, CommandType and
                        ' CommandTimeout, with parameters loaded by name. A supplied command keeps
                        ' its own definition.
                        If SQLCommand Is Nothing Then
                            SQLCommand = New System.Data.SqlClient.SqlCommand
                            DisposeCommand = Not UsePrepare

                            With SQLCommand
                                .CommandText = SQL
                                .CommandTimeout = CommandTimeout
                                .CommandType = CommandType
                                .Connection = SQLDBConnection
                                .Transaction = SQLTransaction

                                ' The log text is built only when logging is active, so nothing is
                                ' allocated otherwise.
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                                ' ParamSrcColumn is Nothing, so each parameter takes its value
                                ' from Params rather than from a source column.
                                LoadSQLParameters(SQLCommand, Params, ParamNames, Nothing)
                            End With

                        Else
                            With SQLCommand

                                ' Rebinding makes a command kept from an earlier call use the
                                ' current SQLDBConnection and SQLTransaction instead of the ones
                                ' it was created with.
                                .Connection = SQLDBConnection
                                .Transaction = SQLTransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If
                            End With
                            ' The parameter collection is not rebuilt on this path. Params goes to
                            ' SetSQLParameterValues, not LoadSQLParameters, so its order must
                            ' match the command's existing parameters.
                            SetSQLParameterValues(SQLCommand, Params)
                        End If

                        Using SQLDataAdapter As New SqlDataAdapter()

                            ' Fill returns the number of rows added or refreshed in DT, and that
                            ' number becomes RecordsLoaded.
                            SQLDataAdapter.SelectCommand = SQLCommand
                            'Fill the table
                            RecordsLoaded = SQLDataAdapter.Fill(DT)

                        End Using

                    Else
                        'Make sure basic objects exists.
                        If OleDBConnection Is Nothing Then
                            OleDBConnection = New OleDbConnection
                            OleDBConnection.ConnectionString = m_DBConnString
                        End If
                        ' DisposeCommand is not assigned in this branch, so an OleDbCommand
                        ' created by this call is left undisposed and returned through OleCommand.
                        If OleCommand Is Nothing Then
                            OleCommand = New OleDbCommand

                            With OleCommand
                                .CommandText = SQL
                                .CommandTimeout = CommandTimeout
                                .CommandType = CommandType
                                .Connection = OleDBConnection
                                .Transaction = OLETransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                                'Load the Select statement parameters
                                LoadOleParameters(OleCommand, Params, ParamNames, Nothing)
                            End With

                        Else
                            With OleCommand

                                .Connection = OleDBConnection
                                .Transaction = OLETransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                            End With
                            ' As on the SQL Server path, a reused OleDbCommand keeps its parameter
                            ' collection and only has Params passed in.
                            SetOleParameterValues(OleCommand, Params)
                        End If

                        Using OleDataAdapter As New OleDb.OleDbDataAdapter()
                            OleDataAdapter.SelectCommand = OleCommand
                            'Fill the table
                            RecordsLoaded = OleDataAdapter.Fill(DT)
                        End Using

                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        ' The count is logged together with TransactionNestingLevel, which shows
                        ' the transaction depth the fill ran under.
                        cMELRADEX.cMELRADEXLog.InsertMsg(RecordsLoaded & " records loaded or refreshed. TransactionNestingLevel=" & TransactionNestingLevel, True, True)
                    End If

                Catch ex As Exception

                    ' A new string for each exception. It is passed to HandleDataException and
                    ' compared below once retrying has ended.
                    Dim PrevErrorNumber As String = ""

                    ' A True result means the handler took the exception: either LoopAgain came
                    ' back True for another pass, or retrying ended and the exception is rethrown
                    ' below with the SQL and row errors attached. False sends it to
                    ' MELRADEX_AssertErrAttach and rethrows it unchanged.
                    If HandleDataException(ex, DT, LoopAgain, DataTimeout, False, PrevErrorNumber, CurRetryLoop, DoRetry, CaptureError) Then

                        ' When LoopAgain is True the Throw is skipped, so the Catch ends quietly,
                        ' the Finally runs and the Do While starts another pass.
                        If LoopAgain = False Then 'End retry process

                            If PrevErrorNumber = "3073" Then
                                Call DisplayDataAdapter(Nothing, Nothing)
                            End If

                            'Provide an opportunity to show the data adapter state
                            Dim SB As New StringBuilder(512)
                            ' The message is laid out as the exception text, a line break, then
                            ' SQL= and the SQL argument. For a reused command, that argument may
                            ' not match its CommandText.
                            SB.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            SB.Append(vbCrLf)
                            SB.Append("SQL=")
                            SB.Append(SQL)

                            'Add up to 4 dataset errors
                            If DT IsNot Nothing AndAlso DT.HasErrors = True Then
                                Dim ErrorRows() As DataRow
                                Dim Index As Integer

                                ' GetErrors returns only rows that carry an error. Example: with
                                ' seven such rows, indexes 0 to 3 are appended and the loop exits
                                ' at index 4, so at most four row messages follow the SQL line.
                                ErrorRows = DT.GetErrors
                                For Index = 0 To ErrorRows.GetLength(0) - 1
                                    If Index > 3 Then Exit For

                                    SB.Append(vbCrLf)
                                    SB.Append(ErrorRows(Index).RowError)
                                Next
                            End If

                            'finish with original execption attached
                            Throw New Exception(SB.ToString, ex)

                        End If

                        'continue with retry

                    Else

                        'Cought by outter exception handler
                        Call MELRADEX_AssertErrAttach(ex, "", "")
                        ' A bare Throw keeps the original stack trace. The outer Catch then calls
                        ' MELRADEX_AssertErrAttach again before rethrowing.
                        Throw

                    End If


                Finally

                    ' Runs after every pass, whether it succeeded or failed. The ByRef SQLCommand
                    ' becomes Nothing for the caller too, and after a failed pass the next retry
                    ' rebuilds the command from SQL.
                    If DisposeCommand = True Then
                        If m_SQLServer = True Then
                            SQLCommand.Dispose()
                            SQLCommand = Nothing
                        Else
                            OleCommand.Dispose()
                            OleCommand = Nothing
                        End If

                    End If

                End Try

            Loop

        Catch ex As Exception

            ' Adds context to any exception leaving the loop, including the one built with the SQL
            ' text, then rethrows it.
            Call MELRADEX_AssertErrAttach(ex, "", "")

            Throw

        Finally

            ' Matches the single OpenDatabase call before the loop, so CloseDB(False) runs at most
            ' once per call, on success or failure.
            If PrevConnected = True Then
                CloseDB(False)
            Else
                'No close done.
            End If

            ' Popped while ClassLock is still held.
            Call cMELRADEX.MELRADEX_RoutinePop(RoutineId)

            'Single thread this routine
            ClassLock.ReleaseMutex()

        End Try

    End Sub

    ''' <summary>
    ''' Runs SQL with a new command on each pass and returns a count. Normally that is
    ''' ExecuteNonQuery's result; with ReturnScalar True it is 1 when a real value came back and 0
    ''' when the scalar is Nothing or DBNull, and the scalar itself is returned through ScalarValue.
    ''' The command is created and disposed inside each pass, so nothing is kept between calls.
    ''' </summary>
    Public Function ExecuteCmd( _
                 ByVal SQL As String, _
                 Optional ByVal CommandType As CommandType = CommandType.Text, _
                 Optional ByVal CommandTimeout As Integer = 600, _
                 Optional ByVal Params() As Object = Nothing, _
                 Optional ByVal ParamNames() As String = Nothing, _
                 Optional ByRef ScalarValue As Object = Nothing, _
                 Optional ByVal ReturnScalar As Boolean = False) _
                 As Integer

        Dim LoopAgain As Boolean = True
        Dim RoutineId As Integer
        Dim PrevConnected As Boolean
        ' Computed once, so every retry in this call works against the same 12-minute deadline.
        Dim DataTimeout As Date = DateTime.UtcNow.AddMinutes(12)
        Dim CurRetryLoop As Integer
        Dim DoRetry As Boolean
        ' Set by HandleDataException. It decides whether the transaction is rolled back on an
        ' unhandled error and whether CommitTransaction runs in the inner Finally.
        Dim DoRollBack As Boolean
        Dim RecordsAffected As Integer

        Try

            'Single thread this routine
            ClassLock.WaitOne()

            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ExecuteCmd", -2)

            Do While LoopAgain = True

                Try

                    LoopAgain = False
                    ' Opened inside the loop, so every pass reopens if needed and the inner
                    ' Finally can close again after each pass.
                    Call OpenDatabase("", PrevConnected, True)

                    If m_SQLServer = True Then
                        ' Using disposes the command at the end of every pass, including failed
                        ' ones.
                        Using SQLCommand As New SqlCommand

                            With SQLCommand
                                .CommandText = SQL
                                .CommandTimeout = CommandTimeout
                                .CommandType = CommandType
                                .Connection = SQLDBConnection
                                .Transaction = SQLTransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                                LoadSQLParameters(SQLCommand, Params, ParamNames, Nothing)

                                ' Example: for a COUNT query that yields 0, ScalarValue is 0 and
                                ' the return value is 1, because only Nothing or DBNull give 0.
                                ' The return value reports whether a value came back, not the
                                ' value itself.
                                If ReturnScalar = True Then
                                    ScalarValue = .ExecuteScalar()
                                    If ScalarValue Is Nothing OrElse IsDBNull(ScalarValue) Then
                                        RecordsAffected = 0
                                    Else
                                        RecordsAffected = 1
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" & ScalarValue.ToString, True, True)
                                        End If
                                    End If
                                Else
                                    ' ExecuteNonQuery returns the rows changed by INSERT, UPDATE
                                    ' or DELETE, and -1 for other statements.
                                    RecordsAffected = .ExecuteNonQuery()
                                End If
                            End With

                        End Using
                    Else

                        Using OleCommand As New OleDbCommand

                            With OleCommand
                                .CommandText = SQL
                                .CommandTimeout = CommandTimeout
                                .CommandType = CommandType
                                .Connection = OleDBConnection
                                ' A negative m_TransNestIndex leaves Transaction unset. Otherwise
                                ' the command gets the top entry of m_OLETransaction, read with
                                ' Peek so the entry stays in place.
                                If m_TransNestIndex >= 0 Then
                                    .Transaction = m_OLETransaction.Peek
                                End If

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                                LoadOleParameters(OleCommand, Params, ParamNames, Nothing)

                                If ReturnScalar = True Then
                                    ScalarValue = .ExecuteScalar()
                                    If ScalarValue Is Nothing OrElse IsDBNull(ScalarValue) Then
                                        RecordsAffected = 0
                                    Else
                                        RecordsAffected = 1
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" & ScalarValue.ToString, True, True)
                                        End If
                                    End If
                                Else
                                    RecordsAffected = .ExecuteNonQuery()
                                End If

                            End With

                        End Using

                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(RecordsAffected & " records affected by command. TransactionNestingLevel=" & TransactionNestingLevel, True, True)
                    End If

                Catch ex As Exception

                    Dim PrevErrorNumber As String = ""

                    ' The table argument is Nothing because no DataTable is involved. DoRollBack
                    ' takes the position that FillDataTable gives to CaptureError.
                    If HandleDataException(ex, Nothing, LoopAgain, DataTimeout, False, PrevErrorNumber, CurRetryLoop, DoRetry, DoRollBack) Then

                        If LoopAgain = False Then 'End retry process

                            If PrevErrorNumber = "3073" Then
                                Call DisplayDataAdapter(Nothing, Nothing)
                            End If

                            'Provide an opportunity to show the data adapter state
                            Dim SB As New StringBuilder(512)
                            SB.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            SB.Append(vbCrLf)
                            SB.Append("SQL=")
                            SB.Append(SQL)

                            'finish with original execption attached
                            Throw New Exception(SB.ToString, ex)

                        End If

                        'continue with retry

                    Else

                        'Cought by outter exception handler
                        Call MELRADEX_AssertErrAttach(ex, "", "")

                        'If here a fatal unrecoverable ADO.Net error has occured that requires a database close and open. 
                        If DoRollBack = True Then
                            ' Rolled back before rethrowing. DoRollBack is then cleared, so the
                            ' Finally below does not go on to call CommitTransaction.
                            Call RollbackTransaction(False)
                            DoRollBack = False
                        End If

                        Throw

                    End If

                Finally

                    ' CommitTransaction(False) runs whenever DoRollBack is still True here.
                    ' Because the unhandled path clears it, this happens only after a handled
                    ' exception set it. Since nothing resets it afterwards, it also stays True on
                    ' later passes.
                    If DoRollBack = True Then
                        Call CommitTransaction(False)
                    End If

                    ' Unlike in FillDataTable, closing happens once per pass, matching the
                    ' OpenDatabase call at the top of each pass.
                    If PrevConnected = True Then
                        CloseDB(False)
                    Else
                        'No close done.
                    End If

                End Try

            Loop

        Catch ex As Exception

            'Cought by outter exception handler

            Throw

        Finally

            ' Pops the id pushed on entry, whatever the outcome.
            Call cMELRADEX.MELRADEX_RoutinePop(RoutineId)

            'Single thread this routine
            ClassLock.ReleaseMutex()

        End Try

        ' Reached only when a pass completed without an exception, so this is that pass's count.
        Return RecordsAffected

    End Function

    ''' <summary>
    ''' Works like ExecuteCmd, but always uses CommandType.Text, defaults to a 60-second timeout and
    ''' returns the command it builds through SQLCommand or OleCommand. Both ByRef commands are set
    ''' to Nothing on entry, so any command passed in is dropped and a new one is built from SQL on
    ''' each call. The reuse branches below are taken only on later retry passes that still hold a
    ''' command.
    ''' </summary>
    Public Function ExecutePreparedCmd( _
                 ByVal SQL As String, _
                 Optional ByRef SQLCommand As SqlCommand = Nothing, _
                 Optional ByRef OleCommand As OleDbCommand = Nothing, _
                 Optional ByVal CommandTimeout As Integer = 60, _
                 Optional ByVal Params() As Object = Nothing, _
                 Optional ByVal ParamNames() As String = Nothing, _
                 Optional ByRef ScalarValue As Object = Nothing, _
                 Optional ByVal ReturnScalar As Boolean = False) _
                 As Integer

        Dim LoopAgain As Boolean = True
        Dim RoutineId As Integer
        Dim PrevConnected As Boolean
        Dim DataTimeout As Date = DateTime.UtcNow.AddMinutes(12)
        Dim CurRetryLoop As Integer
        Dim DoRetry As Boolean
        Dim DoRollBack As Boolean
        Dim RecordsAffected As Integer

        Try
            'Single thread this routine
            ClassLock.WaitOne()

            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ExecutePreparedCmd", -2)


            ' Cleared before the loop, so the first pass always builds a new command.
            SQLCommand = Nothing
            OleCommand = Nothing

            Do While LoopAgain = True

                Try

                    LoopAgain = False

                    Call OpenDatabase("", PrevConnected, True)

                    If m_SQLServer = True Then

                        ' On the first pass this is always Nothing, because both commands were
                        ' cleared on entry.
                        If SQLCommand Is Nothing Then 'Only process parameters once per command
                            SQLCommand = New SqlCommand

                            With SQLCommand
                                .CommandText = SQL
                                .CommandTimeout = CommandTimeout
                                .CommandType = CommandType.Text
                                .Connection = SQLDBConnection
                                .Transaction = SQLTransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                                Call LoadSQLParameters(SQLCommand, Params, ParamNames, Nothing)

                            End With

                        Else
                            With SQLCommand

                                .Connection = SQLDBConnection
                                .Transaction = SQLTransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    ' The Prepared prefix in the log marks a pass that reused a
                                    ' command instead of building one.
                                    SB.Append("Prepared SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                            End With

                            Call SetSQLParameterValues(SQLCommand, Params)

                        End If

                        ' The command is not disposed after running. It stays with the caller
                        ' through the ByRef SQLCommand argument.
                        If ReturnScalar = True Then
                            ScalarValue = SQLCommand.ExecuteScalar()
                            If ScalarValue Is Nothing OrElse IsDBNull(ScalarValue) Then
                                RecordsAffected = 0
                            Else
                                RecordsAffected = 1
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" & ScalarValue.ToString, True, True)
                                End If
                            End If
                        Else
                            RecordsAffected = SQLCommand.ExecuteNonQuery()
                        End If

                    Else

                        ' An OleDbCommand is never discarded on a retry, so later passes come
                        ' through the Else branch and only receive new parameter values.
                        If OleCommand Is Nothing Then 'Only process parameters once per command
                            OleCommand = New OleDbCommand

                            With OleCommand
                                .CommandText = SQL
                                .CommandTimeout = CommandTimeout
                                .CommandType = CommandType.Text
                                .Connection = OleDBConnection
                                .Transaction = OLETransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                                Call LoadOleParameters(OleCommand, Params, ParamNames, Nothing)

                            End With

                        Else
                            With OleCommand

                                .Connection = OleDBConnection
                                .Transaction = OLETransaction

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    Dim SB As New StringBuilder(512)

                                    SB.Append("Prepared SQL=")
                                    SB.Append(.CommandText)
                                    SB.Append(", CommandType=")
                                    SB.Append(.CommandType.ToString)

                                    cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                                End If

                            End With

                            Call SetOleParameterValues(OleCommand, Params)

                        End If

                        If ReturnScalar = True Then
                            ScalarValue = OleCommand.ExecuteScalar()
                            If ScalarValue Is Nothing OrElse IsDBNull(ScalarValue) Then
                                RecordsAffected = 0
                            Else
                                RecordsAffected = 1
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" & ScalarValue.ToString, True, True)
                                End If
                            End If
                        Else
                            RecordsAffected = OleCommand.ExecuteNonQuery()
                        End If

                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(RecordsAffected & " records affected by command. TransactionNestingLevel=" & TransactionNestingLevel, True, True)
                    End If

                Catch ex As Exception

                    Dim PrevErrorNumber As String = ""

                    ' The same handler contract as in ExecuteCmd, with the result deciding between
                    ' retry, a rethrow with the SQL text, or an unchanged rethrow.
                    If HandleDataException(ex, Nothing, LoopAgain, DataTimeout, False, PrevErrorNumber, CurRetryLoop, DoRetry, DoRollBack) Then

                        If LoopAgain = False Then 'End retry process

                            If PrevErrorNumber = "3073" Then
                                Call DisplayDataAdapter(Nothing, Nothing)
                            End If

                            'Provide an opportunity to show the data adapter state
                            Dim SB As New StringBuilder(512)
                            SB.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            SB.Append(vbCrLf)
                            SB.Append("SQL=")
                            SB.Append(SQL)

                            'finish with original execption attached
                            Throw New Exception(SB.ToString, ex)

                        End If

                        ' On a retry request the SQL Server command is disposed and nulled, so the
                        ' next pass rebuilds it from SQL with new parameters through
                        ' LoadSQLParameters.
                        If DoRetry = True AndAlso IsSqlServer = True Then
                            SQLCommand.Dispose()
                            SQLCommand = Nothing
                        End If

                    Else

                        'Cought by outter exception handler
                        Call MELRADEX_AssertErrAttach(ex, "", "")

                        'If here a fatal unrecoverable ADO.Net error has occured that requires a database close and open. 
                        If DoRollBack = True Then
                            Call RollbackTransaction(False)
                            DoRollBack = False
                        End If

                        Throw

                    End If

                Finally

                    ' As in ExecuteCmd, this runs after every pass while DoRollBack is still True.
                    If DoRollBack = True Then
                        Call CommitTransaction(False)
                    End If

                    ' Closes after each pass when OpenDatabase reported PrevConnected True,
                    ' matching the open at the top of the pass.
                    If PrevConnected = True Then
                        Call CloseDB(False)
                    Else
                        'No close done.
                    End If

                End Try

            Loop

        Catch ex As Exception

            ' Rethrows without adding context; the handled paths above have already attached it.
            Throw

        Finally

            'Single thread this routine
            ClassLock.ReleaseMutex()

            ' Here the mutex is released before the routine id is popped, the reverse of the order
            ' in the other two methods.
            Call cMELRADEX.MELRADEX_RoutinePop(RoutineId)

        End Try

        ' Reached only after a pass without an exception, and the command stays available to the
        ' caller through the ByRef arguments.
        Return RecordsAffected

    End Function

    Private Sub LoadSQLParameters(ByVal SQLCommand As SqlClient.SqlCommand, ByVal Params() As Object, ByVal ParamNames() As String, Optional ByVal ParamSrcColumn() As String = Nothing)
        'ParamSource columns are used to indicate that the specific parameter get a value fromt he associated column/version in the row argument.
        Dim Index As Integer
        Dim SQLParam As SqlClient.SqlParameter

        Try

            'Build parameter objects
            If Params IsNot Nothing Then
                ' Index is shared with ParamNames and ParamSrcColumn, so the same position in each
                ' array describes the same parameter.
                For Index = LBound(Params) To UBound(Params)

                    SQLParam = New SqlClient.SqlParameter()

                    'Establish the parameter name
                    If ParamNames IsNot Nothing AndAlso Index < UBound(ParamNames) + 1 AndAlso Len(ParamNames(Index)) > 0 Then
                        ' Example: three values with ParamNames {"Id", "@Name"} give @Id, @Name
                        ' and @Param2. The bound check stops a shorter ParamNames from being
                        ' indexed past its end, and an empty or Nothing name also falls back to
                        ' @Param plus the index.
                        SQLParam.ParameterName = ParamNames(Index)
                        If SQLParam.ParameterName.StartsWith("@") = False Then SQLParam.ParameterName = "@" & SQLParam.ParameterName
                    Else
                        SQLParam.ParameterName = "@Param" & Index.ToString
                    End If

                    'Establish the parameter type
                    With SQLParam
                        ' Any value whose VarType is not listed, including DBNull.Value, reaches
                        ' Case Else. There Nothing, DBNull and Guid are accepted; everything else
                        ' raises the ApplicationException.
                        Select Case VarType(Params(Index))
                            ' VarType reports Integer for Int32 and Short for Int16. A VB Long is
                            ' Int64 and is handled separately below.
                            Case VariantType.Integer
                                .DbType = DbType.Int32

                            Case VariantType.Short
                                .DbType = DbType.Int16

                            Case VariantType.Date
                                .DbType = DbType.DateTime

                            Case VariantType.Single
                                .DbType = DbType.Single

                            Case VariantType.Double
                                .DbType = DbType.Double

                            ' Decimal values are sent as Currency, which is SQL Server money with
                            ' four decimal places. Long (Int64) values are sent as Int64.
                            Case VariantType.Decimal
                                .DbType = DbType.Currency

                            Case VariantType.Long
                                .DbType = DbType.Int64

                            Case VariantType.String
                                .DbType = DbType.String
                                ' Strings get a fixed Size from MaxTextLengthNum(False) instead of
                                ' the length of the value.
                                .Size = MaxTextLengthNum(False)

                            Case VariantType.Boolean
                                .DbType = DbType.Boolean

                            Case VariantType.Byte
                                .DbType = DbType.Byte

                            Case Else
                                If Params(Index) Is Nothing OrElse IsDBNull(Params(Index)) Then
                                    'Keep the default DbType; the value is sent as a database null.
                                ElseIf Params(Index).GetType Is GetType(System.Guid) Then
                                    ' Guid has no case of its own in this Select, so it is matched
                                    ' by its runtime type.
                                    .DbType = DbType.Guid
                                Else
                                    ' Example: a Char or a byte array reaches this point and stops
                                    ' the whole load, so callers must convert such values before
                                    ' passing them.
                                    Throw New ApplicationException("Unknown variable type parameter=" & VarType(Params(Index)).ToString & " for parameter=" & Index)
                                End If
                        End Select

                        'Establish the data future data direction
                        .Direction = ParameterDirection.Input

                        'Provide support for FillDataTable to load parameters from the source tables.
                        If ParamSrcColumn Is Nothing Then
                            ' Nothing is replaced with DBNull.Value, because ADO.NET treats a
                            ' parameter whose Value is Nothing as not supplied.
                            .Value = If(Params(Index), DBNull.Value)
                            .SourceColumnNullMapping = False
                        Else
                            .SourceColumnNullMapping = True
                            ' Entries have the form "Column Version", split at the first space.
                            ' Example: "Amount Original" gives SourceColumn Amount with
                            ' DataRowVersion.Original, while "Amount" alone uses Current. A
                            ' leading space fails the > 0 test, so the whole string becomes the
                            ' column name.
                            Dim DelimitedIndex As Integer = ParamSrcColumn(Index).IndexOf(" ")
                            If DelimitedIndex > 0 Then
                                Dim SourceColumn As String = ParamSrcColumn(Index).Substring(0, DelimitedIndex)
                                Dim SourceVersion As String = ParamSrcColumn(Index).Substring(DelimitedIndex + 1)

                                .SourceColumn = SourceColumn
                                ' A version word that is not recognised, or differs in case such
                                ' as "original", matches no Case and leaves SourceVersion at its
                                ' default, Current.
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
                                .SourceColumn = ParamSrcColumn(Index)
                                .SourceVersion = DataRowVersion.Current
                            End If
                        End If
                    End With

                    'Add the parameter to the collection
                    SQLCommand.Parameters.Add(SQLParam)

                Next
            End If

            ' Counts every parameter on the command, so the log line lists any that were already
            ' present as well as those just added.
            If SQLCommand.Parameters.Count > 0 Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim SB As New StringBuilder(512) 'Build appropriate log entry
                    With SB
                        For Each SQLParam In SQLCommand.Parameters
                            .AppendFormat("{0}=""{1}"", ", SQLParam.ParameterName, cMELRADEX.MELRADEX_StringFromObj(SQLParam.Value))
                        Next
                        ' Each entry ends with ", ", so the last two characters are dropped. The
                        ' Count > 0 test guarantees at least one entry, so Remove never gets a
                        ' negative start.
                        .Remove(SB.Length - 2, 2) 'Remove trailing comma
                    End With
                    Call cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString, False, True)
                End If
            End If

        Catch ex As Exception

            ' Any failure, including the unknown-type ApplicationException, is annotated and
            ' rethrown. Parameters added before the failure stay on the command.
            Call MELRADEX_AssertErrAttach(ex, "", "")

            Throw

        End Try

    End Sub

End Class
