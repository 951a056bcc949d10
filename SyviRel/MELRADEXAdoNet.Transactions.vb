Option Strict On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Transactions
Imports DorleTra.MELRADEXCommon

Partial Public Class MELRADEXAdoNet
    Implements IDisposable

    Public Sub WriteConnectionInfo(Optional ByVal InfoFolder As String = "", Optional ByVal InfoFileName As String = "")
        Const RoutineName As String = "WriteConnectionInfo"
        Dim RoutineEntries As Integer
        Dim DBFilePath As String
        Dim InfoRow As DataRow
        Dim MyTable As DataTable
        Dim FileLockRetryUntil As DateTime
        Dim FileLockRetry As Boolean
        Dim TableName As String
        Try
            RoutineEntries = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet." & RoutineName, -2)

            'Establish the connection information file name.
            ClassLock.WaitOne()
            ' Empty arguments fall back to the instance folder and file name.
            If Len(InfoFolder) = 0 Then InfoFolder = DBInfoFolder
            If Len(InfoFileName) = 0 Then InfoFileName = DBInfoFileName
            DBFilePath = cMELRADEX.MELRADEX_BackslashAtEnd(InfoFolder) + InfoFileName
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("DBFilePath=" + DBFilePath + vbNewLine + _
                                String.Format("JetPath={0}, SQLServerName={1}, SQLDBName={2}, SQLFailoverPartner={3}", _
                                        JetPath, SQLServerName, SQLDBName, SQLFailoverPartner))
            End If

            'Set up a DataTable object for processing the Database file information.
            TableName = ModuleName
            MyTable = New DataTable(TableName)
            With MyTable
                .Columns.Add("JetPath", GetType(String))
                .Columns.Add("SQLServerName", GetType(String))
                .Columns.Add("SQLDBName", GetType(String))
                .Columns.Add("Register1", GetType(String))
                .Columns.Add("Register2", GetType(String))
                .Columns.Add("SQLFailoverPartner", GetType(String))

                'Try to read the Database information.
                If File.Exists(DBFilePath) Then
                    ' Values read from the file are accepted so the loaded row is Unchanged; only
                    ' a row created below shows as Added.
                    .ReadXml(DBFilePath)
                    .AcceptChanges()
                ElseIf Not Directory.Exists(InfoFolder) Then
                    ' The folder is created only when the file is missing, so the WriteXml below
                    ' has a place to write.
                    Directory.CreateDirectory(InfoFolder)
                End If
                If .Rows.Count = 0 Then
                    ' Only row 0 is compared and written; extra rows in the file are ignored.
                    InfoRow = .NewRow
                    InfoRow("JetPath") = JetPath
                    InfoRow("SQLServerName") = SQLServerName
                    InfoRow("SQLDBName") = SQLDBName
                    ' Concatenating "" turns a Nothing value into an empty string.
                    InfoRow("Register1") = Register1 + ""
                    InfoRow("Register2") = Register2 + ""
                    InfoRow("SQLFailoverPartner") = SQLFailoverPartner + ""
                    .Rows.Add(InfoRow)
                End If

                'If the DataRow is new or if changes were made then write the file information.
                If .Rows(0).RowState = DataRowState.Added OrElse _
                                cMELRADEX.MELRADEX_StringFromObj(.Rows(0)("JetPath")) <> JetPath OrElse _
                                cMELRADEX.MELRADEX_StringFromObj(.Rows(0)("SQLServerName")) <> SQLServerName OrElse _
                                cMELRADEX.MELRADEX_StringFromObj(.Rows(0)("SQLDBName")) <> SQLDBName OrElse _
                                cMELRADEX.MELRADEX_StringFromObj(.Rows(0)("Register1")) <> Register1 OrElse _
                                cMELRADEX.MELRADEX_StringFromObj(.Rows(0)("Register2")) <> Register2 OrElse _
                                cMELRADEX.MELRADEX_StringFromObj(.Rows(0)("SQLFailoverPartner")) <> SQLFailoverPartner _
                            Then
                    ' VB string comparison treats Nothing and "" as equal, so a Nothing property
                    ' does not count as a change. The file is rewritten only when the row is new
                    ' or a value differs.
                    .Rows(0)("JetPath") = JetPath
                    .Rows(0)("SQLServerName") = SQLServerName
                    .Rows(0)("SQLDBName") = SQLDBName
                    .Rows(0)("Register1") = Register1 + ""
                    .Rows(0)("Register2") = Register2 + ""
                    .Rows(0)("SQLFailoverPartner") = SQLFailoverPartner + ""
                    .AcceptChanges()
                    ForceAllUTCTimes(MyTable)

                    ' Attempt to write the Database information.
                    ' The file may be locked so send a message if we have to wait.
                    FileLockRetryUntil = DateTime.UtcNow.AddSeconds(30)
                    Do
                        Try
                            FileLockRetry = False
                            ' WriteSchema stores the column definitions in the file along with the
                            ' data.
                            .WriteXml( _
                                    DBFilePath, _
                                    XmlWriteMode.WriteSchema _
                                )
                        Catch ExW As Exception
                            cMELRADEX.MELRADEX_ErrAttach( _
                                    , , , , , , , , _
                                    ExW _
                                )
                            ' Any write failure is retried once a second for about 30 seconds.
                            ' After that the loop ends and the error is only attached, not thrown,
                            ' so the caller does not see the failure.
                            If DateTime.UtcNow < FileLockRetryUntil Then
                                FileLockRetry = True
                                cMELRADEX.MELRADEX_Sleep(1000)
                            End If
                        End Try
                    Loop While FileLockRetry
                End If


            End With
            MyTable.Dispose()

        Catch Ex As Exception
            MELRADEX_AssertErrAttach(Ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntries)
            ' The mutex is released in Finally so a failed read or write does not leave it held.
            ClassLock.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>Marks every date column of the table as UTC, so that its XML holds UTC times.</summary>
    Private Shared Sub ForceAllUTCTimes(ByVal Table As DataTable)
        For Each Column As DataColumn In Table.Columns
            If Column.DataType Is GetType(DateTime) Then Column.DateTimeMode = DataSetDateTime.Utc
        Next
    End Sub
