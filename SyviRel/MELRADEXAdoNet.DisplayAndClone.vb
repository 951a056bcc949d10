Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Text
Imports System.Xml
Imports System.Data.Common
Imports System.Transactions
Imports System.Threading
Imports DorleTra.MELRADEXCommon

Partial Public Class MELRADEXAdoNet
    Implements IDisposable

    ' SQL ADO.Net Database connection. Specific to one local/remote database

    ' OLE ADO.Net Database connection. Specific to one local/remote database

    ' If TRUE, then use the "Implicit" style Transaction Scope for Begin/Commit/Rollback Trans

    ' List of SQL Transactions, one for each nested level.

    ' Stack of OLE Transactions. If Not nothing, an OLE Transaction is active
    ' If OLE does not support nested transactions, then the OLE Stack will contain only ONE item

    ' Relative Transaction nesting level. <0 is not in a Transaction

    ' Thread ID that the Transaction was created in. Used to verify that a call is on
    ' the same Thread. If not, throw an exception.
    Private m_TransactionThreadId As Integer

#Region "SQL Formatting Functions"

    ''' <summary>
    ''' Converts DataRow object to a string for display purposes.
    ''' OnlyChanges specifies whether to show only changed fields or all fields.
    ''' </summary>
    ''' <param name="Table">The data table to get the information from. Table is used for the Caption.</param>
    ''' <param name="Row">The data row containing the data. Can be deleted, changed, or normal.</param>
    Shared Function DisplayRow(ByVal Table As DataTable, ByVal Row As DataRow) As String
        Dim DataColumn As DataColumn
        Dim sb As StringBuilder

        Try
            sb = New StringBuilder(512)

            sb.Append("[RowState=")
            sb.Append(Row.RowState.ToString)
            sb.Append("]"c)

            If Row.RowState = DataRowState.Deleted Then
                sb.Append(" --- Original values displayed for deleted record ---")
            End If

            ' Len treats a missing RowError as zero length, so rows without an error add nothing
            ' here.
            If Len(Row.RowError) > 0 Then
                ' Add row based error
                sb.Append(ControlChars.CrLf)
                sb.Append("[RowError=")
                sb.Append(Row.RowError.ToString)
                sb.Append("]"c)
            End If
            sb.Append(ControlChars.CrLf)

            For Each DataColumn In Table.Columns
                sb.Append(DataColumn.Caption)
                sb.Append("="c)
                ' A deleted row has no current version, so reading it without
                ' DataRowVersion.Original would throw. Every column of a deleted row therefore
                ' shows its original value.
                If Row.RowState = DataRowState.Deleted Then
                    If IsDBNull(Row.Item(DataColumn.Ordinal, DataRowVersion.Original)) Then
                        sb.Append("<DBNull>")
                    Else
                        sb.Append(DisplayObject(Row.Item(DataColumn.Ordinal, DataRowVersion.Original)))
                    End If
                ElseIf IsDBNull(Row.Item(DataColumn.Ordinal)) Then
                    sb.Append("<DBNull>")
                    ' A modified column that changed from a value to DBNull also shows the old
                    ' value. If both versions are DBNull, nothing extra is added.
                    If Row.RowState = DataRowState.Modified AndAlso Row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(Row.Item(DataColumn.Ordinal, DataRowVersion.Original)) Then
                        sb.Append(", Original=")
                        sb.Append(DisplayObject(Row.Item(DataColumn.Ordinal, DataRowVersion.Original)))
                    End If
                Else
                    sb.Append(DisplayObject(Row.Item(DataColumn.Ordinal)))
                    If Row.RowState = DataRowState.Modified AndAlso Row.HasVersion(DataRowVersion.Original) Then
                        If IsDBNull(Row.Item(DataColumn.Ordinal, DataRowVersion.Original)) Then
                            sb.Append(", Original=<DBNull>")
                        ElseIf DisplayObject(Row.Item(DataColumn.Ordinal)) <> DisplayObject(Row.Item(DataColumn.Ordinal, DataRowVersion.Original)) Then
                            sb.Append(", Original=")
                            sb.Append(DisplayObject(Row.Item(DataColumn.Ordinal, DataRowVersion.Original)))
                        End If
                    End If
                End If
                sb.Append(ControlChars.CrLf)
            Next

            ' Get Completed String
            DisplayRow = sb.ToString
            sb = Nothing

        Catch Ex As System.Exception
            ' The error goes to MELRADEX_AssertErrAttach and is then rethrown with a bare Throw,
            ' which keeps the original stack trace.
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Display any Exception data in a common format.
    ''' </summary>
    ''' <param name="ex">The Exception.</param>
    ''' <returns>The text can be appended to other error messages.</returns>
    Public Function DisplayDataException(ByVal ex As Exception, _
                                         Optional ByRef SQLState As String = "", _
                                         Optional ByRef NativeError As Integer = 0) As String

        ' An exception that is neither a SqlException nor an OleDbException yields an empty
        ' string, with SQLState reset to empty and NativeError to zero.
        DisplayDataException = ""
        SQLState = ""
        NativeError = 0

        If TypeOf ex Is System.Data.SqlClient.SqlException Then
            ' ADO.Net Errors
            Dim seex As SqlException = DirectCast(ex, SqlException)
            For Each sqlError As SqlError In seex.Errors
                ' Every error after the first starts on its own line.
                If Len(DisplayDataException) > 0 Then
                    DisplayDataException &= ControlChars.CrLf
                End If
                ' For SqlClient errors, the SQLState text is the numeric State of each error.
                DisplayDataException &= "SQLState=" & CStr(sqlError.State)
                ' Only the first error with a non-zero State sets SQLState. Later errors still
                ' appear in the text but never replace it.
                If Len(SQLState) = 0 AndAlso sqlError.State <> 0 Then
                    SQLState = sqlError.State.ToString
                End If
                If sqlError.Class <> 0 Then
                    DisplayDataException &= ", Severity/Class=" & CStr(sqlError.Class)
                End If
                If sqlError.LineNumber > 0 Then
                    DisplayDataException &= ", LineNumber=" & CStr(sqlError.LineNumber)
                End If
                If sqlError.Number <> 0 Then
                    DisplayDataException &= ", NativeError=" & CStr(sqlError.Number)
                    ' NativeError keeps the first non-zero error number found across the
                    ' collection.
                    If NativeError = 0 Then NativeError = sqlError.Number
                End If
                If Len(sqlError.Procedure) > 0 Then
                    DisplayDataException &= ", Procedure=" & CStr(sqlError.Procedure)
                End If
                If sqlError.State <> 0 Then
                    DisplayDataException &= ", State=" & CStr(sqlError.State)
                End If
                If Len(sqlError.Server) > 0 Then
                    DisplayDataException &= ", Server=" & CStr(sqlError.Server)
                End If
            Next

        ElseIf TypeOf ex Is System.Data.OleDb.OleDbException Then
            ' ADO.Net Errors
            Dim oleex As OleDbException = DirectCast(ex, OleDbException)
            For Each oleError As OleDbError In oleex.Errors
                If Len(DisplayDataException) > 0 Then
                    DisplayDataException &= ControlChars.CrLf
                End If
                DisplayDataException &= "SQLState=" & oleError.SQLState
                ' The first non-empty OLE SQLState is kept; later ones only appear in the text.
                If Len(SQLState) = 0 Then
                    SQLState = oleError.SQLState
                End If
                If oleError.NativeError <> 0 Then
                    DisplayDataException &= ", NativeError=" & CStr(oleError.NativeError)
                    If NativeError = 0 Then NativeError = oleError.NativeError
                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' Converts DataRowCollection in error to string for display purposes.
    ''' </summary>
    ''' <param name="Table">The DataTable to get the information from. Table is used for the Caption.</param>
    Public Shared Function DisplayErrorRows(ByVal Table As DataTable) As String

        Dim ArrayOfDataRows() As DataRow
        Dim DataRow As DataRow
        Dim sb As StringBuilder

        Try
            sb = New StringBuilder(512)

            ' GetErrors returns only rows flagged with errors. With none, the result is an empty
            ' string.
            ArrayOfDataRows = Table.GetErrors

            For Each DataRow In ArrayOfDataRows
                sb.Append("--- Row in Error ---")
                sb.Append(ControlChars.CrLf)
                sb.Append(DisplayRow(Table, DataRow))
            Next
            DisplayErrorRows = sb.ToString

            sb = Nothing
        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts DataSet changes Collection to a string for display purposes.
    ''' </summary>
    ''' <param name="Dataset">The DataSet to get the data rows.</param>
    ''' <param name="AllChanges">True = Display All Changes. False = Display only the first few changes.</param>
    ''' <returns>The string showing the requested rows.</returns>
    Shared Function DisplayDatasetChanges(ByVal Dataset As DataSet, _
                                          Optional ByVal AllChanges As Boolean = False) As String

        Dim DataTable As DataTable
        Dim DataTableChanges As DataTable
        Dim DataRow As DataRow
        Dim sb As StringBuilder
        ' RowCount is not reset between tables, so the four-row limit applies to the whole
        ' dataset. Once it is reached, later tables still get their header line but no rows.
        Dim RowCount As Integer

        Try
            sb = New StringBuilder(512)

            If Dataset.HasChanges Then
                For Each DataTable In Dataset.Tables
                    ' GetChanges returns Nothing for a table with no pending changes, hence the
                    ' check before reading Rows.
                    DataTableChanges = DataTable.GetChanges
                    If DataTableChanges IsNot Nothing AndAlso DataTableChanges.Rows.Count > 0 Then
                        ' Add Changes Table Message and LF to show blank between tables
                        sb.Append(String.Format("--- {0} Changes to Table {1} ---", DataTableChanges.Rows.Count, DataTable.TableName))
                        sb.Append(ControlChars.CrLf)

                        ' Add Changed Row Data
                        For Each DataRow In DataTableChanges.Rows
                            ' With AllChanges False the loop exits when RowCount reaches 4, so at
                            ' most four rows (0 to 3) are listed. The header still reports the
                            ' full count, for example "--- 10 Changes ..." above four rows.
                            If RowCount > 3 AndAlso AllChanges = False Then
                                Exit For
                            End If
                            ' The source table, not the changes copy, supplies the column
                            ' captions.
                            sb.Append(DisplayRow(DataTable, DataRow))
                            sb.Append(ControlChars.CrLf)
                            RowCount += 1
                        Next
                    End If
                Next
            Else ' No changes, display default message
                sb.Append("There are no changes pending for dataset.")
            End If

            DisplayDatasetChanges = sb.ToString
            sb = Nothing

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts DataTable changes Collection to a string for display purposes.
    ''' </summary>
    ''' <param name="Table">The DataTable to get the changes.</param>
    ''' <param name="AllChanges">True = Display All Changes. False = Display only the first few changes.</param>
    ''' <returns>The string showing the requested rows.</returns>
    Shared Function DisplayDataTableChanges(ByVal Table As DataTable, _
                                            Optional ByVal AllChanges As Boolean = False) As String

        Dim DataTableChanges As DataTable
        Dim DataRow As DataRow
        Dim sb As StringBuilder
        Dim RowCount As Integer

        Try
            sb = New StringBuilder(512)

            DataTableChanges = Table.GetChanges
            If DataTableChanges IsNot Nothing AndAlso DataTableChanges.Rows.Count > 0 Then
                ' Add Changes Table Message and LF to show blank between tables
                sb.Append(String.Format("--- {0} Changes to Table {1} ---", DataTableChanges.Rows.Count, Table.TableName))
                sb.Append(ControlChars.CrLf)

                ' Add Changed Row Data
                For Each DataRow In DataTableChanges.Rows
                    ' This is the same four-row cap as DisplayDatasetChanges, counted within this
                    ' one table.
                    If RowCount > 3 AndAlso AllChanges = False Then
                        Exit For
                    End If
                    sb.Append(DisplayRow(Table, DataRow))
                    sb.Append(ControlChars.CrLf)
                    RowCount += 1
                Next
            Else ' No changes, display default message
                sb.Append(String.Format("--- There are no changes pending for Table {0} ---", Table.TableName))
            End If

            DisplayDataTableChanges = sb.ToString
            sb = Nothing

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Converts DataSet Rows Collection to a string for display purposes.
    ''' </summary>
    ''' <param name="Dataset">The DataSet to get the data rows.</param>
    ''' <returns>The string showing the requested rows.</returns>
    Shared Function DisplayDatasetRows(ByVal Dataset As DataSet, _
                                       Optional ByVal AllRows As Boolean = True) As String
        Dim DataTable As DataTable
        Dim sb As StringBuilder

        Try
            sb = New StringBuilder(512)

            For Each DataTable In Dataset.Tables
                ' The StringBuilder argument selects the private Sub overload, so all tables
                ' append into one builder.
                DisplayTableRows(DataTable, sb, AllRows)
            Next

            DisplayDatasetRows = sb.ToString()

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts entire DataTable Rows Collection to a string for display purposes.
    ''' </summary>
    ''' <returns>The string showing the table rows.</returns>
    Shared Function DisplayTableRows(ByVal Table As DataTable, _
                                     Optional ByVal AllRows As Boolean = True) As String
        Dim sb As StringBuilder

        ' Allocate enough space for 4 rows * 500 chars each
        sb = New StringBuilder(2048)

        DisplayTableRows(Table, sb, AllRows)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Display the DataTable rows into OutputString
    ''' </summary>
    ''' <param name="Table">The DataTable to display.</param>
    ''' <param name="OutputString">The OutputString to append to.</param>
    Private Shared Sub DisplayTableRows(ByVal Table As DataTable, _
                                        ByVal OutputString As StringBuilder, _
                                        Optional ByVal AllRows As Boolean = True)

        Dim DataRow As DataRow
        Dim sb As StringBuilder
        Dim RowCount As Integer

        Try
            sb = OutputString

            sb.Append(String.Format("--- {0} Rows in Table {1} ---", Table.Rows.Count, Table.TableName))
            sb.Append(ControlChars.CrLf)

            For Each DataRow In Table.Rows
                ' AllRows defaults to True here, unlike the change displays, so every row is
                ' listed unless the caller asks for the four-row cap.
                If RowCount > 3 AndAlso AllRows = False Then
                    Exit For
                End If
                sb.Append(DisplayRow(Table, DataRow))
                sb.Append(ControlChars.CrLf)
                RowCount += 1
            Next

            ' Clearing the local reference leaves the caller's builder and its text intact.
            sb = Nothing

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Display the SQL Parameter DataTypes and values into OutputString
    ''' </summary>
    ''' <param name="SQLParams">The SqlClient.Parameter collection.</param>
    ''' <returns>A string showing the Parameter object.</returns>
    Public Function DisplaySQLParameters(ByVal SQLParams As SqlParameterCollection) As String

        Dim SQLParam As SqlParameter
        Dim sb As StringBuilder

        Try
            sb = New StringBuilder(512)

            sb.Append("Parameters:")
            sb.Append(ControlChars.CrLf)

            For Each SQLParam In SQLParams
                sb.Append(SQLParam.ParameterName)
                sb.Append("="c)
                sb.Append(DisplayObject(SQLParam.Value))
                sb.Append(",Size=")
                sb.Append(SQLParam.Size.ToString)
                sb.Append(",DbType=")
                sb.Append(SQLParam.DbType.ToString)
                ' IsNullable is shown only when True, and Direction only when it is not Input.
                If SQLParam.IsNullable Then
                    sb.Append(",IsNullable=")
                    sb.Append(SQLParam.IsNullable.ToString)
                End If
                If SQLParam.Direction <> ParameterDirection.Input Then
                    sb.Append(",Direction=")
                    sb.Append(SQLParam.Direction.ToString)
                End If
                ' SourceColumn and Version are listed only when SourceColumnNullMapping is False.
                If SQLParam.SourceColumnNullMapping = False Then
                    sb.Append(",SourceColumn=")
                    sb.Append(SQLParam.SourceColumn)
                    sb.Append(",Version=")
                    sb.Append(SQLParam.SourceVersion.ToString)
                End If
                sb.Append(ControlChars.CrLf)
            Next

            DisplaySQLParameters = sb.ToString
            sb = Nothing

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Display the OLE Parameter DataTypes and values into OutputString
    ''' </summary>
    ''' <param name="OleParams">The OleDb.Parameter collection.</param>
    ''' <returns>A string showing the Parameter object.</returns>
    Public Function DisplayOleParameters(ByVal OleParams As OleDbParameterCollection) As String

        Dim OleParam As OleDbParameter
        Dim sb As StringBuilder

        Try
            sb = New StringBuilder(512)

            sb.Append("Parameters")
            sb.Append(ControlChars.CrLf)

            For Each OleParam In OleParams
                sb.Append(OleParam.ParameterName)
                sb.Append("="c)
                sb.Append(DisplayObject(OleParam.Value))
                sb.Append(",Size=")
                sb.Append(OleParam.Size.ToString)
                sb.Append(",DbType=")
                sb.Append(OleParam.DbType.ToString)
                sb.Append(",OleDbType=")
                sb.Append(OleParam.OleDbType.ToString)
                If OleParam.IsNullable Then
                    sb.Append(",IsNullable=")
                    sb.Append(OleParam.IsNullable.ToString)
                End If
                If OleParam.Direction <> ParameterDirection.Input Then
                    sb.Append(",Direction=")
                    sb.Append(OleParam.Direction.ToString)
                End If
                If OleParam.SourceColumnNullMapping = False Then
                    sb.Append(",SourceColumn=")
                    sb.Append(OleParam.SourceColumn)
                    sb.Append(",Version=")
                    sb.Append(OleParam.SourceVersion.ToString)
                End If
                sb.Append(ControlChars.CrLf)
            Next

            DisplayOleParameters = sb.ToString
            sb = Nothing

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Forces the correct Size on the SQL Parameter collection.
    ''' ADO.net does not correctly return parameters from a "Call Proc()" Result set if the parameter size is not specified.
    ''' </summary>
    ''' <param name="SQLParams">The SQL parameter collection.</param>
    ''' <returns>True if any parameter had no size.</returns>
    Public Function ForceSQLParameterSizes(ByVal SQLParams As SqlParameterCollection) As Boolean
        Dim SQLParam As SqlParameter

        Try
            For Each SQLParam In SQLParams
                ' A Size of 0 means no size was set. Parameters that already have a size are never
                ' changed.
                If SQLParam.Size = 0 Then
                    If SQLParam.SqlDbType = SqlDbType.NText OrElse _
                       SQLParam.SqlDbType = SqlDbType.Xml OrElse _
                       SQLParam.SqlDbType = SqlDbType.Image Then
                        ' 536870911 is 2^29 - 1.
                        SQLParam.Size = 536870911   ' Max Size for Text parameter. Overwrite settings for all fields.
                    Else
                        ' Non-text types are left at Size 0, yet still make the function return
                        ' True.
                        Select Case SQLParam.DbType
                            Case DbType.AnsiString, DbType.String, DbType.AnsiStringFixedLength, DbType.StringFixedLength
                                SQLParam.Size = MaxTextLengthNum(False)
                        End Select
                    End If
                    ' The return value starts as False and becomes True for any size-0 parameter,
                    ' whether or not a size was assigned.
                    ForceSQLParameterSizes = True
                End If
            Next

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Forces the correct Size on the OLE Parameter collection.
    ''' ADO.net does not correctly return parameters from a "Call Proc()" Result set if the parameter size is not specified.
    ''' </summary>
    ''' <param name="OleParams">The OLE parameter collection.</param>
    ''' <returns>True if any parameter had no size.</returns>
    Public Function ForceOleParameterSizes(ByVal OleParams As OleDbParameterCollection) As Boolean
        Dim OleParam As OleDbParameter

        Try
            For Each OleParam In OleParams
                If OleParam.Size = 0 Then
                    ' Unlike the SqlClient version, no large-object types are special-cased; only
                    ' string DbTypes receive MaxTextLengthNum(False).
                    Select Case OleParam.DbType
                        Case DbType.AnsiString, DbType.String, DbType.AnsiStringFixedLength, DbType.StringFixedLength
                            OleParam.Size = MaxTextLengthNum(False)
                    End Select
                    ForceOleParameterSizes = True
                End If
            Next

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

#End Region

#Region "Transaction Functions"

    ''' <summary>
    ''' Returns the OLE Transaction, if any.
    ''' </summary>
    ''' <returns>Nothing or Current OLE Transaction.</returns>
    Public ReadOnly Property OLETransaction() As OleDbTransaction
        Get
            ' A caller on a thread other than the one that began the transaction gets Nothing, so
            ' commands it builds are not given the transaction.
            If m_TransNestIndex < 0 _
            OrElse m_TransactionThreadId <> Thread.CurrentThread.ManagedThreadId Then
                Return Nothing
            Else
                ' The top of the stack is the innermost open OLE transaction.
                Return m_OLETransaction.Peek
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the SQL Transaction, if any.
    ''' </summary>
    ''' <returns>Nothing or Current SQL Transaction.</returns>
    Public ReadOnly Property SQLTransaction() As SqlTransaction
        Get
            ' A nesting index below zero means no transaction is active. Under the implicit
            ' TransactionScope style no explicit SqlTransaction is handed out either.
            If m_TransNestIndex < 0 _
            OrElse m_TransactionThreadId <> Thread.CurrentThread.ManagedThreadId _
            OrElse m_UseTransactionScope Then
                Return Nothing
            Else
                ' The nesting index selects the transaction for the current level, so
                ' m_SQLTransaction must hold at least m_TransNestIndex + 1 entries.
                Return m_SQLTransaction(m_TransNestIndex)
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Clone a SQLCommand in case we need to recall it later.
    ''' This "pre-copy" of the Original command prevents problems with the values 
    ''' being changed for different concurrent function calls (including recursive calls).
    ''' </summary>
    ''' <param name="SQLCommand">The SQL Command to "pre-copy".</param>
    ''' <returns>The "pre-copy" SQL Command.</returns>
    Public Function CloneSQLCommand(ByVal SQLCommand As SqlCommand) As SqlCommand
        Dim newSQLCmd As SqlCommand
        Dim newSQLParameter As SqlParameter
        Dim SQLParameter As SqlParameter

        Try
            newSQLCmd = New SqlCommand

            With newSQLCmd
                ' Clone the original call.
                .CommandText = SQLCommand.CommandText
                .CommandTimeout = SQLCommand.CommandTimeout
                .CommandType = SQLCommand.CommandType
                ' Connection and transaction come from this object, not from the source command,
                ' so the copy runs on the current connection and current transaction. From another
                ' thread, or with TransactionScope, Transaction is Nothing.
                .Connection = Me.SQLDBConnection
                .Transaction = Me.SQLTransaction
                .Parameters.Clear()
                For Each SQLParameter In SQLCommand.Parameters
                    ' Each parameter is rebuilt because a SqlParameter can belong to only one
                    ' parameter collection, and adding the source instances would throw.
                    newSQLParameter = New SqlParameter
                    With newSQLParameter
                        .DbType = SQLParameter.DbType
                        .Direction = SQLParameter.Direction
                        .IsNullable = SQLParameter.IsNullable
                        .ParameterName = SQLParameter.ParameterName
                        .Precision = SQLParameter.Precision
                        .Scale = SQLParameter.Scale
                        .Size = SQLParameter.Size
                        .SourceColumn = SQLParameter.SourceColumn
                        .SourceColumnNullMapping = SQLParameter.SourceColumnNullMapping
                        .SourceVersion = SQLParameter.SourceVersion
                        ' SqlDbType is set after DbType, so the provider-specific type is the one
                        ' kept where the two differ.
                        .SqlDbType = SQLParameter.SqlDbType
                        .Value = SQLParameter.Value
                        .XmlSchemaCollectionDatabase = SQLParameter.XmlSchemaCollectionDatabase
                        .XmlSchemaCollectionName = SQLParameter.XmlSchemaCollectionName
                        .XmlSchemaCollectionOwningSchema = SQLParameter.XmlSchemaCollectionOwningSchema
                    End With ' newSQLParameter
                    .Parameters.Add(newSQLParameter)
                Next
                .UpdatedRowSource = SQLCommand.UpdatedRowSource
            End With ' newSQLCmd

            Return newSQLCmd

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Clone a OleCommand in case we need to recall it later.
    ''' This "pre-copy" of the Original command prevents problems with the values 
    ''' being changed for different concurrent function calls (including recursive calls).
    ''' </summary>
    ''' <param name="OleCommand">The OLE Command to "pre-copy".</param>
    ''' <returns>The "pre-copy" OLE Command.</returns>
    Public Function CloneOleCommand(ByVal OleCommand As OleDbCommand) As OleDbCommand
        Dim newOleCmd As OleDbCommand
        Dim newOleParameter As OleDbParameter
        Dim OleParameter As OleDbParameter

        Try
            newOleCmd = New OleDbCommand

            With newOleCmd
                ' Clone the original call.
                .CommandText = OleCommand.CommandText
                .CommandTimeout = OleCommand.CommandTimeout
                .CommandType = OleCommand.CommandType
                ' The copy uses this object's OleDBConnection rather than the source command's
                ' connection.
                .Connection = Me.OleDBConnection
                .Transaction = Me.OLETransaction
                .Parameters.Clear()
                For Each OleParameter In OleCommand.Parameters
                    newOleParameter = New OleDbParameter
                    With newOleParameter
                        .DbType = OleParameter.DbType
                        .Direction = OleParameter.Direction
                        .IsNullable = OleParameter.IsNullable
                        ' OleDbType is assigned after DbType, so the provider-specific type is the
                        ' one kept.
                        .OleDbType = OleParameter.OleDbType
                        .ParameterName = OleParameter.ParameterName
                        .Precision = OleParameter.Precision
                        .Scale = OleParameter.Scale
                        .Size = OleParameter.Size
                        ' This must follow the Size copy. LongVarWChar parameters always get
                        ' Int32.MaxValue (2147483647), whatever size the source had.
                        If .OleDbType = System.Data.OleDb.OleDbType.LongVarWChar Then
                            .Size = Int32.MaxValue
                        End If
                        .SourceColumn = OleParameter.SourceColumn
                        .SourceColumnNullMapping = OleParameter.SourceColumnNullMapping
                        .SourceVersion = OleParameter.SourceVersion
                        .Value = OleParameter.Value
                    End With ' newOleParameter
                    .Parameters.Add(newOleParameter)
                Next
                .UpdatedRowSource = OleCommand.UpdatedRowSource
            End With ' newOleCmd

            Return newOleCmd

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the SQL command of a OLE Adapter Command
    ''' </summary>
    ''' <param name="daSQL">A DataAdapter to show. Either daOle must be nothing.</param>
    ''' <param name="daOle">A DataAdapter to show. Either daSql must be nothing.</param>
    ''' <returns>A string showing the Command and Parameters Update, Insert, or Delete command used to update the database.</returns>
    Public Function DisplayDataAdapter(Optional ByRef daSQL As SqlDataAdapter = Nothing, Optional ByRef daOle As OleDbDataAdapter = Nothing) As String

        Dim sb As StringBuilder

        Try
            sb = New StringBuilder(512)

            ' If both adapters are passed, only daSQL is shown. Only the Update, Delete and Insert
            ' commands are listed, not SelectCommand.
            If daSQL IsNot Nothing Then
                ' Display SQL Commands
                sb.Append("UpdateCommand=")
                ' A missing command shows as [None], so the three sections always appear in the
                ' same order.
                If daSQL.UpdateCommand Is Nothing Then
                    sb.Append("[None]")
                Else
                    sb.Append(daSQL.UpdateCommand.CommandText)
                    sb.Append(ControlChars.CrLf)
                    sb.Append(DisplaySQLParameters(daSQL.UpdateCommand.Parameters))
                End If
                sb.Append(ControlChars.CrLf)

                sb.Append("DeleteCommand=")
                If daSQL.DeleteCommand Is Nothing Then
                    sb.Append("[None]")
                Else
                    sb.Append(daSQL.DeleteCommand.CommandText)
                    sb.Append(ControlChars.CrLf)
                    sb.Append(DisplaySQLParameters(daSQL.DeleteCommand.Parameters))
                End If
                sb.Append(ControlChars.CrLf)

                sb.Append("InsertCommand=")
                If daSQL.InsertCommand Is Nothing Then
                    sb.Append("[None]")
                Else
                    sb.Append(daSQL.InsertCommand.CommandText)
                    sb.Append(ControlChars.CrLf)
                    sb.Append(DisplaySQLParameters(daSQL.InsertCommand.Parameters))
                End If
                sb.Append(ControlChars.CrLf)

            ElseIf daOle IsNot Nothing Then
                ' Display Ole Commands
                sb.Append("UpdateCommand=")
                If daOle.UpdateCommand Is Nothing Then
                    sb.Append("[None]")
                Else
                    sb.Append(daOle.UpdateCommand.CommandText)
                    sb.Append(ControlChars.CrLf)
                    sb.Append(DisplayOleParameters(daOle.UpdateCommand.Parameters))
                End If
                sb.Append(ControlChars.CrLf)

                sb.Append("DeleteCommand=")
                If daOle.DeleteCommand Is Nothing Then
                    sb.Append("[None]")
                Else
                    sb.Append(daOle.DeleteCommand.CommandText)
                    sb.Append(ControlChars.CrLf)
                    sb.Append(DisplayOleParameters(daOle.DeleteCommand.Parameters))
                End If
                sb.Append(ControlChars.CrLf)

                sb.Append("InsertCommand=")
                If daOle.InsertCommand Is Nothing Then
                    sb.Append("[None]")
                Else
                    sb.Append(daOle.InsertCommand.CommandText)
                    sb.Append(ControlChars.CrLf)
                    sb.Append(DisplayOleParameters(daOle.InsertCommand.Parameters))
                End If
                sb.Append(ControlChars.CrLf)

            Else
                sb.Append("DisplayDataAdapter was not passed a DataAdapter to display. ")
            End If

            DisplayDataAdapter = sb.ToString
            sb = Nothing

        Catch Ex As System.Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calculate the Check Digit Mod 11 by starting with the lowest digit and
    ''' moving to the left, and the lowest weight.
    ''' </summary>
    ''' <param name="WithoutCheckDigit">Value prior to the possibility of a check digit.</param>
    ''' <returns>0 = Invalid. Otherwise Value with Check Digit.</returns>
    Private Function CheckDigitMod11(ByRef WithoutCheckDigit As Int32) As Int32
        ' Worked example: for 123 the digits are taken right to left as 3, 2, 1 with weights 2, 3,
        ' 4, so WeightSum = 6 + 6 + 4 = 16.
        Dim Value As Int32 = WithoutCheckDigit
        Dim Weight As Int32 = 2
        Dim WeightSum As Int32 = 0
        Dim digit As Int32

        ' Sum up the checkdigit "weights" using modulus 10 digits. 
        Do While Value <> 0
            ' Get lowest digit and move to next digit
            digit = (Value Mod 10)
            Value = Value \ 10
            ' Add digit * weight to sum.
            WeightSum += (digit * Weight)
            Weight += 1
            ' Check weight for overflow.
            If Weight > 9 Then
                ' Weights cycle from 2 to 9, so the ninth digit from the right gets weight 2
                ' again.
                Weight = 2
            End If
        Loop

        ' Calculate check digit
        digit = 11 - (WeightSum Mod 11)
        ' A remainder of 0 or 1 gives 11 or 10, which is not a single digit, so 0 is returned to
        ' mean invalid. An input of 0 always lands here because its WeightSum is 0. For 123 the
        ' sum is 16, 16 Mod 11 = 5, and the check digit is 11 - 5 = 6, giving 1236.
        If digit > 9 Then
            ' Invalid Check Digit
            CheckDigitMod11 = 0
        Else
            ' WithoutCheckDigit must be at most 214748364 for the times-ten result to fit in
            ' Int32.
            CheckDigitMod11 = (WithoutCheckDigit * 10) + digit
        End If
    End Function

    ''' <summary>
    ''' Add a CheckDigit and return the next value
    ''' </summary>
    ''' <param name="WithCheckDigit">The last number used, including its check digit.</param>
    ''' <returns>Return the actual number to use.</returns>
    Public Function CheckDigitMod11Next(ByRef WithCheckDigit As Int32) As Int32
        Dim Value As Int32
        ' Integer division drops the trailing check digit, so 1236 becomes 123.
        Dim withoutCheckDigit As Int32 = WithCheckDigit \ 10

        Do
            ' Incrementing before the first check means the number passed in is never returned
            ' again. For example, 123 becomes 124, whose weights give 8 + 6 + 4 = 18; 18 Mod 11 =
            ' 7, the check digit is 4, and the result is 1244. Starting from 0, the first result
            ' is 19.
            withoutCheckDigit += 1
            ' Base values whose check digit would be 10 or 11 come back as 0 and are skipped.
            Value = CheckDigitMod11(withoutCheckDigit)
        Loop Until Value > 0

        CheckDigitMod11Next = Value
    End Function
End Class
