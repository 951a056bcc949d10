Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports DorleTra
Imports DorleTra.MELRADEXCommon.EventSeverity
Imports DorleTra.MELRADEXCommon.EventCategory
Imports MELRADEXMsgManager4


#Region "SPIAdoNet"
''' <summary>SPI AdoNet (SQL Server or MS Access) Class. This class handles AdoNet SQL Server and Access connections for SPI. This class implements several methods for accessing and working with the database.
''' <para>Usually one instance of SPIDB is created for each thread that requires database access. The reason for this is that a database cursor should not be shared between threads.</para>
''' </summary>
Partial Public Class MELRADEXAdoNet
    Implements IDisposable
    Private Const RetryLimit As Integer = 300
    '=========================================================================================================================================================
    '   Class Globals
    '=========================================================================================================================================================
    Private m_TransStartTime As DateTime ' when m_TransNestIndex is incremented to 1, this records the time, when m_TransNestIndex is decremented to zero, this is cleared
    ''' <summary>
    ''' One Mutex is shared by all db classes. Every public method here waits on it and releases it
    ''' in Finally. A Mutex is re-entrant for the thread that owns it, and it must be released on
    ''' that same thread.
    ''' </summary>
    Public Property ClassLock As System.Threading.Mutex ' this is assigned during SPI start and passed to all dB classes so all dB access can be done single threaded
    '=========================================================================================================================================================
    '   Class Global SQLCommand's
    '=========================================================================================================================================================
#Region "MELRADEX_Control"
    Const m_SQLGetString As String = "SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Dim m_CmdSQLGetString As SqlClient.SqlCommand
    Dim m_CmdOleGetString As OleDb.OleDbCommand
    Const m_SQLUpdateCtl As String = "UPDATE MELRADEX_Control SET CurrencyValue = @CurrencyValue, DateValue = @DateValue, FloatValue = @FloatValue, IntegerValue = @IntegerValue, ItemDescription = @ItemDescription, LastAltered = @LastAltered, LastUser = @LastUser, StringValue = @StringValue WHERE (ItemName = @ItemName)"
    Dim m_CmdSQLUpdateCtl As SqlClient.SqlCommand
    Dim m_CmdOleUpdateCtl As OleDb.OleDbCommand
#End Region
    Private m_DBInfoFolder As String ' Defaults to cMELRADEX.SharedDataFolderForProductVersion
    Public Property SQLFailoverPartner As String
        Get
            Return _SQLFailoverPartner
        End Get
        Set(value As String)
            ' VB's string <> treats Nothing and "" as equal, so changing between them does not
            ' rebuild the connection string. Any other change rebuilds it at once.
            If value <> _SQLFailoverPartner Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SPIAdoNet Set SQLFailoverPartner={0}", value))

                _SQLFailoverPartner = value  ' when changed - build the connectionstring
                BuildConnectionString()
            End If

        End Set
    End Property
    ' DBInfoFolder is where MELRADEXAdoNet.xml will be read from (or copied to during DBInfo setup screen). This defaults to the cMELRADEX.SharedDataFolderForProductVersion. The caller can set with their own path (normally the same). This must be called before creating an instance of MELRADEXAdoNet.
    Public Property DBInfoFolder As String
        Get
            ' Len(Nothing) is 0 in VB, so an unset folder falls back to the shared data folder on
            ' first read and keeps that value.
            If Len(m_DBInfoFolder) = 0 Then m_DBInfoFolder = cMELRADEX.SharedDataFolderForProductVersion
            Return m_DBInfoFolder
        End Get
        Set(value As String)
            ' always keep a backslash at the end
            m_DBInfoFolder = cMELRADEX.MELRADEX_BackslashAtEnd(value)
        End Set
    End Property
    Public Property DBInfoFileName As String
        Get
            Return m_DBInfoFileName
        End Get
        Set(value As String)
            Dim iLen As Integer = Len(value)
            If iLen > 0 Then
                m_DBInfoFileName = value
            Else
                ' Both Nothing and "" give "MELRADEXAdoNet.xml". Until the setter runs, the getter
                ' returns Nothing.
                m_DBInfoFileName = ModuleName & ".xml"
            End If
        End Set
    End Property
    ' CanTruncate flag is used to option the truncate button in DBInfo screen. This only applies to SQL Server.
    Public Property CanTruncate As Boolean
        Get
            ' Setting True has no effect unless the connection is SQL Server.
            Return m_AllowTruncate AndAlso IsSqlServer
        End Get
        Set(value As Boolean)
            m_AllowTruncate = value
        End Set
    End Property
    '=========================================================================================================================================================
    'FUNCTION:       SPIAdoNet.ControlValueGet
    'DESCRIPTION:    Read a control record by name and return a Text/Integer/Currency/Date/Float value from it
    ' NOTES:    Returns just the value or default value if the record is not found.
    '=========================================================================================================================================================
