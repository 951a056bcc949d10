' Stores named values in the MELRADEX_Control table, one row per ItemName, with separate date,
' float, currency and integer columns, and hands out numbers from it in blocks. Each public method
' holds ClassLock for its whole run. It reads the current value, then either inserts a new row or
' runs an UPDATE whose WHERE clause also requires the column to still hold the value just read. An
' update that changes no row means another writer got there first, so the loop rereads and tries
' again. Several reads and updates pass field-held command pairs to ExecutePreparedCmd, while the
' rest build commands through ExecuteCmd or FillDataTable.
Imports System.Data.SqlClient

Imports DorleTra
Imports MELRADEXMsgManager4
Imports System.Data.OleDb
Imports System.Transactions

Partial Public Class MELRADEXAdoNet
  Inherits Object
  Implements IDisposable


  ''' <summary>
  ''' Each statement constant with command fields is passed to ExecutePreparedCmd together with its
  ''' SqlCommand and OleDbCommand pair, so every call that runs this statement shares those same
  ''' fields.
  ''' </summary>
  Private Const m_SQLGetInt As String = "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
  Private m_CmdSQLGetInt As SqlCommand
  Private m_CmdOleGetInt As OleDbCommand
  Private Const m_SQLGetDate As String = "SELECT DateValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
  Private m_CmdSQLGetDate As SqlCommand
  Private m_CmdOleGetDate As OleDbCommand
  Private Const m_SQLGetDec As String = "SELECT CurrencyValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
  Private m_CmdSQLGetDec As SqlCommand
  Private m_CmdOleGetDec As OleDbCommand
  ''' <summary>
  ''' Has no command fields; the Double overload runs it through ExecuteCmd instead.
  ''' </summary>
  Private Const m_SQLGetFloat As String = "SELECT FloatValue FROM MELRADEX_Control WHERE ItemName = @ItemName"

  ''' <summary>
  ''' Every create path uses this statement and fills all nine parameters. The caller's value goes
  ''' in one column and defaults go in the rest: 0, 0.0, #1/1/1900# and empty strings.
  ''' </summary>
  Private Const m_SQLInsertCtl As String = "INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [ItemDescription], [ItemName], [LastAltered], [LastUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @ItemDescription, @ItemName, @LastAltered, @LastUser, @StringValue)"

  Private Const m_SQLIncrCtl As String = "UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, LastAltered = @LastAltered, LastUser = @LastUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue"
  Private m_CmdSQLIncrCtl As SqlCommand
  Private m_CmdOleIncrCtl As OleDbCommand
  ''' <summary>
  ''' Same guard on CurrencyValue. The Decimal ControlValueSet and ControlNumIncrementDec share this
  ''' statement and its cached commands.
  ''' </summary>
  Private Const m_SQLIncrDecCtl As String = "UPDATE MELRADEX_Control SET CurrencyValue = @CurrencyValue, LastAltered = @LastAltered, LastUser = @LastUser WHERE ItemName = @ItemName and CurrencyValue = @Original_CurrencyValue"
  Private m_CmdSQLIncrDecCtl As SqlCommand
  Private m_CmdOleIncrDecCtl As OleDbCommand

