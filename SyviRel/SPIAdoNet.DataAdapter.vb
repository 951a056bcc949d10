Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Transactions
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXDelegates
Imports DorleTra.MELRADEXException
Imports DalvaTix.SPILicensing

Partial Public Class MELRADEXAdoNet
   Implements IDisposable

#Region "Member Variables"
#End Region


#Region "Public Functions"
   Public Sub DataAdapterInit(ByVal Tbl As DataTable, ByVal BuildCmds As Boolean, _
                         Optional ByRef daSQL As SqlClient.SqlDataAdapter = Nothing, _
                         Optional ByRef daOle As OleDbDataAdapter = Nothing, _
                         Optional ByVal LoadSchema As Boolean = False, _
                         Optional ByVal SelectStmt As String = "")
      Dim MsgID As Integer
      Dim TempConnection As Boolean

      Try
         ClassLock.WaitOne()

         MsgID = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.DataAdapterInit " & Tbl.TableName, -2)

         If Len(DBConnString) = 0 Then
            SaveConnectionInfo("", "", "")
         End If
         OpenDatabase("", TempConnection, True)

         If Len(SelectStmt) = 0 Then
            SelectStmt = "Select * from " & Tbl.TableName
         End If

         If IsSqlServer Then
            ' An adapter that already has a select command is kept and only rebound to the current
            ' connection, and SelectStmt is then ignored. Otherwise a new adapter is built and
            ' handed back through the ByRef argument.
            If daSQL Is Nothing OrElse daSQL.SelectCommand Is Nothing Then
               If daSQL IsNot Nothing Then
                  daSQL.Dispose()
               End If
               daSQL = New SqlClient.SqlDataAdapter(SelectStmt, SQLDBConnection)
            Else
               daSQL.SelectCommand.Connection = SQLDBConnection
            End If
            ' Closing and reopening is skipped while a thread holds a manual transaction, because
            ' closing the connection would end that transaction.
            If m_TransactionThreadId = 0 Then
               daSQL.SelectCommand.Connection.Close()
               daSQL.SelectCommand.Connection.Open()
            End If
            If BuildCmds Then
               SaveGeneratedCommands(daSQL, Nothing, Nothing)
            End If
            If LoadSchema Then
               daSQL.FillSchema(Tbl, SchemaType.Mapped)
            End If
         Else
            If daOle Is Nothing OrElse daOle.SelectCommand Is Nothing Then
               If daOle IsNot Nothing Then
                  daOle.Dispose()
               End If
               daOle = New OleDbDataAdapter(SelectStmt, OleDBConnection)
            Else
               daOle.SelectCommand.Connection = OleDBConnection
            End If
            If BuildCmds Then
               SaveGeneratedCommands(Nothing, daOle, Nothing)
            End If
            If LoadSchema Then
               daOle.FillSchema(Tbl, SchemaType.Mapped)
               cMELRADEX.cMELRADEXLog.InsertMsg("Schema loaded for " & Tbl.TableName, True, True)
            End If
         End If

      Catch ex As Exception
         Throw ' Throw and not MELRADEX_AssertErrAttach since this is more of an internal problem.
      Finally
         If TempConnection Then
            CloseDB(False)
         End If
         cMELRADEX.MELRADEX_RoutinePop(MsgID)
         ClassLock.ReleaseMutex()
      End Try

   End Sub

   Public Sub DataAdapterFill(ByVal Tbl As DataTable, ByVal Tables As DataSet, _
                        Optional ByVal daSQL As SqlDataAdapter = Nothing, _
                        Optional ByVal daOle As OleDbDataAdapter = Nothing, _
                        Optional ByVal Append As Boolean = False, _
                        Optional ByRef RecordsLoaded As Integer = 0)

      Dim MsgID As Integer
      Dim TempConnection As Boolean
      Dim EnfConst As Boolean

      Try
         ClassLock.WaitOne()

         MsgID = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.DataAdapterFill " & Tbl.TableName, -2)

         If Tables IsNot Nothing Then
            EnfConst = Tables.EnforceConstraints
         End If

         RecordsLoaded = 0
         ' Without Append the table is emptied before the fill. Constraints are off during Clear
         ' so rows in related tables do not block it, and the Finally restores the saved setting.
         If Not Append Then
            If Tables IsNot Nothing Then
               Tables.EnforceConstraints = False
            End If
            Tbl.Clear()
            cMELRADEX.cMELRADEXLog.InsertMsg(Tbl.TableName & " cleared of all records. ", True, True)
         End If

         TempConnection = SetConnection(Tbl, daSQL, daOle)
         If IsSqlServer Then ' Both the open and the fill have to happen within the tran.
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command's Transaction is that transaction.
            daSQL.SelectCommand.Transaction = SQLTransaction
            ' Fill replaces a row whose primary key matches one already loaded and adds the rest,
            ' which is how Append avoids duplicates.
            RecordsLoaded = daSQL.Fill(Tbl)
         Else
            daOle.SelectCommand.Transaction = OLETransaction
            RecordsLoaded = daOle.Fill(Tbl)
         End If
         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(RecordsLoaded & " records added or replaced. TransactionNestingLevel=" & TransactionNestingLevel, True, True)
         End If

         If TempConnection Then
            CloseDB(False)
         End If

      Catch ex As Exception
         Throw ' Throw and not MELRADEX_AssertErrAttach since this is more of an internal problem.
      Finally
         If Tables IsNot Nothing Then
            Tables.EnforceConstraints = EnfConst
         End If
         cMELRADEX.MELRADEX_RoutinePop(MsgID)
         ClassLock.ReleaseMutex()
      End Try

   End Sub

   ''' <summary>
   ''' Returns True only when it opened the connection itself, and the caller must then call
   ''' CloseDB. A missing adapter is created through DataAdapterInit and returned through the ByRef
   ''' argument.
   ''' </summary>
   Private Function SetConnection(ByVal Tbl As DataTable, _
                                  ByRef SQLAdapter As SqlDataAdapter, ByRef OleAdapter As OleDbDataAdapter) As Boolean

      Dim TempConnection As Boolean
      Try
         Dim TimeoutSec As Integer
         Const MinTimeoutSec As Integer = 120 ' used to be: Default SqlClient timeout is 600
         ' Sometimes rollbacks take a very long time, if a server error occurs before some data is updated inside of a transaction.
         ' Set Timeout to something longer than default to avoid spurious network or timeout errors. Give truly hung servers time to see the problem.

         If IsSqlServer Then
            If SQLAdapter Is Nothing Then
               ' ClassLock is released with ReleaseMutex, so it is a Mutex, and the thread that
               ' owns it may acquire it again. That lets DataAdapterInit run here while
               ' DataAdapterFill or DataAdapterUpdate already holds it.
               DataAdapterInit(Tbl, True, SQLAdapter, OleAdapter, False, "")
            End If
            If SQLDBConnection Is Nothing OrElse SQLDBConnection.State <> ConnectionState.Open Then
               OpenDatabase("", False, True)
               TempConnection = True
            End If

            SQLAdapter.SelectCommand.Connection = SQLDBConnection
            If SQLAdapter.UpdateCommand IsNot Nothing Then
               SQLAdapter.UpdateCommand.Connection = SQLDBConnection
               TimeoutSec = SQLAdapter.UpdateCommand.CommandTimeout
               ' Timeouts are only raised, never lowered: 30 becomes 120, while the 600 set by
               ' SaveGeneratedCommands stays.
               If TimeoutSec < MinTimeoutSec Then
                  SQLAdapter.UpdateCommand.CommandTimeout = MinTimeoutSec
               End If
            End If
            If SQLAdapter.InsertCommand IsNot Nothing Then
               SQLAdapter.InsertCommand.Connection = SQLDBConnection
               TimeoutSec = SQLAdapter.InsertCommand.CommandTimeout
               If TimeoutSec < MinTimeoutSec Then
                  SQLAdapter.InsertCommand.CommandTimeout = MinTimeoutSec
               End If
            End If
            If SQLAdapter.DeleteCommand IsNot Nothing Then
               SQLAdapter.DeleteCommand.Connection = SQLDBConnection
               TimeoutSec = SQLAdapter.DeleteCommand.CommandTimeout
               If TimeoutSec < MinTimeoutSec Then
                  SQLAdapter.DeleteCommand.CommandTimeout = MinTimeoutSec
               End If
            End If
         Else
            If OleAdapter Is Nothing Then
               DataAdapterInit(Tbl, True, SQLAdapter, OleAdapter, False, "")
            End If
            If OleDBConnection Is Nothing OrElse OleDBConnection.State <> ConnectionState.Open Then
               OpenDatabase("", False, True)
               TempConnection = True
            End If

            OleAdapter.SelectCommand.Connection = OleDBConnection
            If OleAdapter.UpdateCommand IsNot Nothing Then
               OleAdapter.UpdateCommand.Connection = OleDBConnection
               TimeoutSec = OleAdapter.UpdateCommand.CommandTimeout
               If TimeoutSec < MinTimeoutSec Then
                  OleAdapter.UpdateCommand.CommandTimeout = MinTimeoutSec
               End If
            End If
            If OleAdapter.InsertCommand IsNot Nothing Then
               OleAdapter.InsertCommand.Connection = OleDBConnection
               TimeoutSec = OleAdapter.InsertCommand.CommandTimeout
               If TimeoutSec < MinTimeoutSec Then
                  OleAdapter.InsertCommand.CommandTimeout = MinTimeoutSec
               End If
            End If
            If OleAdapter.DeleteCommand IsNot Nothing Then
               OleAdapter.DeleteCommand.Connection = OleDBConnection
               TimeoutSec = OleAdapter.DeleteCommand.CommandTimeout
               If TimeoutSec < MinTimeoutSec Then
                  OleAdapter.DeleteCommand.CommandTimeout = MinTimeoutSec
               End If
            End If
         End If
      Catch ex As Exception
         Throw ' Throw and not MELRADEX_AssertErrAttach since this is more of an internal problem.
      End Try
      Return TempConnection
   End Function

   Public Function DataAdapterUpdate(ByVal Tbl As DataTable, _
                         Optional ByVal daSQL As SqlDataAdapter = Nothing, _
                         Optional ByVal daOle As OleDbDataAdapter = Nothing) As Integer

      Dim RetryNeeded As Boolean = True
      Dim RecordsAffected As Integer
      Dim MsgID As Integer
      Dim TempConnection As Boolean
      Dim EndSQLTransaction As Boolean
      Dim TransactionDisabled As Boolean
      Const RETRY_INTERVAL_MINUTES As Integer = 5
      ' The window is measured once from the first attempt, not per retry. With
      ' RETRY_INTERVAL_MINUTES = 5, an error four minutes in still retries, and one after five
      ' minutes is thrown.
      Dim RetryEndTime As Date = Date.UtcNow.AddMinutes(RETRY_INTERVAL_MINUTES) ' Some processes take a while to get running.
      Dim ChangeTbl As DataTable
      Dim PrepareNeeded As Boolean

      ' GetChanges returns Nothing when nothing changed. The method then returns 0 without taking
      ' ClassLock or opening a connection.
      ChangeTbl = Tbl.GetChanges()
      If ChangeTbl Is Nothing OrElse ChangeTbl.Rows.Count = 0 Then
         Return 0
      End If

      Try
         ClassLock.WaitOne()

         MsgID = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.DataAdapterUpdate " & Tbl.TableName, -2)

         While RetryNeeded
            Try
               RetryNeeded = False
               TempConnection = SetConnection(Tbl, daSQL, daOle)

               ' Forced False on every attempt, so a caller setting AllowSQLPrepares to True never
               ' reaches the transaction test below.
               AllowSQLPrepares = False ' SqlClient is not ready for Prepared statements yet.

               ' A local transaction is begun only when none is active and the SqlClient adapter
               ' sends one row per batch. Otherwise the update runs under the current
               ' SQLTransaction or OLETransaction, and this method neither commits nor rolls it
               ' back.
               If Not TransactionDisabled AndAlso Not TransactionActive _
               AndAlso (daSQL Is Nothing OrElse daSQL.UpdateBatchSize = 1) _
               AndAlso (daSQL Is Nothing OrElse Not Me.AllowSQLPrepares) Then
                  BeginTransaction(System.Transactions.IsolationLevel.Unspecified, -1)
                  EndSQLTransaction = True
               End If

               If IsSqlServer Then
                  With daSQL
                     .InsertCommand.Transaction = SQLTransaction
                     .UpdateCommand.Transaction = SQLTransaction
                     .DeleteCommand.Transaction = SQLTransaction
                     RecordsAffected = .Update(Tbl)
                  End With
               Else
                  With daOle
                     .InsertCommand.Transaction = OLETransaction
                     .UpdateCommand.Transaction = OLETransaction
                     .DeleteCommand.Transaction = OLETransaction
                     RecordsAffected = .Update(Tbl)
                  End With
               End If
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} rows updated in {1}. TransactionNestingLevel={2}", RecordsAffected, Tbl.TableName, TransactionNestingLevel), True, True)
               End If

            Catch ex As Exception
               Dim SQLState As String = ""
               Dim NativeError As Integer
               If HandleDataException(ex, Tbl, RetryNeeded, RetryEndTime, False, SQLState, NativeError, PrepareNeeded, EndSQLTransaction) Then
                  If SQLState = "3073" Then ' Shutdown can lead to this state. Don't keep retrying.
                     DisplayDataAdapter(Nothing, Nothing)
                     Throw
                  ElseIf Not RetryNeeded Then ' Fatal error. Don't retry.
                     Throw
                  Else
                     If PrepareNeeded AndAlso IsSqlServer Then
                        ' These commands have to be reprepped so clone a fresh command.
                        With daSQL
                           Dim cmd As SqlCommand
                           cmd = CloneSQLCommand(.InsertCommand)
                           .InsertCommand.Dispose()
                           .InsertCommand = cmd
                           cmd = CloneSQLCommand(.UpdateCommand)
                           .UpdateCommand.Dispose()
                           .UpdateCommand = cmd
                           cmd = CloneSQLCommand(.DeleteCommand)
                           .DeleteCommand.Dispose()
                           .DeleteCommand = cmd
                        End With
                     End If
                  End If
               Else
                  ' Data exceptions are expected to be passed back up so the SPI can handle them. Add debugging info in case there is some other problem.
                  MELRADEX_AssertErrAttach(ex, "", "")
                  ' For an exception HandleDataException does not handle, the local transaction is
                  ' rolled back here before the rethrow, so the Finally does not commit it.
                  If EndSQLTransaction Then
                     RollbackTransaction(False)
                     EndSQLTransaction = False
                  End If
                  If SQLState = "3073" Then ' Shutdown can lead to this state. Don't keep retrying.
                     DisplayDataAdapter(Nothing, Nothing)
                  End If
                  Throw
               End If
            Finally
               ' A DBConcurrencyException leaves EndSQLTransaction True, because
               ' HandleDataException only rolls back for SqlException and OleDbException. Rows
               ' saved before the concurrency error are therefore committed here, before any retry
               ' or rethrow.
               If EndSQLTransaction Then
                  CommitTransaction(False) ' Must commit for rollback to have meaning.
               End If
               ' After the commit or rollback, the commands are pointed at whatever transaction is
               ' now current, so they do not keep one that has ended.
               If IsSqlServer Then
                  With daSQL
                     .InsertCommand.Transaction = SQLTransaction
                     .UpdateCommand.Transaction = SQLTransaction
                     .DeleteCommand.Transaction = SQLTransaction
                  End With
               Else
                  With daOle
                     .InsertCommand.Transaction = OLETransaction
                     .UpdateCommand.Transaction = OLETransaction
                     .DeleteCommand.Transaction = OLETransaction
                  End With
               End If
               If TempConnection Then
                  CloseDB(False)
               End If
            End Try
         End While

      Catch ex As Exception
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(MsgID)
         ClassLock.ReleaseMutex()
      End Try

      Return RecordsAffected

   End Function

   Private Sub SaveGeneratedCommands(Optional ByVal SQLAdapter As SqlClient.SqlDataAdapter = Nothing, _
                                     Optional ByVal OleAdapter As OleDb.OleDbDataAdapter = Nothing, _
                                     Optional ByVal Table As DataTable = Nothing)

      Dim Retry As Integer = 0
      ' The AdoNet CommandBuilder does not clone the timeout when duplicating the command so it is lost when using the rebuilt command.
      Do
         Try
            If IsSqlServer Then
               With SQLAdapter
                  ' Commands are generated only once per adapter; one that already has an
                  ' UpdateCommand keeps its commands and timeouts.
                  If .UpdateCommand Is Nothing Then
                     Using builder As New SqlCommandBuilder(SQLAdapter)
                        builder.QuotePrefix = "["
                        builder.QuoteSuffix = "]"
                        ' SetAllValues makes UPDATE assign every column, not only the changed
                        ' ones. The brackets allow column names with spaces or reserved words.
                        builder.SetAllValues = True

                        CommitTransaction(True) ' Command generation needs the access. 
                        ' Passing True names parameters after their columns, which keeps them
                        ' matched to SourceColumn in the checks below.
                        .InsertCommand = CloneSQLCommand(builder.GetInsertCommand(True))
                        .InsertCommand.CommandTimeout = 600
                        .UpdateCommand = CloneSQLCommand(builder.GetUpdateCommand(True))
                        .UpdateCommand.CommandTimeout = 600
                        .DeleteCommand = CloneSQLCommand(builder.GetDeleteCommand(True))
                        .DeleteCommand.CommandTimeout = 600
                     End Using
                     If Table IsNot Nothing AndAlso Table.PrimaryKey IsNot Nothing Then
                        Dim Param As SqlParameter
                        ' The loop runs backward so RemoveAt does not shift the indexes still to
                        ' be visited.
                        For ParamNdx As Integer = .UpdateCommand.Parameters.Count - 1 To 0 Step -1
                           Param = .UpdateCommand.Parameters(ParamNdx)
                           If Param.SourceVersion = DataRowVersion.Original Then
                              ' Only primary keys need the original value.
                              Dim Found As Boolean = False
                              For Each DC As DataColumn In Table.PrimaryKey
                                 If DC.ColumnName = Param.SourceColumn Then
                                    Found = True
                                    Exit For
                                 End If
                              Next
                              If Not Found Then
                                 ' Primary keys cannot be filtered for because they are used for the update.
                                 Dim NewSql As String
                                 NewSql = Replace(.UpdateCommand.CommandText, Param.ParameterName & ",", "")
                                 NewSql = Replace(.UpdateCommand.CommandText, "," & Param.ParameterName, "")
                                 .UpdateCommand.Parameters.RemoveAt(ParamNdx)
                              End If
                           End If
                        Next
                        For ParamNdx As Integer = .DeleteCommand.Parameters.Count - 1 To 0 Step -1
                           Param = .DeleteCommand.Parameters(ParamNdx)
                           If Param.SourceVersion = DataRowVersion.Original Then
                              ' Only primary keys need the original value.
                              Dim Found As Boolean = False
                              For Each DC As DataColumn In Table.PrimaryKey
                                 If DC.ColumnName = Param.SourceColumn Then
                                    Found = True
                                    Exit For
                                 End If
                              Next
                              If Not Found Then
                                 ' Primary keys cannot be filtered for because they are used for the update.
                                 Dim NewSql As String
                                 NewSql = Replace(.DeleteCommand.CommandText, Param.ParameterName & ",", "")
                                 NewSql = Replace(.DeleteCommand.CommandText, "," & Param.ParameterName, "")
                                 .DeleteCommand.Parameters.RemoveAt(ParamNdx)
                              End If
                           End If
                        Next
                     End If
                  End If
               End With
            Else
               With OleAdapter
                  If .UpdateCommand Is Nothing Then
                     Using builder As New OleDbCommandBuilder(OleAdapter)
                        builder.QuotePrefix = "["
                        builder.QuoteSuffix = "]"
                        builder.SetAllValues = True

                        CommitTransaction(True) ' Command generation needs the access. 
                        .InsertCommand = CloneOleCommand(builder.GetInsertCommand(True))
                        .InsertCommand.CommandTimeout = 600
                        .UpdateCommand = CloneOleCommand(builder.GetUpdateCommand(True))
                        .UpdateCommand.CommandTimeout = 600
                        .DeleteCommand = CloneOleCommand(builder.GetDeleteCommand(True))
                        .DeleteCommand.CommandTimeout = 600
                     End Using
                  End If
               End With
            End If
            Exit Sub

         Catch ex As InvalidOperationException ' Auto-generated commands can have timing errors when the schema is being updated.
            ' This allows up to 11 attempts with 1 s between them, about 10 s, before the
            ' InvalidOperationException is rethrown.
            If Retry >= 10 Then
               Throw
            End If
            cMELRADEX.MELRADEX_Sleep(1000, False)
            Retry += 1
         Catch ex As Exception
            Throw ' Throw and not MELRADEX_AssertErrAttach since this is more of an internal problem.
         End Try
      Loop
   End Sub

   Public Shared Sub CopyDataRow(ByVal SourceTable As DataTable, ByVal SourceRow As DataRow, ByVal DestRow As DataRow)
      Dim ColumnName As String
      Dim DC As DataColumn
      Try
         For Each DC In SourceTable.Columns
            ColumnName = DC.ColumnName
            ' The destination must have a column for every source column name, or the indexer
            ' throws. Extra destination columns are left as they were.
            DestRow(ColumnName) = SourceRow(DC)
         Next
      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      End Try
   End Sub

   Public Shared Sub CopyDataTable(ByVal SourceTable As DataTable, ByVal DestTable As DataTable)
      Dim Row As DataRow
      Dim NewRow As DataRow
      Dim Column As DataColumn

      Try
         For Each Row In SourceTable.Rows
            ' Reading the values of a deleted row throws DeletedRowInaccessibleException, which is
            ' why these rows are skipped.
            If Row.RowState = DataRowState.Deleted Then
               ' Cannot copy a row with this state to another table for some reason.
               Continue For
            End If
            NewRow = DestTable.NewRow
            For Each Column In SourceTable.Columns
               NewRow(Column.ColumnName) = Row(Column)
            Next
            ' Copied rows arrive in the Added state. A constraint failure stops the copy with the
            ' earlier rows already added.
            DestTable.Rows.Add(NewRow)
         Next
      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      End Try
   End Sub

   ''' <summary>
   ''' Short form that never ignores primary key errors or rolls back a transaction, and discards
   ''' SQLState, NativeError and the prepare flag.
   ''' </summary>
   Public Function HandleDataException(ByVal ex As Exception, ByRef RetryNeeded As Boolean, _
                                       ByVal Tbl As DataTable, ByVal RetryEndTime As Date) As Boolean
      Dim PreparedRetry As Boolean
      Dim SQLState As String = ""
      Dim NativeError As Integer
      Return HandleDataException(ex, Tbl, RetryNeeded, RetryEndTime, False, SQLState, NativeError, PreparedRetry, False)
   End Function

   Public Function HandleDataException(ByVal ex As Exception, ByVal Tbl As DataTable, ByRef RetryNeeded As Boolean, _
                                       ByVal RetryEndTime As Date, ByVal IgnorePrimaryKeyErrors As Boolean, _
                                       Optional ByRef PreparedRetry As Boolean = False, _
                                       Optional ByRef TransactionStarted As Boolean = False) As Boolean

      Dim SQLState As String = ""
      Dim NativeError As Integer
      Return HandleDataException(ex, Tbl, RetryNeeded, RetryEndTime, IgnorePrimaryKeyErrors, SQLState, NativeError, PreparedRetry, TransactionStarted)
   End Function

   ''' <summary>
   ''' All outputs are reset first, so values from an earlier failure never leak into this result.
   ''' Returns True only for DBConcurrencyException, SqlException and OleDbException; any other
   ''' exception returns False with RetryNeeded False.
   ''' </summary>
   Public Function HandleDataException(ByVal ex As Exception, ByVal Tbl As DataTable, ByRef RetryNeeded As Boolean, _
                                       ByVal RetryEndTime As Date, ByVal IgnorePrimaryKeyErrors As Boolean, _
                                       ByRef SQLState As String, ByRef NativeError As Integer, _
                                       Optional ByRef PreparedRetry As Boolean = False, _
                                       Optional ByRef TransactionStarted As Boolean = False) As Boolean
      ' Returns true if presented error is handled, based on RetryNeeded and other properties passed in and set here.

      Dim ok As Boolean
      Dim MsgId As Integer = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.HandleDataException", -2)

      RetryNeeded = False
      ok = False
      PreparedRetry = False
      SQLState = ""
      NativeError = 0

      ' DbDataAdapter.Update raises DBConcurrencyException when a command affects no rows. The
      ' type test is exact, so subclasses of these exceptions fall through and return False.
      If ex.GetType Is GetType(DBConcurrencyException) Then
         ok = True
         Dim dbEx As DBConcurrencyException = CType(ex, DBConcurrencyException)
         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("DBConcurrencyException " & MELRADEX_ExceptionMessage(ex), True, True)
            cMELRADEX.cMELRADEXLog.InsertMsg(DisplayErrorRows(Tbl), True, True)
         End If
         ' A deleted row is dropped and may be retried within the window. Any other row is
         ' reverted to its original values with RetryNeeded left False, so DataAdapterUpdate
         ' rethrows the error.
         If dbEx.Row.RowState = DataRowState.Deleted Then
            ' If concurrency failed when deleting a record, maybe the record is already deleted. Remove from table and accept.
            dbEx.Row.AcceptChanges()
            dbEx.Row.ClearErrors()
            Try
               Tbl.Rows.Remove(dbEx.Row)
            Catch iex As Exception
               MELRADEX_AssertErrAttach(iex, "Failed to remove row from table. ", "")
            End Try
            RetryNeeded = Date.UtcNow < RetryEndTime
         Else
            ' Reject the changes so the user can continue to work with a good row.
            dbEx.Row.RejectChanges()
            dbEx.Row.ClearErrors()
         End If

      ElseIf ex.GetType Is GetType(SqlException) Then
         ok = True
         Dim dbEx As SqlException = CType(ex, SqlException)
         Dim InnerMessage As String = DisplayDataException(dbEx, SQLState, NativeError)
         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Event_Exception, MELRADEXCommon.EventCategory.Exception, dbEx, InnerMessage)
            If Tbl IsNot Nothing Then
               cMELRADEX.cMELRADEXLog.InsertMsg(DisplayErrorRows(Tbl), True, True)
            End If
         End If

         If TransactionStarted Then
            RollbackTransaction(False)
            TransactionStarted = False
         End If

         'Code works okay but want to make sure this never gets set. Primary Key Errors need to shown.
         'and should never happen if the code is right.
         Dim PrimaryKeyError As Boolean
         If IgnorePrimaryKeyErrors AndAlso Tbl IsNot Nothing Then
         ' Primary key errors happen when records are added. Since primarykey processing is not the job of the SPI this error is not
         ' important as far as the SPI process is concerned.
            Dim Rows() As DataRow = Tbl.GetErrors
            ' a Primary Key error is dependant on a particular DBMS or at least DBMS class. Use a broad generic test instead. 
            For Each Row As DataRow In Rows
               ' Matches on the error text, not on a code. An Added row marked Modified makes the
               ' retry send an UPDATE for a key that already exists instead of a second INSERT.
               If Row.RowState = DataRowState.Added AndAlso Row.RowError.Contains("PRIMARY KEY") Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("Record altered from Add to Modified due to Primary Key error. ", True, True)
                  PrimaryKeyError = True
                  Row.ClearErrors()
                  Row.SetModified()
               End If
            Next
            If PrimaryKeyError Then
               RetryNeeded = Date.UtcNow < RetryEndTime
            End If
         End If

         ' The timeout reconnect is skipped while TransactionNestingLevel is above zero, since
         ' closing the connection would end the open transaction. In that case RetryNeeded stays
         ' False and the caller throws.
         If NativeError = -2 AndAlso dbEx.Class = 11 Then
            ' Error occurs when a server is hung or otherwise having network problems. Close and re-open the connection.
            If Date.UtcNow < RetryEndTime AndAlso TransactionNestingLevel = 0 Then
               ' The thread will only be blocked by the timeout value. ReConnect to this SqlServer.
               CloseDB(False)
               Randomize()
               ' Int(3501 * Rnd() + 500) waits 500 to 4000 ms, since Rnd stays below 1. Randomize
               ' reseeds from the timer, so processes that failed together do not reconnect in
               ' step.
               cMELRADEX.MELRADEX_Sleep(CInt(Int(3501 * Rnd() + 500)), False)
               OpenDatabase("", False, True)
               RetryNeeded = True
            End If
         ElseIf IsNumeric(SQLState) Then
            ' Retry till error clears.
            Select Case CInt(SQLState)
               ' Listed codes reconnect and retry until RetryEndTime. Any other numeric code, or a
               ' non-numeric SQLState, leaves RetryNeeded False so the caller rethrows.
               Case 3043, 3046, 3158, 3164, 3186 To 3188, 3197, 3202, 3218, 3260, 3624, 3709, _
                  -2147217864, 1001, 51, 52
               ' Constraint errors can be caused by timing; Dead locks are normal and need to be retried.
               ' Other errors occur when batch updates fail which is only a timing problem.

                  ' Close and re-open the connection.
                  CloseDB(False)
                  Randomize()
                  cMELRADEX.MELRADEX_Sleep(CInt(Int(3501 * Rnd() + 500)), False)
                  OpenDatabase("", False, True)
                  RetryNeeded = Date.UtcNow < RetryEndTime
            End Select
         End If

      ElseIf ex.GetType Is GetType(OleDbException) Then
         ok = True
         Dim dbEx As OleDbException = CType(ex, OleDbException)
         Dim InnerMessage As String = DisplayDataException(dbEx, SQLState, NativeError)
         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Event_Exception, MELRADEXCommon.EventCategory.Exception, dbEx, InnerMessage)
            If Tbl IsNot Nothing Then
               cMELRADEX.cMELRADEXLog.InsertMsg(DisplayErrorRows(Tbl), True, True)
            End If
         End If

         If TransactionStarted Then
            RollbackTransaction(False)
            TransactionStarted = False
         End If

         If IsNumeric(SQLState) Then
            ' Retry some as batch and continue.
            Select Case CInt(SQLState)
               Case 3052, 3043, 3045, 3046, 3158, 3164, 3186 To 3188, 3197, 3202, 3218, 3260, 3624, 3709, _
                  -2147217864, 1001, 51, 52
                  ' Constraint errors can be caused by timing; Dead locks are normal and need to be retried.
                  ' Other errors occur when batch updates fail which is only a timing problem.

                  ' Close and re-open the connection.
                  If CInt(SQLState) = 3052 Then
                     ' If criteria is missing, prepared statements probably failed after the table was modified. Close the batch and try again
                     ' with fresh prepares. Retrying individual statements does not work either.
                     CommitTransaction(True)
                  End If
                  CloseDB(False)
                  Randomize()
                  cMELRADEX.MELRADEX_Sleep(CInt(Int(3501 * Rnd() + 500)), False)
                  OpenDatabase("", False, True)
                  ' Don't want to stop the process due to retry count.
                  RetryNeeded = Date.UtcNow < RetryEndTime
            End Select
         End If
      End If

      cMELRADEX.MELRADEX_RoutinePop(MsgId)

      Return ok

   End Function

   Public Sub EnlistTransaction()
      ' Transaction type is set by the utility that activates the SPI environement.
      ' Distributed transactions can only be handled by a utility which knows how to confirm 
      ' that all parts of the transaction made it correctly.
      Dim MsgId As Integer
      Try
         ClassLock.WaitOne()

         MsgId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.EnlistTransaction", -2)

         ' Only an open connection is enlisted; a closed or missing one is left out without any
         ' message.
         If IsSqlServer Then
            If SQLDBConnection IsNot Nothing AndAlso SQLDBConnection.State = ConnectionState.Open Then
               SQLDBConnection.EnlistTransaction(Transaction.Current)
            End If
         Else
            If OleDBConnection IsNot Nothing AndAlso OleDBConnection.State = ConnectionState.Open Then
               OleDBConnection.EnlistTransaction(Transaction.Current)
            End If
         End If
      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(MsgId)
         ClassLock.ReleaseMutex()
      End Try

   End Sub

#End Region

End Class