#Region "ControlValueGet"
    ''' <summary>
    ''' Reads StringValue. Both a missing row and a null column return DefaultValue.
    ''' </summary>
    Public Overloads Function ControlValueGet(ItemName As String,
                                      DefaultValue As String) As String
        Dim iStk As Integer
        Try
            ' WaitOne has no timeout, so a call blocks for as long as another thread holds the
            ' lock.
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet")
            Dim objValue As Object = Nothing
            Me.ExecutePreparedCmd(m_SQLGetString, m_CmdSQLGetString, m_CmdOleGetString, 60,
                                  New Object() {ItemName}, New String() {"@ItemName"}, objValue, True)
            Dim result As String
            If objValue Is Nothing OrElse IsDBNull(objValue) Then
                result = DefaultValue
            Else
                result = cMELRADEX.MELRADEX_StringFromObj(objValue)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & result)
            Return result
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ' The release is in Finally so that an exception or an early Return False cannot leave
            ' the shared lock held.
            ClassLock.ReleasemUtex()
        End Try
    End Function
    ''' <summary>
    ''' Reads IntegerValue. Both a missing row and a null column return DefaultValue.
    ''' </summary>
    Public Overloads Function ControlValueGet(ItemName As String,
                                      DefaultValue As Integer) As Integer
        Dim iStk As Integer

        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet")
            Dim objValue As Object = Nothing
            Me.ExecutePreparedCmd(m_SQLGetInt, m_CmdSQLGetInt, m_CmdOleGetInt, 60,
                                  New Object() {ItemName}, New String() {"@ItemName"}, objValue, True)
            Dim result As Integer
            If objValue Is Nothing OrElse IsDBNull(objValue) Then
                result = DefaultValue
            Else
                ' Implicit conversion from the column value; it throws if the stored number does
                ' not fit in an Integer.
                result = objValue
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & result)
            Return result
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function
    ''' <summary>
    ''' Reads the same IntegerValue column as the Integer overload; there is no separate yes/no
    ''' column.
    ''' </summary>
    Public Overloads Function ControlValueGet(ItemName As String,
                                      DefaultValue As Boolean) As Boolean
        Dim iStk As Integer

        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet")
            Dim objValue As Object = Nothing
            Me.ExecutePreparedCmd(m_SQLGetInt, m_CmdSQLGetInt, m_CmdOleGetInt, 60,
                                  New Object() {ItemName}, New String() {"@ItemName"}, objValue, True)

            Dim result As Boolean
            If objValue Is Nothing OrElse IsDBNull(objValue) Then
                result = DefaultValue
            Else
                ' Yes/no values live in IntegerValue, and any nonzero number reads as True, e.g. a
                ' stored 2 returns True.
                result = CBool(objValue)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & result)
            Return result
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function
    ''' <summary>
    ''' Reads DateValue. Both a missing row and a null column return DefaultValue.
    ''' </summary>
    Public Overloads Function ControlValueGet(ItemName As String,
                                      DefaultValue As DateTime) As DateTime
        Dim iStk As Integer
        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet")
            Dim objValue As Object = Nothing
            Me.ExecutePreparedCmd(m_SQLGetDate, m_CmdSQLGetDate, m_CmdOleGetDate, 60,
                                  New Object() {ItemName}, New String() {"@ItemName"}, objValue, True)
            Dim result As DateTime
            If objValue Is Nothing OrElse IsDBNull(objValue) Then
                result = DefaultValue
            Else
                result = objValue
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & result)
            Return result
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function
    ''' <summary>
    ''' Reads FloatValue. Both a missing row and a null column return DefaultValue.
    ''' </summary>
    Public Overloads Function ControlValueGet(ItemName As String,
                                      DefaultValue As Double) As Double
        Dim iStk As Integer

        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet")
            Dim objValue As Object = Nothing
            ' There is no cached command for FloatValue, so this read goes through ExecuteCmd with
            ' the SQL text each time instead of a prepared command.
            Me.ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, objValue, True)


            Dim result As Double
            If objValue Is Nothing OrElse IsDBNull(objValue) Then
                result = DefaultValue
            Else
                result = objValue
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & result)
            Return result
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function
    ''' <summary>
    ''' Reads CurrencyValue. Both a missing row and a null column return DefaultValue.
    ''' </summary>
    Public Overloads Function ControlValueGet(ItemName As String,
                                      DefaultValue As Decimal) As Decimal
        Dim iStk As Integer

        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet")
            Dim objValue As Object = Nothing
            Me.ExecutePreparedCmd(m_SQLGetDec, m_CmdSQLGetDec, m_CmdOleGetDec, 60,
                                  New Object() {ItemName}, New String() {"@ItemName"}, objValue, True)

            Dim result As Decimal
            If objValue Is Nothing OrElse IsDBNull(objValue) Then
                result = DefaultValue
            Else
                result = objValue
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & result)
            Return result
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function
    '      ControlValueGet    Public version that returns multi fields from the db in one read, including a LastAltered Date. Caller can then use that in a later (Set) call to ensure that the value hasn't changed during his processing.
    Public Overloads Function ControlValueGet(ItemName As String,
                                      DefaultValue As Long,
                               Optional ByRef LastAltered As DateTime = #1/1/1900#) As Long
        Dim iStk As Integer
        ' Fill a table with current LastAltered value
        Dim dtDest As New DataTable
        Dim SQL As String
        ' make SQL
        SQL = "SELECT CurrencyValue, IntegerValue, LastAltered FROM MELRADEX_Control WHERE ItemName=@ItemName"
        ' The SQL is built before the Try so the Catch can log it.
        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet")
            FillDataTable(SQL, Nothing, CommandType.Text, 600, {ItemName}, {"@ItemName"},
                           False, dtDest, 0, Nothing, Nothing, False)
            With dtDest
                Dim Result As Long
                If .Rows.Count > 0 Then
                    ' The Long is built from both IntegerValue and CurrencyValue of the same row.
                    ' Both come from this single read, so they cannot come from different writes.
                    Result = MELRADEX_IntegersToLong(.Rows(0).Item("IntegerValue"), .Rows(0).Item("CurrencyValue"))
                    LastAltered = .Rows(0).Item("LastAltered")
                Else
                    ' return default value and 1/1/1900 for datetime
                    Result = DefaultValue
                    ' 1/1/1900 in LastAltered means the row was not found, and DefaultValue was
                    ' returned.
                    LastAltered = #1/1/1900#
                End If
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & Result)
                Return Result
            End With
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "SQL=" & SQL, True, False, -1, False, MELRADEXCommon.EventSeverity.Event_Exception, MELRADEXCommon.EventCategory.None, ex)
            Throw
        Finally
            ' The DataTable is only scratch space for this read, so it is disposed on every path.
            If dtDest IsNot Nothing Then
                dtDest.Dispose()
                dtDest = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function
#End Region
    '=========================================================================================================================================================
    'SUB:            SPIAdoNet.ControlValueSet(
    'DESCRIPTION:    Set the value in the db. If the caller passes the original value, the value is only changed if the db still holds that original value.
    '                Looked up by MELRADEX_Control record name "key" to find value.
    '                Setting Value OVERLOADED subs --> Alpha, Integer, Boolean
    '=========================================================================================================================================================
#Region "ControlValueSet"

    ''' <summary>
    ''' Writes StringValue, inserting the row if the name is not there. It returns False only when
    ''' OriginalValue is given and no longer matches the stored value.
    ''' </summary>
    Public Overloads Function ControlValueSet(ItemName As String,
                          NewValue As String,
                          Optional ByRef OriginalValue As String = "",
                         Optional NetUserId As String = "") As Boolean

        Dim iStk As Integer
        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet")

            If Len(NetUserId) = 0 Then
                NetUserId = cMELRADEX.MELRADEX_GetLogonId
            End If
            ' Nothing is stored as an empty string rather than passed as a null parameter.
            If NewValue Is Nothing Then NewValue = ""
            ' StringValue is capped at 255 characters. A 300-character value is logged and cut to
            ' its first 255 characters before it is written.
            If Len(NewValue) > 255 Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("String is too long ({0} bytes) and is being truncated to {1} bytes. ", Len(NewValue), 255), True, True)
                NewValue = Left(NewValue, 255)
            End If

TryAgain:
            ' First attempt to Update existing rows
            Dim objValue As Object = Nothing
            Me.ExecutePreparedCmd(m_SQLGetString, m_CmdSQLGetString, m_CmdOleGetString, 60, {ItemName}, {"@ItemName"}, objValue, True)
            Dim Rows As Integer
            ' Nothing means no row was found, so a row is inserted. DBNull means the row exists
            ' but the column is null, and that case is handled below.
            If objValue Is Nothing Then
                ' insert anyway
                Rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                  New Object() {0D, #1/1/1900#, 0.0, 0, "", ItemName, Date.UtcNow, NetUserId, NewValue},
                                  New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"},
                                  Nothing, False)
                ' The row count from the insert is ignored and forced to 1. The insert path
                ' therefore returns True unless ExecuteCmd throws.
                Rows = 1
            Else
                ' Convert DbNull to empty string
                If DBNull.Value.Equals(objValue) Then objValue = ""
                ' Before updating the existing row - check the original value if the caller specified it
                If Len(OriginalValue) > 0 AndAlso cMELRADEX.MELRADEX_StringFromObj(objValue) <> OriginalValue Then
                    ' something changed - don't do the update - and return the actual value
                    OriginalValue = cMELRADEX.MELRADEX_StringFromObj(objValue)
                    Return False
                End If
                ' The WHERE also needs StringValue to equal the value just read. If another writer
                ' changed it between the read and this update, 0 rows are affected and the loop
                ' reads again.
                Rows = ExecuteCmd("UPDATE MELRADEX_Control SET StringValue = @StringValue, LastAltered = @LastAltered, LastUser = @LastUser WHERE ItemName = @ItemName and StringValue = @Original_StringValue", CommandType.Text, 600,
                                  New Object() {NewValue, Date.UtcNow, NetUserId, ItemName, cMELRADEX.MELRADEX_StringFromObj(objValue)},
                                  New String() {"@StringValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_StringValue"},
                                  Nothing, False)

            End If
            ' Since we're using unique keys this should only update 1 row
            If Rows = 1 Then
                Return True
            Else
                ' There is no retry count here. The loop repeats until a write affects exactly one
                ' row, or the OriginalValue check returns False, or a call throws.
                GoTo TryAgain
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function

    ''' <summary>
    ''' Writes IntegerValue, inserting the row if the name is not there. It returns False only when
    ''' OriginalValue is given and no longer matches the stored value.
    ''' </summary>
    Public Overloads Function ControlValueSet(ItemName As String,
                          NewValue As Integer,
                          Optional ByRef OriginalValue As Integer = Integer.MinValue,
                          Optional NetUserId As String = "") As Boolean
        Dim iStk As Integer
        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet")

            If Len(NetUserId) = 0 Then
                NetUserId = cMELRADEX.MELRADEX_GetLogonId
            End If

TryAgain:
            ' First attempt to Update existing rows
            Dim objValue As Object = Nothing
            ' Re-read on each pass, so a retry compares against the latest stored value.
            Me.ExecutePreparedCmd(m_SQLGetInt, m_CmdSQLGetInt, m_CmdOleGetInt, 60, {ItemName}, {"@ItemName"}, objValue, True)
            Dim Rows As Integer
            If objValue Is Nothing Then
                ' insert anyway
                Rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                  New Object() {0D, #1/1/1900#, 0.0, NewValue, "", ItemName, Date.UtcNow, NetUserId, ""},
                                  New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"},
                                  Nothing, False)
                ' Insert result forced to 1, as in the string overload.
                Rows = 1
            Else
                ' Convert DbNull to 0
                If DBNull.Value.Equals(objValue) Then objValue = 0
                ' Before updating the existing row - check the original value if the caller specified it
                If OriginalValue <> Integer.MinValue AndAlso CInt(objValue) <> OriginalValue Then
                    ' something changed - don't do the update - and return the actual value
                    OriginalValue = CInt(objValue)
                    Return False
                End If
                ' Test whether value isn't changing
                If CInt(objValue) = NewValue Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue)
                    Rows = 1
                Else
                    Rows = ExecutePreparedCmd(m_SQLIncrCtl, m_CmdSQLIncrCtl, m_CmdOleIncrCtl, 60,
                                              {NewValue, Date.UtcNow, NetUserId, ItemName, CInt(objValue)},
                                              {"@IntegerValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_IntegerValue"},
                                              Nothing, False)
                End If
            End If
            ' Since we're using unique keys this should only update 1 row
            If Rows = 1 Then
                Return True
            Else
                ' Same unbounded re-read loop as the string overload: any row count other than 1
                ' goes back to the read.
                GoTo TryAgain
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function

    ' boolean overload
    Public Overloads Function ControlValueSet(ItemName As String,
      NewValue As Boolean,
      Optional ByRef OriginalValue As Boolean = False,
      Optional NetUserId As String = "",
      Optional TestOrigValue As Boolean = False) As Boolean
        Dim iStk As Integer
        Try
            ClassLock.WaitOne()
            iStk = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet")

            If Len(NetUserId) = 0 Then
                NetUserId = cMELRADEX.MELRADEX_GetLogonId
            End If

TryAgain:
            ' First attempt to Update existing rows
            Dim objValue As Object = Nothing
            ' Reads the same IntegerValue column that the Integer overload writes.
            Me.ExecutePreparedCmd(m_SQLGetInt, m_CmdSQLGetInt, m_CmdOleGetInt, 60, {ItemName}, {"@ItemName"}, objValue, True)
            Dim Rows As Integer
            If objValue Is Nothing Then
                ' insert anyway
                Rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                     New Object() {0D, #1/1/1900#, 0.0, Math.Abs(CInt(NewValue)), "", ItemName, Date.UtcNow, NetUserId, ""},
                     New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"},
                     Nothing, False)
                ' Insert result forced to 1, as in the string overload.
                Rows = 1
            Else
                ' Convert DbNull to False
                If DBNull.Value.Equals(objValue) Then objValue = False
                ' Before updating the existing row - check the original value if the caller specified it
                If TestOrigValue AndAlso CBool(objValue) <> OriginalValue Then
                    ' something changed - don't do the update - and return the actual value
                    OriginalValue = CBool(objValue)
                    Return False
                End If
                ' Test whether value isn't changing
                If CBool(objValue) = NewValue Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue)
                    Rows = 1
                Else
                    ' CInt(True) is -1 in VB, so Math.Abs stores True as 1 and False as 0. The
                    ' original value is passed back as CInt(objValue) so that the WHERE matches
                    ' the stored number exactly, e.g. a stored 5 is sent as 5, not as 1.
                    Rows = ExecutePreparedCmd(m_SQLIncrCtl, m_CmdSQLIncrCtl, m_CmdOleIncrCtl, 60,
                                            {Math.Abs(CInt(NewValue)), Date.UtcNow, NetUserId, ItemName, CInt(objValue)},
                                            {"@IntegerValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_IntegerValue"},
                                            Nothing, False)

                End If
            End If
            ' Since we're using unique keys this should only update 1 row
            If Rows = 1 Then
                Return True
            Else
                ' Same unbounded re-read loop as the other overloads.
                GoTo TryAgain
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStk)
            ClassLock.ReleasemUtex()
        End Try
    End Function

#End Region

End Class
#End Region