#Region " Transaction Processing "

    Public Sub BeginTransaction(Optional ByVal IsolationLevel As System.Transactions.IsolationLevel = System.Transactions.IsolationLevel.Unspecified, _
                                Optional ByVal TimeOut As Integer = -1)
        '*** Calling this routine will start a transaction if one is not already occurring.  After
        '   calling this routine code should monitor for failures for updates and queries and
        '   Rollback the transaction if a failure is encountered.  After issuing a successful
        '   CommitTransaction the code should Exit the Do While True construction. The Do True
        '   construction may not be necessary for simple transactions that do not check for 
        '   returned values from commands but more complex routines, such as CreateNewObjects, 
        '   that perform queries and Inserts/Deletes cannot guarantee that a locking conflict 
        '   will not occur and thus require reissuing everything in the transaction.
        '*** The lock on the Module was added with v6.8.9 to ensure that only one thread is allowed
        '   at a time to perform the initiation of a transaction. This is required as there is a 
        '   potential timing problem where a new transaction with a lower nesting level can be issued 
        '   while a previous transaction is been committed or rolled back in another thread.

        Const RoutineName As String = "BeginTransaction"
        Dim RoutineEntries As Integer
        Dim ScopeTransactionOptions As TransactionOptions
        Try
            ' This routine takes the mutex but does not release it. The mutex stays held for the
            ' transaction level, and CommitTransaction or RollbackTransaction releases it, so
            ' other threads wait here until the transaction ends. A Mutex is reentrant for the
            ' owning thread, so nested calls from the same thread do not block.
            ClassLock.WaitOne()
            RoutineEntries = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet." & RoutineName, -2)

            'Increment the nesting counter.
            m_TransNestIndex += 1
            ' The owning thread is recorded so that Commit, Rollback and TransactionActive ignore
            ' other threads. ManagedThreadId is never 0, so 0 marks no owner.
            m_TransactionThreadId = Thread.CurrentThread.ManagedThreadId

            ' TransactionScope is used only against SQL Server 2005, and once it is turned off
            ' here it stays off for later calls.
            If Not IsSqlServer2005 Then m_UseTransactionScope = False
            If m_UseTransactionScope Then
                Try
                    'Determine the Timeout.
                    If TimeOut <= 0 Then
                        ScopeTransactionOptions.Timeout = DefaultTransactionTimeout
                    Else
                        ScopeTransactionOptions.Timeout = TimeSpan.FromSeconds(TimeOut)
                    End If
                    ' In debug mode the default timeout replaces any value the caller passed.
                    If cMELRADEX.DebugMode Then ' allow longer transaction timeouts for debugging
                        ScopeTransactionOptions.Timeout = DefaultTransactionTimeout
                    End If

                    'Set IsoLation Level.
                    If IsolationLevel = System.Transactions.IsolationLevel.Unspecified Then
                        ' Unspecified becomes RepeatableRead rather than the TransactionScope
                        ' default of Serializable.
                        ScopeTransactionOptions.IsolationLevel = System.Transactions.IsolationLevel.RepeatableRead
                    Else
                        ScopeTransactionOptions.IsolationLevel = IsolationLevel
                    End If

                    'Start a new transaction.
                    m_TransactionScope.Push( _
                                New TransactionScope( _
                                        TransactionScopeOption.Required, _
                                        ScopeTransactionOptions _
                                    ) _
                            )
                    EnlistTransaction()

                    'Ensure that the Database is open and synchronized.
                    OpenDatabase()

                Catch Ex As Exception
                    MELRADEX_AssertErrAttach(Ex, "Aborting use of TransactionScope. ")
                    ' A failed scope start switches this instance to plain ADO.NET transactions
                    ' for good. The scope this level pushed is disposed, so it is no longer
                    ' ambient, and execution falls through to start one of those below.
                    If m_TransactionScope.Count > m_TransNestIndex Then m_TransactionScope.Pop.Dispose()
                    m_UseTransactionScope = False
                End Try
                If m_UseTransactionScope Then
                    If m_TransNestIndex = 0 Then m_TransStartTime = DateTime.UtcNow
                    ' Exit Try skips the ADO.NET path, but the Finally block still logs the new
                    ' level.
                    Exit Try 'Successful transaction start.
                End If
            End If

            'Ensure that the Database is open and synchronized.
            If m_SQLServer Then
                OpenDatabase()

                'Start a new transaction.
                If m_SQLTransaction.Count = 0 Then
                    m_SQLTransaction.Add( _
                            SQLDBConnection.BeginTransaction("Trans" + CStr(m_TransNestIndex)) _
                        )
                Else
                    m_SQLTransaction.Add(m_SQLTransaction(0))
                    ' Nested SQL Server levels share the single SqlTransaction at index 0, and
                    ' each level adds only a savepoint named "Trans" plus its nesting index. After
                    ' three Begin calls the list is [T, T, T], where T is named Trans0 and holds
                    ' savepoints Trans1 and Trans2. The list count therefore always equals
                    ' m_TransNestIndex + 1.
                    m_SQLTransaction(0).Save("Trans" + CStr(m_TransNestIndex))
                End If
            Else
                'Start a new transaction.
                If m_TransNestIndex = 0 Then
                    m_OLETransaction.Push(OleDBConnection.BeginTransaction)
                Else
                    ' OleDbTransaction.Begin starts a nested transaction inside the one on top of
                    ' the stack, so each level has its own object.
                    m_OLETransaction.Push(m_OLETransaction.Peek.Begin)
                End If
            End If
            ' The start time is recorded only for the outermost level.
            If m_TransNestIndex = 0 Then m_TransStartTime = DateTime.UtcNow

        Catch Ex As Exception
            ' This undoes the increment made above and gives back the lock this level took. The owner
            ' is cleared only when no outer level remains.
            m_TransNestIndex -= 1
            If m_TransNestIndex < 0 Then m_TransactionThreadId = 0
            ClassLock.ReleaseMutex()
            MELRADEX_AssertErrAttach(Ex)
            Throw

        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg("New transaction nesting level=" + TransactionNestingLevel.ToString)
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntries)
        End Try
    End Sub

    Public Sub CommitTransaction(Optional ByVal CommitAll As Boolean = False)
        '*** If the routine determines that a transaction is not active then there's nothing to 
        '   Commit so just exit.

        Const RoutineName As String = "CommitTransaction"
        Dim RoutineEntries As Integer
        Dim TransScope As TransactionScope
        Dim OleTrans As OleDbTransaction

        ' Calls from a thread that does not own the transaction return before the Try. They
        ' neither change the nesting level nor release a mutex they do not own, since ReleaseMutex
        ' from a non-owning thread would throw.
        If m_TransactionThreadId <> Thread.CurrentThread.ManagedThreadId Then Exit Sub
        ' BeginTransaction holds ClassLock once per level, so it is released once per level closed.
        Dim LevelsHeld As Integer = m_TransNestIndex
        Try
            RoutineEntries = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet." & RoutineName, -2)

            'Remove an invalid type of transaction.
            If Not IsSqlServer2005 Then m_UseTransactionScope = False

            'Release previous transaction level information.
            Do
                If m_TransNestIndex < 0 Then Exit Try
                If m_UseTransactionScope Then

                    'Release the instance of a TransactionScope.
                    m_TransNestIndex -= 1
                    TransScope = m_TransactionScope.Pop
                    ' Complete must come before Dispose, because a scope disposed without Complete
                    ' aborts its transaction.
                    TransScope.Complete()
                    TransScope.Dispose()
                    TransScope = Nothing

                Else
                    If m_SQLServer Then
                        ' Only the outermost level commits. An inner commit just drops its list
                        ' entry, so savepoint work stays pending until level 0 commits or rolls
                        ' back.
                        If m_TransNestIndex = 0 Then
                            m_SQLTransaction(0).Commit()
                            m_SQLTransaction(m_TransNestIndex).Dispose()
                        End If
                        m_SQLTransaction(m_TransNestIndex) = Nothing
                        ' RemoveAt runs before the decrement because the list index must match the
                        ' current nesting index.
                        m_SQLTransaction.RemoveAt(m_TransNestIndex)
                        m_TransNestIndex -= 1
                    Else
                        OleTrans = m_OLETransaction.Pop
                        If m_TransNestIndex = 0 Then OleTrans.Commit()
                        OleTrans.Dispose() : OleTrans = Nothing
                        m_TransNestIndex -= 1
                    End If
                End If

                'If requested then repeat the Commit Transaction for all previous nesting levels.
                If m_TransNestIndex < 0 Or Not CommitAll Then Exit Do
            Loop
            ' The start time is cleared only once every level is gone.
            If m_TransNestIndex < 0 Then m_TransStartTime = Date.MinValue

        Catch Ex As Exception
            If m_UseTransactionScope Then
                ' The loop has already popped this level's scope and lowered the level; only the
                ' scope that failed to complete or dispose is disposed here.
                Try
                    If TransScope IsNot Nothing Then TransScope.Dispose()
                Catch ExS As Exception
                    MELRADEX_AssertErrAttach(ExS)
                End Try
            Else
                m_TransNestIndex -= 1
            End If
            MELRADEX_AssertErrAttach(Ex)
            Throw

        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg( _
                                        "New transaction nesting level=" + _
                                                TransactionNestingLevel.ToString _
                                    )
            If m_TransNestIndex < 0 Then m_TransactionThreadId = 0
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntries)
            For Level As Integer = 1 To Math.Max(1, LevelsHeld - m_TransNestIndex)
                ClassLock.ReleaseMutex()
            Next
        End Try
    End Sub

    Public Sub RollbackTransaction(Optional ByVal RollbackAll As Boolean = False)
        '*** Rollback a transaction (or Cancel transaction).  If the routine determines that a 
        '   transaction is not active then there's nothing to Rollback so just exit.

        Const RoutineName As String = "RollbackTransaction"
        Dim RoutineEntries As Integer
        Dim OleTrans As OleDbTransaction

        If m_TransactionThreadId <> Thread.CurrentThread.ManagedThreadId Then Exit Sub
        ' BeginTransaction holds ClassLock once per level, so it is released once per level closed.
        Dim LevelsHeld As Integer = m_TransNestIndex
        Try
            RoutineEntries = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet." & RoutineName, -2)

            'Remove an invalid type of transaction.
            If Not IsSqlServer2005 Then m_UseTransactionScope = False

            'Release transaction level information.
            Do
                If m_TransNestIndex < 0 Then Exit Try
                If m_UseTransactionScope Then
                    m_TransNestIndex -= 1
                    Try
                        ' Disposing without Complete votes to abort. With
                        ' TransactionScopeOption.Required, nested scopes share one ambient
                        ' transaction, so rolling back any level dooms the whole transaction.
                        m_TransactionScope.Pop.Dispose()
                    Catch Ex As Exception
                        MELRADEX_AssertErrAttach(Ex)
                    End Try
                ElseIf m_SQLServer Then
                    ' A nested level rolls back to its own savepoint and keeps the outer work. At
                    ' level 0 the name is Trans0, the name given to BeginTransaction, so the whole
                    ' SQL Server transaction is rolled back.
                    m_SQLTransaction(m_TransNestIndex).Rollback("Trans" + CStr(m_TransNestIndex))
                    If m_TransNestIndex = 0 Then m_SQLTransaction(m_TransNestIndex).Dispose()
                    m_SQLTransaction(m_TransNestIndex) = Nothing
                    m_SQLTransaction.RemoveAt(m_TransNestIndex)
                    m_TransNestIndex -= 1
                Else
                    m_TransNestIndex -= 1
                    OleTrans = m_OLETransaction.Pop
                    OleTrans.Rollback()
                    OleTrans.Dispose() : OleTrans = Nothing
                End If

                'If requested then repeat the Rollback Transaction for all previous nesting levels.
                If m_TransNestIndex < 0 Or Not RollbackAll Then Exit Do
            Loop
            If m_TransNestIndex < 0 Then m_TransStartTime = Date.MinValue

        Catch Ex As Exception
            MELRADEX_AssertErrAttach(Ex)
            If m_TransNestIndex >= 0 AndAlso m_UseTransactionScope Then
                Try
                    m_TransactionScope.Pop.Dispose()
                Catch ExN As Exception
                    MELRADEX_AssertErrAttach(ExN)
                End Try
            ElseIf m_TransNestIndex >= 0 AndAlso m_SQLServer Then
                ' The failed level's entry is dropped with its level, so no later call uses it.
                m_SQLTransaction.RemoveAt(m_TransNestIndex)
            End If
            ' The OLE branch lowers the level before its rollback, so it is not lowered again.
            If m_UseTransactionScope OrElse m_SQLServer Then m_TransNestIndex -= 1

        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg("New transaction nesting level=" + _
                                        TransactionNestingLevel.ToString)
            If m_TransNestIndex < 0 Then m_TransactionThreadId = 0
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntries)
            For Level As Integer = 1 To Math.Max(1, LevelsHeld - m_TransNestIndex)
                ClassLock.ReleaseMutex()
            Next
        End Try
    End Sub

    Public ReadOnly Property TransactionActive() As Boolean
        Get
            'Remove an invalid type of transaction.
            If Not IsSqlServer2005 Then m_UseTransactionScope = False

            ' Active only means the calling thread owns the transaction; other threads always see
            ' False.
            If m_TransactionThreadId <> Thread.CurrentThread.ManagedThreadId Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property TransactionNestingLevel() As Integer
        Get
            ' m_TransNestIndex is -1 when no transaction exists, so the level is 0 then and 1 for
            ' the outermost transaction.
            Return m_TransNestIndex + 1
        End Get
    End Property