#Region "Control Value retrieval"


  ''' <summary>
  ''' Writes NewValue to DateValue, creating the row if needed. The OriginalValue default #2/1/1900#
  ''' means no check. Any other value makes the call return False without writing when the stored
  ''' date differs, and the stored date is copied back into OriginalValue.
  ''' </summary>
  Public Overloads Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Date, _
                                  Optional ByRef OriginalValue As Date = #2/1/1900#, _
                                  Optional ByVal NetUserId As String = "") As Boolean

    ' Stays False on the early Exit Function, so a mismatch reports False while Finally still pops
    ' the routine and releases the lock.
    ControlValueSet = False
    Dim ProcHdl As Integer

    Try
      ' ClassLock serializes callers in this process; the guarded UPDATE below covers writers
      ' outside it.
      ClassLock.WaitOne()

      ProcHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet", -2)
      Dim rows As Integer
      Dim Value As Object

      ' An empty NetUserId falls back to the logon id, which is written to LastUser.
      If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId

      ' rows starts at 0, and each pass rereads the value, so a lost race is retried against the
      ' fresh value. If OriginalValue was given, that reread value then differs and the call exits
      ' with False.
      While rows <> 1
        Value = Nothing
        ExecutePreparedCmd(m_SQLGetDate, m_CmdSQLGetDate, m_CmdOleGetDate, 60, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)

        ' The code treats Nothing as no row for ItemName and DBNull as an existing row whose
        ' DateValue is null.
        If Value Is Nothing Then
          rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600, _
                            New Object() {0D, NewValue, 0.0, 0, "", ItemName, Date.UtcNow, NetUserId, ""}, _
                            New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"}, _
                            Nothing, False)
          ' The insert's row count is overwritten, so creating the row always ends the loop.
          rows = 1
        Else
          ' A null date compares as #1/1/1900#, the same filler that inserts put into an unused
          ' DateValue.
          If IsDBNull(Value) Then Value = #1/1/1900#
          If OriginalValue <> #2/1/1900# AndAlso CDate(Value) <> OriginalValue Then
            OriginalValue = CDate(Value)
            Exit Function
          End If

          ' An equal value writes nothing and only logs, and the call still returns True.
          If CDate(Value) = NewValue Then
            cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
            rows = 1
          Else
            ' Also matches on the old date, so 0 rows means a concurrent change and another pass.
            rows = ExecuteCmd("UPDATE MELRADEX_Control SET DateValue = @DateValue, LastAltered = @LastAltered, LastUser = @LastUser WHERE ItemName = @ItemName and DateValue = @Original_DateValue", _
                              CommandType.Text, 600, _
                              New Object() {NewValue, Date.UtcNow, NetUserId, ItemName, CDate(Value)}, _
                              New String() {"@DateValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_DateValue"}, _
                              Nothing, False)
          End If
        End If

      End While
      ControlValueSet = True
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(ProcHdl)
      ClassLock.ReleaseMutex()
    End Try

  End Function

  ''' <summary>
  ''' Same flow as the Date overload but on FloatValue, with Double.MinValue as the no-check
  ''' sentinel and a null read as 0.0. Example: stored 2.5, OriginalValue 2.5, NewValue 3.0. If
  ''' another writer sets 4.0 between the read and the update, the update hits 0 rows. The next pass
  ''' reads 4.0, which differs from 2.5, so OriginalValue becomes 4.0 and the call returns False.
  ''' </summary>
  Public Overloads Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Double, _
                                  Optional ByRef OriginalValue As Double = Double.MinValue, _
                                  Optional ByVal NetUserId As String = "") As Boolean

    ControlValueSet = False
    Dim ProcHdl As Integer

    Try
      ClassLock.WaitOne()

      ProcHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet", -2)
      Dim rows As Integer
      Dim Value As Object


      If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId
      While rows <> 1
        Value = Nothing
        ' Read through ExecuteCmd with no cached command, unlike the Date and Decimal overloads.
        ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
        If Value Is Nothing Then
          rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600, _
                            New Object() {0D, #1/1/1900#, NewValue, 0I, "", ItemName, Date.UtcNow, NetUserId, ""}, _
                            New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"}, Nothing, False)
          rows = 1
        Else
          If IsDBNull(Value) Then Value = 0.0
          If OriginalValue <> Double.MinValue AndAlso CDbl(Value) <> OriginalValue Then
            OriginalValue = CDbl(Value)
            Exit Function
          End If

          ' Exact Double equality, so values that differ only in the last bit count as a change.
          If CDbl(Value) = NewValue Then
            cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
            rows = 1
          Else
            rows = ExecuteCmd("UPDATE MELRADEX_Control SET FloatValue = @FloatValue, LastAltered = @LastAltered, LastUser = @LastUser WHERE ItemName = @ItemName and FloatValue = @Original_FloatValue", _
                              CommandType.Text, 600, _
                              New Object() {NewValue, Date.UtcNow, NetUserId, ItemName, CDbl(Value)}, _
                              New String() {"@FloatValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_FloatValue"}, Nothing, False)
          End If
        End If

      End While
      ControlValueSet = True
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ClassLock.ReleaseMutex()
      cMELRADEX.MELRADEX_RoutinePop(ProcHdl)
    End Try

  End Function

  ''' <summary>
  ''' Same flow on CurrencyValue, with Decimal.MinValue as the sentinel and a null read as 0D; the
  ''' update uses the cached m_SQLIncrDecCtl commands.
  ''' </summary>
  Public Overloads Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Decimal, _
                                  Optional ByRef OriginalValue As Decimal = Decimal.MinValue, _
                                  Optional ByVal NetUserId As String = "") As Boolean

    ControlValueSet = False
    Dim ProcHdl As Integer

    Try
      ClassLock.WaitOne()

      ProcHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet", -2)
      Dim rows As Integer
      Dim Value As Object

      If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId
      While rows <> 1
        Value = Nothing
        ExecutePreparedCmd(m_SQLGetDec, m_CmdSQLGetDec, m_CmdOleGetDec, 60, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
        If Value Is Nothing Then
          rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600, _
                            New Object() {NewValue, #1/1/1900#, 0.0, 0I, "", ItemName, Date.UtcNow, NetUserId, ""}, _
                            New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"}, Nothing, False)
          rows = 1
        Else
          If IsDBNull(Value) Then Value = 0D
          If OriginalValue <> Decimal.MinValue AndAlso CDec(Value) <> OriginalValue Then
            OriginalValue = CDec(Value)
            Exit Function
          End If

          If CDec(Value) = NewValue Then
            cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
            rows = 1
          Else
            rows = ExecutePreparedCmd(m_SQLIncrDecCtl, _
                                      m_CmdSQLIncrDecCtl, _
                                      m_CmdOleIncrDecCtl, _
                                      60, _
                                      New Object() {NewValue, Date.UtcNow, NetUserId, ItemName, CDec(Value)}, _
                                      New String() {"@CurrencyValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_CurrencyValue"}, Nothing, False)

          End If
        End If

      End While
      ControlValueSet = True
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(ProcHdl)
      ClassLock.ReleaseMutex()
    End Try

  End Function
  ''' <summary>
  ''' Sets a control entry in the database, creating it if missing.
  ''' </summary>
  Public Overloads Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Int64, _
                                  Optional ByRef OriginalValue As Int64 = Int64.MinValue, _
                                  Optional ByVal NetUserId As String = "") As Boolean

    ' Stores the 64-bit value split across IntegerValue and CurrencyValue by
    ' MELRADEX_LongToIntegers and rebuilds it with MELRADEX_IntegersToLong, so both columns are
    ' read, compared and guarded together.
    ControlValueSet = False

    Dim CurrDataTable As New DataTable
    Dim ProcHdl As Integer

    Try
      ClassLock.WaitOne()
      ProcHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet", -2)
      Dim rows As Integer
      Dim Sql As String
      Dim IntVal, CurrencyVal As Integer

      If Len(NetUserId) = 0 Then NetUserId = cMELRADEX.MELRADEX_GetLogonId

      ' Split once up front; the same halves go into the insert or into every update attempt.
      MELRADEX_LongToIntegers(IntVal, CurrencyVal, NewValue)

      ' Loops while no row changed (rows < 1), rather than the <> 1 test used by the other
      ' overloads.
      While rows < 1
        ' FillDataTable gets no parameters here, so ItemName is embedded as a literal with its
        ' single quotes doubled. The whole row is fetched because both halves are needed.
        Sql = "SELECT * FROM MELRADEX_Control WHERE ItemName = '" & Replace(ItemName, "'", "''") & "'"
        FillDataTable(Sql, Nothing, CommandType.Text, 600, Nothing, Nothing, False, CurrDataTable, 0, Nothing, Nothing, False)

        With CurrDataTable
          If .Rows.Count = 0 Then
            rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600, New Object() {CurrencyVal, #1/1/1900#, 0.0, IntVal, "", ItemName, Date.UtcNow, NetUserId, ""}, New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"}, Nothing, False)
            rows = 1
          Else
            ' The two columns are rebuilt into one long, so the OriginalValue check and the
            ' no-change test compare combined values.
            Dim Value As Long = MELRADEX_IntegersToLong(.Rows(0)("IntegerValue"), .Rows(0)("CurrencyValue"))

            If OriginalValue <> Int64.MinValue AndAlso Value <> OriginalValue Then
              OriginalValue = Value
              Exit Function
            End If

            If Value = NewValue Then
              cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
              rows = 1
            Else
              ' The WHERE requires both stored halves to be unchanged, so a change to either by
              ' another writer gives 0 rows and a reread.
              rows = ExecuteCmd("UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, CurrencyValue = @CurrencyValue, LastAltered = @LastAltered, LastUser = @LastUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue and CurrencyValue = @Original_CurrencyValue", CommandType.Text, 600, New Object() {IntVal, CDec(CurrencyVal), Date.UtcNow, NetUserId, ItemName, CInt(.Rows(0)("IntegerValue")), CDec(.Rows(0)("CurrencyValue"))}, New String() {"@IntegerValue", "@CurrencyValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_IntegerValue", "@Original_CurrencyValue"}, Nothing, False)
            End If
          End If
        End With
      End While
      ControlValueSet = True
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' Disposed in Finally, so the table is released on both the normal and the error path.
      If Not CurrDataTable Is Nothing Then
        CurrDataTable.Dispose()
        CurrDataTable = Nothing
      End If
      cMELRADEX.MELRADEX_RoutinePop(ProcHdl)
      ClassLock.ReleaseMutex()
    End Try

  End Function
#End Region

  ''' <summary>
  ''' Retrieves the next avail number from MELRADEX_Control, and increments the MELRADEX_Control value
  ''' </summary>
  Public Function ControlNumIncrement(ByVal ItemName As String, _
                                       Optional ByVal Increment As Integer = 1, _
                                       Optional ByVal Mod11 As Boolean = False, _
                                       Optional ByRef NextNum As Integer = 0I, _
                                       Optional ByRef EndOfRange As Integer = 0I) As Integer
    ' Hands out numbers from a block reserved in IntegerValue, which holds the last number of the
    ' latest block. NextNum and EndOfRange carry the caller's current block. When both are nonzero
    ' and the next number stays below EndOfRange, it is returned without touching the database.
    ' Otherwise a new block of Increment numbers is reserved, and NextNum and EndOfRange are set
    ' to its start and end.
    Dim rtv As Integer
    Dim rows As Integer
    Dim ProcHdl As Integer


    rtv = 0

    Try
      ClassLock.WaitOne()

      ProcHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlNumIncrement", -2)

      ' Example with Increment 10 and stored 100: the database path returns 101 with EndOfRange
      ' 110. Later calls with NextNum 101 to 108 return 102 to 109 locally. The call that computes
      ' 110 goes to the database and reserves 111 to 120.
      If NextNum <> 0 AndAlso EndOfRange <> 0 Then
        If Mod11 Then
          ' With Mod11 the next number comes from CheckDigitMod11Next instead of adding 1.
          rtv = CheckDigitMod11Next(NextNum)
        Else
          rtv = NextNum + 1
        End If

        If rtv < EndOfRange Then
          ' The label is inside the Try, so Finally still sets NextNum, logs, pops and releases
          ' ClassLock.
          GoTo SkipToReturn
        End If
      End If

      Dim Value As Object

      While rows <> 1
        Value = Nothing
        ExecutePreparedCmd(m_SQLGetInt, m_CmdSQLGetInt, m_CmdOleGetInt, 60, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
        If Value Is Nothing Then
          ' On first use of ItemName the block starts at 1, or at its Mod11 successor, and the new
          ' row holds the block end.
          rtv = 1

          If Mod11 Then
            rtv = CheckDigitMod11Next(rtv)
          End If

          EndOfRange = rtv + Increment - 1

          ' The clamp keeps EndOfRange at or above rtv when Increment is 0 or negative.
          If EndOfRange < rtv Then EndOfRange = rtv
          rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600, New Object() {0D, #1/1/1900#, 0.0, EndOfRange, "", ItemName, Date.UtcNow, MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetLogonId, ""}, New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"}, Nothing, False)
          rows = 1
        Else
          If IsDBNull(Value) Then Value = 0I
          ' CDec makes the subtraction Decimal, so a negative Increment cannot overflow Integer
          ' here. Near the limit the count restarts after 1, while Value keeps the number read
          ' for the guarded update, as in the Decimal version.
          Dim Last As Integer = CInt(Value)
          If Last >= Integer.MaxValue - CDec(Increment) Then Last = 1

          If Mod11 Then
            rtv = CheckDigitMod11Next(Last)
          Else
            rtv = Last + 1
          End If
          ' The stored value becomes the block end, so the next reservation starts after it.
          EndOfRange = rtv + Increment - 1

          If EndOfRange < rtv Then EndOfRange = rtv
          ' Guarded on CInt(Value), the number actually read rather than Last, so after a wrap the
          ' check still uses the real stored number.
          rows = ExecutePreparedCmd(m_SQLIncrCtl, _
                                  m_CmdSQLIncrCtl, _
                                  m_CmdOleIncrCtl, _
                                  60, _
                                  New Object() {CInt(EndOfRange), Date.UtcNow, MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetLogonId, ItemName, CInt(Value)}, _
                                  New String() {"@IntegerValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_IntegerValue"}, Nothing, False)
        End If

      End While
SkipToReturn:
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' Runs on every exit, so NextNum returns the number handed out. On an exception it carries
      ' whatever rtv held, which is 0 if nothing was computed.
      NextNum = rtv
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning NextNum=" & NextNum & ", EndOfRange=" & EndOfRange, True, True)

      cMELRADEX.MELRADEX_RoutinePop(ProcHdl)
      ClassLock.ReleaseMutex()
    End Try

    Return rtv

  End Function

  ''' <summary>
  ''' Retrieves the next avail Decimal number from MELRADEX_Control, and increments the MELRADEX_Control value
  ''' </summary>
  ''' 
  Public Function ControlNumIncrementDec(ByVal ItemName As String, _
                                          Optional ByVal Increment As Decimal = 1D) As Decimal

    ' Decimal counterpart kept in CurrencyValue, with no caller-side block: each call reserves
    ' Increment numbers and returns the first. Example: stored 500 with Increment 5 returns 501
    ' and stores 505. A missing row returns 1 and stores 5 (1 + 5 - 1).
    Dim rtv As Decimal
    Dim rows As Integer
    Dim ProcHdl As Integer

    rtv = 0D
    Try
      ClassLock.WaitOne()

      ProcHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlNumIncrementDec", -2)
      Dim Value As Object

      While rows <> 1
        Value = Nothing
        ExecutePreparedCmd(m_SQLGetDec, m_CmdSQLGetDec, m_CmdOleGetDec, 60, New Object() {ItemName}, New String() {"@ItemName"}, Value, True)
        If Value Is Nothing Then
          rtv = 1D

          rows = ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600, New Object() {rtv + Increment - 1D, #1/1/1900#, 0.0, 0I, "", ItemName, Date.UtcNow, MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetLogonId, ""}, New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@ItemDescription", "@ItemName", "@LastAltered", "@LastUser", "@StringValue"}, Nothing, False)
          rows = 1
        Else
          If IsDBNull(Value) Then Value = 0D
          rtv = CDec(Value) + 1D
          ' Once rtv reaches 99999999999999 minus Increment, numbering restarts at 1, so the
          ' stored block end stays below that limit.
          If rtv >= 99999999999999D - Increment Then rtv = 1D

          ' Guarded on the value read, CDec(Value); 0 rows loops back to reread.
          rows = ExecutePreparedCmd(m_SQLIncrDecCtl, _
                                    m_CmdSQLIncrDecCtl, _
                                    m_CmdOleIncrDecCtl, _
                                    60, _
                                    New Object() {rtv + Increment - 1D, Date.UtcNow, MELRADEXMsgManager4.cMELRADEX.MELRADEX_GetLogonId, ItemName, CDec(Value)}, _
                                    New String() {"@CurrencyValue", "@LastAltered", "@LastUser", "@ItemName", "@Original_CurrencyValue"}, Nothing, False)

        End If
      End While
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      Throw
    Finally
      ' Logs the returned start even when an exception is being rethrown.
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" & rtv, True, True)

      cMELRADEX.MELRADEX_RoutinePop(ProcHdl)
      ClassLock.ReleaseMutex()
    End Try

    Return rtv

  End Function

End Class