#End Region

#Region " Object Maintenance "

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False means an explicit Dispose call, the path that releases commands and connections.
        ' True only logs, since managed objects may already be finalized.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Dim RoutineEntries As Integer
        Try
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEXAdoNet.Finalize called")
            Else
                RoutineEntries = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.Dispose", -2)

                ClearPreparedCmds()
                CloseDB(True)
                If SQLDBConnection IsNot Nothing Then SQLDBConnection.Dispose() : SQLDBConnection = Nothing
                If OleDBConnection IsNot Nothing Then OleDBConnection.Dispose() : OleDBConnection = Nothing
                cMELRADEX.cMELRADEXLog.InsertMsg("ADO.Net Database opens=" + DBOpenCount.ToString)
                cMELRADEX.cMELRADEXLog.InsertMsg("ADO.Net Database open failures=" + DBOpenFails.ToString)
                cMELRADEX.MELRADEX_RoutinePop(RoutineEntries)
            End If
        Catch Ex As Exception
            ' Errors are reported but never rethrown from Dispose.
            MELRADEX_AssertErrAttach(Ex)
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

    Private Sub ClearPreparedCmds()
        Try
            ClassLock.WaitOne()

            ' Each field is set to Nothing, so a second call skips commands that are already
            ' disposed.
            If m_CmdSQLGetInt IsNot Nothing Then _
                    m_CmdSQLGetInt.Dispose() : m_CmdSQLGetInt = Nothing
            If m_CmdOleGetInt IsNot Nothing Then _
                    m_CmdOleGetInt.Dispose() : m_CmdOleGetInt = Nothing

            If m_CmdSQLGetDate IsNot Nothing Then _
                    m_CmdSQLGetDate.Dispose() : m_CmdSQLGetDate = Nothing
            If m_CmdOleGetDate IsNot Nothing Then _
                    m_CmdOleGetDate.Dispose() : m_CmdOleGetDate = Nothing

            If m_CmdSQLGetDec IsNot Nothing Then _
                    m_CmdSQLGetDec.Dispose() : m_CmdSQLGetDec = Nothing
            If m_CmdOleGetDec IsNot Nothing Then _
                    m_CmdOleGetDec.Dispose() : m_CmdOleGetDec = Nothing

            If m_CmdSQLGetString IsNot Nothing Then _
                    m_CmdSQLGetString.Dispose() : m_CmdSQLGetString = Nothing
            If m_CmdOleGetString IsNot Nothing Then _
                    m_CmdOleGetString.Dispose() : m_CmdOleGetString = Nothing

            If m_CmdSQLUpdateCtl IsNot Nothing Then _
                    m_CmdSQLUpdateCtl.Dispose() : m_CmdSQLUpdateCtl = Nothing
            If m_CmdOleUpdateCtl IsNot Nothing Then _
                    m_CmdOleUpdateCtl.Dispose() : m_CmdOleUpdateCtl = Nothing

            If m_CmdSQLIncrCtl IsNot Nothing Then _
                    m_CmdSQLIncrCtl.Dispose() : m_CmdSQLIncrCtl = Nothing
            If m_CmdOleIncrCtl IsNot Nothing Then _
                    m_CmdOleIncrCtl.Dispose() : m_CmdOleIncrCtl = Nothing

            If m_CmdSQLIncrDecCtl IsNot Nothing Then _
                    m_CmdSQLIncrDecCtl.Dispose() : m_CmdSQLIncrDecCtl = Nothing
            If m_CmdOleIncrDecCtl IsNot Nothing Then _
                    m_CmdOleIncrDecCtl.Dispose() : m_CmdOleIncrDecCtl = Nothing

        Catch Ex As Exception
            MELRADEX_AssertErrAttach(Ex)
            Throw

        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Sub
#End Region

#Region " Public Support Routines "

    Public Sub OleCmdFromSQLCmd( _
                ByRef OleCommand As OleDbCommand, _
                ByVal SQLCommand As SqlCommand _
            )
        Const SQLQMark As Char = "@"c
        Const OleQMark As Char = "?"c
        Const DelKeyword As String = "DELETE FROM "
        Dim OleCmd As OleDbCommand
        Dim StartPos As Integer
        Dim EndPos As Integer
        Dim SQLCmdText As String
        Dim OleCmdText As StringBuilder
        Dim SearchChars() As Char = {" "c, ","c, "."c, ":"c, "("c, ")"c, "["c, "]"c}

        Try
            ClassLock.WaitOne()

            ' A Nothing command is created for the caller through ByRef. An existing command is
            ' reused and its parameters are cleared below, so its old text and parameters are
            ' replaced.
            If OleCommand Is Nothing Then OleCommand = New OleDbCommand
            OleCmd = OleCommand
            OleCmd.Connection = OleDBConnection
            OleCmd.CommandTimeout = SQLCommand.CommandTimeout

            'Initialize the new command.
            StartPos = 0
            OleCmdText = New StringBuilder
            OleCmd.Parameters.Clear()

            'Remove carriage returns.
            SQLCmdText = Replace(SQLCommand.CommandText, vbNewLine, " ")
            ' Newlines have already become single spaces, so a command split as DELETE, newline,
            ' FROM still matches the DELETE FROM test below.
            Do While StartPos < Len(SQLCmdText)

                'Find the next @character.
                EndPos = SQLCmdText.IndexOf(SQLQMark, StartPos)

                'If there are no remaining @characters then append what's left and exit.
                If EndPos < 0 Then
                    OleCmdText.Append(SQLCmdText.Substring(StartPos))
                    Exit Do
                End If

                'Append characters up to the next @character then advance the source pos. past the @.
                If EndPos > StartPos Then
                    OleCmdText.Append(SQLCmdText.Substring(StartPos, EndPos - StartPos))
                    StartPos = EndPos + 1
                End If
                ' OLE DB parameters are positional, so each @name becomes ? and a parameter is
                ' added in order of appearance. For example, "WHERE Id = @Id AND (Code = @Code OR
                ' Alt = @Id)" becomes "WHERE Id = ? AND (Code = ? OR Alt = ?)" with parameters
                ' @Id-1, @Code-2 and @Id-3.
                OleCmdText.Append(OleQMark)

                'Find the next delimiter.
                EndPos = SQLCmdText.IndexOfAny(SearchChars, StartPos)
                ' The parameter name runs from the @ to the next space, comma, period, colon,
                ' parenthesis or bracket, or to the end of the text. Any other character, such as
                ' =, becomes part of the name.
                If EndPos < 0 Then EndPos = Len(SQLCmdText)

                'Add the matching OLE parameter.
                AddOleParameter(SQLCmdText. _
                                        Substring( _
                                                StartPos - 1, _
                                                EndPos - StartPos + 1 _
                                            ), _
                                    SQLCommand.Parameters, _
                                    OleCmd.Parameters _
                                )
                ' Resuming at the delimiter copies it as ordinary text.
                StartPos = EndPos
            Loop 'Replacing "@" with "?".

            'Set the new command string.
            OleCmd.CommandText = OleCmdText.ToString

            'Replace "DELETE FROM" with "DELETE * FROM" to delete all related records.
            If UCase(Left(OleCmd.CommandText, 12)) = DelKeyword Then
                ' Left 12 is "DELETE FROM " with exactly one space, and Mid from 13 keeps the
                ' rest, so "DELETE FROM T WHERE X = ?" becomes "DELETE * FROM T WHERE X = ?".
                ' Leading spaces or extra spacing skip this rewrite.
                OleCmd.CommandText = "DELETE * FROM " + Mid(OleCmd.CommandText, 13)
            End If

            'Set some the new command options.
            Select Case SQLCommand.CommandType
                ' Any other CommandType value leaves the OLE command type unchanged.
                Case CommandType.Text : OleCmd.CommandType = CommandType.Text
                Case CommandType.StoredProcedure : OleCmd.CommandType = CommandType.StoredProcedure
                Case CommandType.TableDirect : OleCmd.CommandType = CommandType.TableDirect
            End Select
            OleCmd.UpdatedRowSource = SQLCommand.UpdatedRowSource

            OleCmd = Nothing

        Catch Ex As Exception
            MELRADEX_AssertErrAttach(Ex)
            Throw

        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Sub

    Private Sub AddOleParameter( _
                ByVal SQLParamName As String, _
                ByVal SQLParams As SqlClient.SqlParameterCollection, _
                ByVal OleParams As OleDb.OleDbParameterCollection _
            )
        Dim SQLParam As SqlClient.SqlParameter
        Dim OleParam As OleDb.OleDbParameter
        ' A name in the text with no matching SQL parameter fails the whole conversion.
        SQLParam = SQLParams(SQLParamName)
        If SQLParam IsNot Nothing Then
            OleParam = New OleDb.OleDbParameter
            With OleParam

                'Work around a .Net subtlety while maintaining compatability with MS SQL Server.
                If SQLParam.DbType = DbType.DateTime Then
                    ' DbType.DateTime on an OleDbParameter maps to OleDbType.DBTimeStamp, so the
                    ' Date type is set directly instead.
                    .OleDbType = OleDb.OleDbType.Date
                Else
                    .DbType = SQLParam.DbType
                End If

                .Direction = SQLParam.Direction
                .IsNullable = SQLParam.IsNullable
                ' The position suffix keeps names unique when one SQL parameter appears more than
                ' once, as in @Id-1 and @Id-3.
                .ParameterName = SQLParam.ParameterName + "-" + (OleParams.Count + 1).ToString
                .Precision = SQLParam.Precision
                .Scale = SQLParam.Scale
                .Size = SQLParam.Size
                .SourceColumn = SQLParam.SourceColumn
                .SourceColumnNullMapping = SQLParam.SourceColumnNullMapping
                .SourceVersion = SQLParam.SourceVersion
                .Value = SQLParam.Value

            End With
            OleParams.Add(OleParam)
        Else
            Throw New Exception( _
                        String.Format( _
                                MELRADEX_Msg(2934), _
                                SQLParamName _
                            ) _
                    )
        End If
    End Sub

    Public Sub VerifyRowChanged(ByVal ModTable As DataTable, _
                                ByVal ModDataRow As DataRow)
        ' This overload uses the instance's own common object for logging.
        VerifyRowChanged(cMELRADEX, _
                        ModTable, _
                        ModDataRow _
                    )
    End Sub

    Public Shared Sub VerifyRowChanged(ByVal clsMELRADEX As DorleTra.MELRADEXCommon, _
                                ByVal ModTable As DataTable, _
                                ByVal ModDataRow As DataRow)
        '*** Make a final verification that the Row has changed since there are times that .Net 
        '   does not correctly set a DataRow to RowState = Not Modified.  This happens on very
        '   rare occations but seems to be caused by timing differences (We experienced a period
        '   of 2 years without seeing an occurance of this condition, then saw it 4 times in a
        '   6 month period).

        Dim ModRow As DataRow
        Dim ModColumn As DataColumn
        If ModTable Is Nothing Then _
                        Throw New InvalidOperationException("VerifyRowChanged: DataTable is Nothing")
        If ModDataRow Is Nothing Then _
                        Throw New InvalidOperationException("VerifyRowChanged: DataRow is Nothing")
        Try
            With ModDataRow
                ModRow = ModDataRow
                ' Only Modified or Detached rows are checked; rows in any other state are left
                ' alone.
                If ModRow.RowState <> DataRowState.Modified AndAlso _
                                ModRow.RowState <> DataRowState.Detached _
                            Then Exit Sub
                ' A row with no original values has nothing to compare and is left as is. Below, a
                ' null on one side only counts as a change, while nulls on both sides count as
                ' equal.
                If Not ModRow.HasVersion(DataRowVersion.Original) Then Exit Sub

                'Validate that all Columns are unchanged.
                For Each ModColumn In ModTable.Columns

                    'Validate nulls maiantance.
                    If ModRow.IsNull(ModColumn, DataRowVersion.Current) <> _
                                    ModRow.IsNull(ModColumn, DataRowVersion.Original) _
                                Then Exit Sub

                    'Columns are not null so check that the values have not changed.
                    If Not ModRow.IsNull(ModColumn, DataRowVersion.Current) Then

                        'Process specific Columns.
                        If ModColumn.DataType Is GetType(Integer) Then
                            If CInt(ModRow(ModColumn, DataRowVersion.Current)) = _
                                    CInt(ModRow(ModColumn, DataRowVersion.Original)) _
                                Then Continue For
                        ElseIf ModColumn.DataType Is GetType(String) Then
                            If DisplayObject(ModRow(ModColumn, DataRowVersion.Current)) = _
                                                DisplayObject(ModRow(ModColumn, DataRowVersion.Original)) _
                                                    Then Continue For
                        ElseIf ModColumn.DataType Is GetType(Short) Then
                            If CShort(ModRow(ModColumn, DataRowVersion.Current)) = _
                                        CShort(ModRow(ModColumn, DataRowVersion.Original)) _
                                    Then Continue For
                        ElseIf ModColumn.DataType Is GetType(Byte) Then
                            If CByte(ModRow(ModColumn, DataRowVersion.Current)) = _
                                    CByte(ModRow(ModColumn, DataRowVersion.Original)) _
                                Then Continue For
                        ElseIf ModColumn.DataType Is GetType(Decimal) Then
                            If CDec(ModRow(ModColumn, DataRowVersion.Current)) = _
                                    CDec(ModRow(ModColumn, DataRowVersion.Original)) _
                                Then Continue For
                        ElseIf ModColumn.DataType Is GetType(Boolean) Then
                            If CBool(ModRow(ModColumn, DataRowVersion.Current)) = _
                                    CBool(ModRow(ModColumn, DataRowVersion.Original)) _
                                Then Continue For
                        ElseIf ModColumn.DataType Is GetType(Double) Then
                            ' Double and Single values are compared exactly, so a tiny rounding
                            ' difference counts as a change.
                            If CDbl(ModRow(ModColumn, DataRowVersion.Current)) = _
                                    CDbl(ModRow(ModColumn, DataRowVersion.Original)) _
                                Then Continue For
                        ElseIf ModColumn.DataType Is GetType(DateTime) Then
                            If CDate(ModRow(ModColumn, DataRowVersion.Current)) = _
                                    CDate(ModRow(ModColumn, DataRowVersion.Original)) _
                                Then Continue For
                        ElseIf ModColumn.DataType Is GetType(Single) Then
                            If CSng(ModRow(ModColumn, DataRowVersion.Current)) = _
                                CSng(ModRow(ModColumn, DataRowVersion.Original)) _
                            Then Continue For
                        ElseIf ModColumn.DataType Is GetType(Guid) Then
                            If CType(ModRow(ModColumn, DataRowVersion.Current), Guid) = _
                                        CType(ModRow(ModColumn, DataRowVersion.Original), Guid) _
                                    Then Continue For
                        End If
                        ' This is reached when a value differs or the column type is not one of
                        ' those listed. An unlisted type therefore always counts as a change and
                        ' the row stays Modified.
                        Exit Sub
                    End If
                Next


                'If we have progressed to this point then process the update.
                .AcceptChanges()
            End With

            ' The shared overload accepts a Nothing common object and then skips logging.
            If clsMELRADEX IsNot Nothing AndAlso clsMELRADEX.cMELRADEXLog.LogIsActive Then _
                        clsMELRADEX.cMELRADEXLog.InsertMsg("VerifyRowChanged: " + _
                                    "Row state reset to Unchanged for Table=" + ModTable.TableName)


        Catch Ex As Exception
            MELRADEX_AssertErrAttach(Ex)
            Throw

        End Try
    End Sub
#End Region

End Class
