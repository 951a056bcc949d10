Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Transactions


Partial Public Class MELRADEXAdoNet
  Implements IDisposable
#Region "Private and Public Variables"
  Private Const ModuleName As String = "MELRADEXAdoNet"
  ' Any properties read only after object creation should be kept in these variables.
  '  The main MELRADEXAdoNet class may keep its value in a different variable, depending upon
  '  its processiong, but should copy it into these variables.
  Public DBOpenCount As Integer
  Public DBOpenFails As Integer
  ' Retains the ConnectionString used to open the current connection
  ' Transaction Scope processing is needed to prevent MS Distributed Transaction from kicking in
  '  when 2 connections are open at the same time.
  ' Keep track of the ThreadId used to open the connection

  ' Keep track of the statement cache in use
#End Region


#Region "Database Connection Routines"
  ''' <summary>
  ''' Opens the SQL Server or Jet connection, whichever m_SQLServer selects, and returns 0 on
  ''' success or an error number on failure. When RaiseError is False, failures come back as that
  ''' number instead of being thrown.
  ''' </summary>
  Function OpenDatabase(Optional ByVal ConnectionString As String = "", Optional ByRef DBOpened As Boolean = False, Optional ByVal RaiseError As Boolean = True) As Integer
    Dim saveorigcontextid As Integer
    Try
      '---------------------------------------------------------------------------------------------
      ClassLock.WaitOne()
      saveorigcontextid = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenDatabase", -2)
      '---------------------------------------------------------------------------------------------
      DBOpened = False
      ' An empty argument falls back to the last stored connection string; if that is also empty,
      ' error 1010 is returned without touching any connection.
      If Len(ConnectionString) = 0 Then
        ConnectionString = m_DBConnString
        If Len(ConnectionString) = 0 Then
          cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEX_Msg(2933), True)
          OpenDatabase = cMELRADEX.MELRADEXErr_Number : GoTo AllDone
        End If
      End If
      '---------------------------------------------------------------------------------------------
      If m_SQLServer Then
        ' We tried using SqlConnection.Create and ChangeDatabase, but ChangeDatabase throws an
        '  exeception for DBs not on same Server, and Create does not allow an existing
        '  database to be opened. Therefore, we are now just implementing it as a simple
        '  Open/Close 
        Dim DbOpenTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
        Dim RetryOpen As Boolean
        Do
          Try
            RetryOpen = False
            ' Accesses to the SqlServer can receive a transient failures. 
            '  SqlServer suggests an Exponential Backoff strategy
            'http://msdn.microsoft.com/en-us/library/dd197560(v=VS.100).aspx

            If Me.SQLDBConnection Is Nothing Then
              Me.SQLDBConnection = New SqlConnection()

            Else
              ' An already open connection returns 0 without setting DBOpened, bumping DBOpenCount
              ' or recording the thread.
              If Me.SQLDBConnection.State = ConnectionState.Open Then ' ConnectionState.Open = 1
                OpenDatabase = 0
                cMELRADEX.cMELRADEXLog.InsertMsg("SQLDBConnection already open.", True)
                GoTo AllDone
              End If
            End If
            ' If we ever run into situations where the SqlServer is temporarily unavailable,
            '   the following will increase to thee timeout from the default of 15 seconds
            '   to 120. Note, however, that the timer is not paused during Backoff pauses,
            '   so we will eventually run out of time during a busy situation.
            If Not ConnectionString.ToLower.Contains("connecttimeout") AndAlso
            Not ConnectionString.ToLower.Contains("connect timeout") AndAlso
            Not ConnectionString.ToLower.Contains("connection timeout") Then
              ' On a retry pass the string already holds the appended timeout key, so it is not
              ' added twice.
              If Not ConnectionString.EndsWith(";") Then ConnectionString &= ";"
              ConnectionString &= "Connection Timeout=120;"
            End If
            Me.SQLDBConnection.ConnectionString = ConnectionString
            ' Only the password or pwd value, up to the next semicolon, is masked before the
            ' string is logged.
            cMELRADEX.cMELRADEXLog.InsertMsg("Connecting to ADO.Net database. Connection String=" & Regex.Replace(ConnectionString, "((?:password|pwd)\s*=)[^;]*", "$1*****", RegexOptions.IgnoreCase), True)
            Me.SQLDBConnection.Open()

            Dim SqlVerParts As String()
            ' Only the major version is kept, e.g. "10.50.1600" gives 10. An empty or non-numeric
            ' first part falls back to 8.
            SqlVerParts = Split(Me.SQLDBConnection.ServerVersion, ".")
            If SqlVerParts.Length > 0 AndAlso IsNumeric(SqlVerParts(0)) Then
              m_SqlVersionNum = Integer.Parse(SqlVerParts(0))
            Else
              m_SqlVersionNum = 8
            End If

            ' Nothing in this method sets m_UseTransactionScope back to False once it is True.
            If IsSqlServer2005 Then m_UseTransactionScope = True
            Exit Do
          Catch ex As SqlException

            ' 4060 = "Cannot open database "xxx" requested by the login. The login failed."
            ' 18456 = "Login failed for user 'MicrosoftAccount\xxx@xxx.com'  Sql State 28000"             
            ' We've had a problem with MicrosoftAccount logins occasionlay failing to open a database.
            '    possibly this is Sql Server's way of saying that the database does not exist and
            '    is not online.
            Dim ErrorDetailMessage As String = ""
            Dim ErrorNumber As Integer = 0
            Dim ExceptionMessage As String = DisplayDataException(ex, ErrorDetailMessage, ErrorNumber)

            Dim ContinueRetry As Boolean = False
            Dim TimerMessage As String = "Database open failure. "
            ' These two login failures are retried only at the listed severity classes; the same
            ' numbers at other classes fail at once.
            If (ErrorNumber = 18456 AndAlso ex.Class = 14) OrElse
               (ErrorNumber = 4060 AndAlso ex.Class = 11) Then
              TimerMessage &= "Database may not exist or your credentials may be invalid. "
              If cMELRADEX.MELRADEX_TimerValue() < 300000 Then ContinueRetry = True
            End If
            ' The wrapper is thrown instead of the SqlException, so the failure lands in the
            ' MELRADEXException handler below, not the SqlException one.
            Dim NewException As New DorleTra.MELRADEXException(cMELRADEX, ex, 0, TimerMessage, DorleTra.MELRADEXCommon.EventSeverity.Event_Exception, DorleTra.MELRADEXCommon.EventCategory.DBError, ExceptionMessage)

            ' 20,21,22 are death exceptions that can be caused by this thread's data transfer overloading the connection buffer. 
            '     Retry until 5 minute timer runsout. Otherwise throw the exception.
            If (ex.Class >= 20 AndAlso cMELRADEX.MELRADEX_TimerValue() < 300000) OrElse ContinueRetry Then
              ' A retry needs both the caller's timer check and this four minute wall clock
              ' window. The failed SqlConnection is kept and reused, since its state is not Open.
              If DateTime.UtcNow < DbOpenTimeout Then
                cMELRADEX.MELRADEX_SleepRandom(1000, 3000)
                RetryOpen = True
              Else
                Throw NewException
              End If
            Else
              Throw NewException
            End If
          End Try
        Loop While RetryOpen
      Else
        ' If we are running as a service, we found that the OleDB conected stopped working.
        '   In testing with the immediate windows, we found that an error stating something
        '   about the DBControl not being avaiable was cleared by closing and reopening the
        '   the tookie connection. Also, sometimes other errors were returned after
        '   OleDBConnection.Open. These have included -2,147,217,900 - Syntax error, bad
        '   function name, etc. and -2,147,467,259 Unspecified Error (multiple possitble problems).
        '   These have been observed when the user as to the JetDriver that the first statement
        '   after a connection.open is not an expression. Specifically, the First statement 
        '   should not be "?1*2" but should be "? now()".
        '   Also, it should be OK to read from NewColumnsIn and NewValuesIn, but should not try 
        '   to write to NewColumnsOut and NewValuesOut during the Initialization process because
        '   the Jet Engine Can't find the table in the SQL Database.
        '   Finally, cCommandTimeout can be increased to allow for connections to be done while
        '    running the special Schema Update program.
        Dim DbOpenTimeout As DateTime = DateTime.UtcNow.AddSeconds(60)
        '-------------------------------------------------------------------
        AllowSQLPrepares = False
        Dim RetryOpen As Boolean
        Do
          Try
            RetryOpen = False
            ' Each Jet retry starts from a new OleDbConnection, because the failure handlers
            ' dispose of it and set it to Nothing.
            If OleDBConnection Is Nothing Then
              OleDBConnection = New OleDbConnection()
            Else
              If OleDBConnection.State = ConnectionState.Open Then ' ConnectionState.Open = 1
                OpenDatabase = 0
                cMELRADEX.cMELRADEXLog.InsertMsg("OleDBConnection already open.", True)
                GoTo AllDone
              End If
            End If
            OleDBConnection.ConnectionString = ConnectionString
            cMELRADEX.cMELRADEXLog.InsertMsg("Connecting to ADO.Net database. Connection String=" & Regex.Replace(ConnectionString, "((?:password|pwd)\s*=)[^;]*", "$1*****", RegexOptions.IgnoreCase), True)
            OleDBConnection.Open()

            ' A version number of 0 marks a Jet connection; the SQL Server path always sets a
            ' positive major version.
            m_SqlVersionNum = 0
            Exit Do
          Catch ex As OleDbException
            ' 3045 "Couldn't use 'X'; file is already in use."
            ' 3049 "This database is in exclusive use by user 'X'."
            ' 3073 "Cannot read the definition for table 'X'. Generating an unexpected system error."
            ' 3734 "You tried to open 'X' more than one time."
            '  "Unspecified error" Is often a failure caused by the Tablelock being denied during a TRANS BEGIN.
            Dim ErrorDetailMessage As String = ""
            Dim ErrorNumber As Integer = 0
            Dim ExceptionMessage As String = DisplayDataException(ex, ErrorDetailMessage, ErrorNumber)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEX_AssertErrAttach(ex, "", ExceptionMessage)

            ' This match is on the message text, not an error code, so it depends on the
            ' provider's wording.
            If ExceptionMessage.Contains("Unspecified error") Then
              If DateTime.UtcNow < DbOpenTimeout Then
                ' The connection is discarded rather than reopened, so the next pass builds a
                ' fresh one.
                OleDBConnection.Dispose()
                OleDBConnection = Nothing
                cMELRADEX.MELRADEX_SleepRandom(1000, 3000)
                '  Retry the open command below.
                RetryOpen = True
              Else
                Throw
              End If
            ElseIf ErrorDetailMessage = "3043" OrElse ErrorDetailMessage = "3045" OrElse ErrorDetailMessage = "3049" OrElse
               ErrorDetailMessage = "3073" OrElse ErrorDetailMessage = "3239" OrElse ErrorDetailMessage = "3734" Then
              ' Retry until the DbOpenTimeout expires. Then give up.
              If DateTime.UtcNow < DbOpenTimeout Then
                OleDBConnection.Dispose()
                OleDBConnection = Nothing
                cMELRADEX.MELRADEX_SleepRandom(1000, 3000)
                '  Retry the open command below
                RetryOpen = True
              Else
                Throw
              End If
            Else
              ' Other Jet errors, and retryable ones past the 60 second window, rethrow the
              ' original OleDbException to the handler below.
              Throw
            End If
          End Try
        Loop While RetryOpen
      End If

      ' Reached only after a successful open; the thread that opened the connection is recorded
      ' here.
      DBOpened = True
      OpenDatabase = 0
      DBOpenCount += 1
      m_ConnectionThreadId = Threading.Thread.CurrentThread.ManagedThreadId
      m_ConnectionThreadName = Threading.Thread.CurrentThread.Name

    Catch ex As TransactionManagerCommunicationException
      ' This handler must stay ahead of the general Exception handler. It rethrows the recorded
      ' last exception, not ex.
      cMELRADEX.MELRADEX_ErrAttach(1010, "Probably a DB Open/Close within a transaction. ", True, , , , DorleTra.MELRADEXCommon.EventSeverity.Event_Fatal, , ex)
      DBOpenFails += 1
      If Me.SQLDBConnection IsNot Nothing Then
        Me.SQLDBConnection.Dispose()
        Me.SQLDBConnection = Nothing
      End If
      If Me.OleDBConnection IsNot Nothing Then
        Me.OleDBConnection.Dispose()
        Me.OleDBConnection = Nothing
      End If
      OpenDatabase = cMELRADEX.MELRADEXErr_Number
      If RaiseError Then Throw cMELRADEX.MELRADEXErr_LastException
      GoTo AllDone
    Catch ex As DorleTra.MELRADEXException
      DBOpenFails += 1
      ' Dispose of the connections so that the next call to close
      '  won't try to close this connection.
      If Me.SQLDBConnection IsNot Nothing Then
        Me.SQLDBConnection.Dispose()
        Me.SQLDBConnection = Nothing
      End If
      If Me.OleDBConnection IsNot Nothing Then
        Me.OleDBConnection.Dispose()
        Me.OleDBConnection = Nothing
      End If
      ' The error number comes from the wrapper, not from MELRADEXErr_Number as in the other
      ' handlers.
      OpenDatabase = ex.ErrNumber
      cMELRADEX.MELRADEX_LogEvent(ex.Message, EventLogEntryType.Warning)
      If RaiseError Then
        Throw
      End If
      GoTo AllDone
    Catch ex As SqlException
      ' Failed to connect to 'SQL-A' is not a good description.  We need to know what server.
      Dim ErrorMessage As New System.Text.StringBuilder(512)
      ErrorMessage.Append(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex))
      ErrorMessage.Append(vbNewLine)
      Dim ErrorDetailMessage As String = ""
      Dim ErrorNumber As Integer = 0
      Dim ExceptionMessage As String = DisplayDataException(ex, ErrorDetailMessage, ErrorNumber)
      MELRADEX_AssertErrAttach(ex, ErrorMessage.ToString, ExceptionMessage)
      DBOpenFails += 1
      ' Dispose of the connections so that the next call to close
      '  won't try to close this connection.
      If Me.SQLDBConnection IsNot Nothing Then
        Me.SQLDBConnection.Dispose()
        Me.SQLDBConnection = Nothing
      End If
      If Me.OleDBConnection IsNot Nothing Then
        Me.OleDBConnection.Dispose()
        Me.OleDBConnection = Nothing
      End If
      OpenDatabase = cMELRADEX.MELRADEXErr_Number
      cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(4129) & cMELRADEX.MELRADEXErr_Description, EventLogEntryType.Warning)
      If RaiseError Then
        Throw
      End If
      GoTo AllDone
    Catch ex As OleDbException
      ' Failed to connect to 'SQL-A' is not a good description.  We need to know what server.
      Dim ErrorMessage As New System.Text.StringBuilder(512)
      ErrorMessage.Append(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex))
      ErrorMessage.Append(vbNewLine)
      Dim ErrorDetailMessage As String = ""
      Dim ErrorNumber As Integer = 0
      Dim ExceptionMessage As String = DisplayDataException(ex, ErrorDetailMessage, ErrorNumber)
      MELRADEX_AssertErrAttach(ex, ErrorMessage.ToString, ExceptionMessage)
      DBOpenFails += 1
      ' Dispose of the connections so that the next call to close
      '  won't try to close this connection.
      If Me.SQLDBConnection IsNot Nothing Then
        Me.SQLDBConnection.Dispose()
        Me.SQLDBConnection = Nothing
      End If
      If Me.OleDBConnection IsNot Nothing Then
        Me.OleDBConnection.Dispose()
        Me.OleDBConnection = Nothing
      End If
      OpenDatabase = cMELRADEX.MELRADEXErr_Number
      cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(4129) & cMELRADEX.MELRADEXErr_Description, EventLogEntryType.Warning)
      If RaiseError Then
        Throw
      End If
      GoTo AllDone
    Catch ex As Exception
      ' All handlers dispose of both connections, so the next open always builds new objects.
      cMELRADEX.MELRADEX_ErrAttach(1010, "", True, , , , , , ex)
      DBOpenFails += 1
      ' Dispose of the connections so that the next call to close
      '  won't try to close this connection.
      If Me.SQLDBConnection IsNot Nothing Then
        Me.SQLDBConnection.Dispose()
        Me.SQLDBConnection = Nothing
      End If
      If Me.OleDBConnection IsNot Nothing Then
        Me.OleDBConnection.Dispose()
        Me.OleDBConnection = Nothing
      End If
      OpenDatabase = cMELRADEX.MELRADEXErr_Number
      If RaiseError Then Throw
      GoTo AllDone
    Finally
      ' The routine stack is popped before the mutex is released, so both stay balanced even when
      ' a handler rethrows.
      Call cMELRADEX.MELRADEX_RoutinePop(saveorigcontextid)
      ClassLock.ReleaseMutex()
    End Try

AllDone:
  End Function


  ' Returns a string just like SQL, but with field names and constants wrapped in the
  '   proper delimeters, etc for the current provider.
  ' "xxx<1>xxx" becomes "xxx" & Params(0) & "xxx" (with single quotes doubled unless ForStoredProcedure)
  ' The correct delimeters are read from the database by the SqlFactory.
  '   
  ' Commands for DDL Statements (Data Definition)
  '  CREATE DATABASE dbName                    {Have to use SQLDMO to create a database}
  '  CREATE DATABASE dbName ONLINE             {Have to use SQLDMO to create a database}
  '  CREATE TABLE dbName.dbo.tbName (...)      {Jet ignores dbo} 
  '  CREATE INDEX idxName [With PrimaryKey] ON tblName (<[-]field>[,...])  {The minus sign = DESC}
  '  ALTER TABLE tblName ADD COLUMN FldName Type(size), ...
  '  ALTER TABLE tblName ADD CONSTRAINT cName FOREIGN KEY fieldname REFERENCES tblName;
  '  ALTER TABLE tblName DROP (Constraint | Column) xxxxx
  '  ALTER TABLE tblName ALTER COLUMN FldName Type(size)
  '  DROP INDEX idxName
  '  DROP TABLE tblName
  ' Commands for DML statements (Data Manipulation Language):
  '  INSERT INTO TabName ({field[,field...]}) VALUES('xxx',Value,...)        
  '  DELETE FROM tblName WHERE (<wherelist>)
  '  SELECT <fields|*> FROM <joinedtables> WHERE (<wherelist>) ORDER BY <fields>
  '  UPDATE tblName SET fieldname=<x> [,fieldName=x...] WHERE (<wherelist>)
  Function FormatSQLCommands(ByVal SQL As String, Optional ByVal Params() As String = Nothing, Optional ByVal ForStoredProcedure As Boolean = False, Optional ByVal ObjParams() As Object = Nothing) As String
    ' Dialect tokens are replaced before the parameters, so parameter text such as "<True>" is
    ' inserted as is. For example, "Name = <N>'<1>'" with Params {"O'Brien"} on SQL Server gives
    ' "Name = N'O''Brien'".
    Dim I As Integer
    Dim ReturnSQL As String
    Dim ParamNo As Integer

    ReturnSQL = SQL
    If m_SQLServer Then
      ' These commands force specific escape characters to be replaced. They are inserted into
      '  the SQL template by the SqlFactory component based upon what the template calls for
      '  and what the version of SQL happens to be. This routine merely replaces the command
      '  with what SQL Server currently wants to see.
      ReturnSQL = Replace(ReturnSQL, "<LEFTJOIN>", "*")
      ReturnSQL = Replace(ReturnSQL, "<DATEQUOTE>", "'")
      ReturnSQL = Replace(ReturnSQL, "<&>", "+")
      ' There is a problem with the Sql-Server grammar and most of the databases.
      ' If you are trying to delete data from a table, the delete statement should 
      '  look like 'Delete * from where x'. However, in Sql Server, the WHERE field
      '  is called a filter and the asterisk is supposed to be a table name. 
      ReturnSQL = Replace(ReturnSQL, "<DELETE *>", "DELETE")
      ReturnSQL = Replace(ReturnSQL, "<.*>", "")
      ReturnSQL = Replace(ReturnSQL, "<True>", "1")

      If ForStoredProcedure Then
        ReturnSQL = Replace(ReturnSQL, "<N>", "")
      Else
        ' The N prefix marks a Unicode literal on SQL Server; it is dropped for stored procedures
        ' and for Jet.
        ReturnSQL = Replace(ReturnSQL, "<N>", "N")
      End If

      ' Meanwhile, Microsoft decided to do something else for OleDB.
    Else
      ReturnSQL = Replace(ReturnSQL, "<DATEQUOTE>", "#")
      ReturnSQL = Replace(ReturnSQL, "<&>", "&")
      ReturnSQL = Replace(ReturnSQL, "<DELETE *>", "DELETE *")
      ReturnSQL = Replace(ReturnSQL, "<.*>", ".*")
      ReturnSQL = Replace(ReturnSQL, "<True>", "True")
      ReturnSQL = Replace(ReturnSQL, "<N>", "")
    End If

    Dim strParam As String
    ' Params wins over ObjParams; when both are given, ObjParams is ignored.
    If Not IsNothing(Params) Then
      For I = 0 To UBound(Params)
        strParam = Params(I)
        ParamNo = ParamNo + 1
        If ForStoredProcedure Then
          ' For stored procedures the quotes or # signs around a placeholder are removed and the
          ' value goes in raw, with no quote doubling.
          ReturnSQL = Replace(ReturnSQL, "'<" & CStr(ParamNo) & ">'", strParam)
          ReturnSQL = Replace(ReturnSQL, "#<" & CStr(ParamNo) & ">#", strParam)
        Else
          ' Quotes are doubled so the value stays a single literal inside '<n>'.
          strParam = Replace(strParam, "'", "''")
        End If
        ' Placeholders are 1-based: Params(0) fills <1>. "<1>" does not match inside "<10>",
        ' because the closing bracket must follow the digit.
        ReturnSQL = Replace(ReturnSQL, "<" & CStr(ParamNo) & ">", strParam)
      Next I
    ElseIf Not IsNothing(ObjParams) Then
      For I = 0 To UBound(ObjParams)
        strParam = cMELRADEX.MELRADEX_StringFromObj(ObjParams(I))
        ParamNo = ParamNo + 1
        If ForStoredProcedure Then
          ReturnSQL = Replace(ReturnSQL, "'<" & CStr(ParamNo) & ">'", strParam)
          ReturnSQL = Replace(ReturnSQL, "#<" & CStr(ParamNo) & ">#", strParam)
        Else
          strParam = Replace(strParam, "'", "''")
        End If
        ReturnSQL = Replace(ReturnSQL, "<" & CStr(ParamNo) & ">", strParam)
      Next I
    End If
  
    FormatSQLCommands = ReturnSQL
  End Function

  ''' <summary>
  ''' Turns Jet-style wildcards into SQL ones whatever the provider, e.g. "Sm?th*" becomes "Sm_th%".
  ''' </summary>
  Function SqlLike(ByVal InputStr As String) As String
    Dim ReturnSql As String
    InputStr = Replace(InputStr, "*", "%")
    ReturnSql = Replace(InputStr, "?", "_")
    SqlLike = ReturnSql
  End Function


  Function SqlRemoveLikeCharacters(ByVal InputStr As String) As String
    Dim I As Integer
    Dim strChar As String
    Dim ReturnStr As New System.Text.StringBuilder(256)
    ' Wraps only "[", "_" and "%" in brackets so LIKE matches them as literals, e.g. "5%_a"
    ' becomes "5[%][_]a". An empty input returns "".
    For I = 1 To Len(InputStr)
      strChar = Mid(InputStr, I, 1)
      If strChar = "[" OrElse strChar = "_" OrElse strChar = "%" Then
        ReturnStr.Append("[" & Mid(InputStr, I, 1) & "]")
      Else
        ReturnStr.Append(Mid(InputStr, I, 1))
      End If
    Next
    SqlRemoveLikeCharacters = ReturnStr.ToString
  End Function


  ' Convert dates to a string expression understandeable by what ever database
  '   is in use - Jet or SqlServer (and eventually Oracle, etc.
  '   ForParam means we are formatting this data for a parameterized query.
  Function SQLDateTime(ByVal OrigDateAndTime As Date, Optional ByVal ForParam As Boolean = False) As String
    Dim strDateTime As String

    OrigDateAndTime = MELRADEX_UseDBDateZero(OrigDateAndTime)

    ' The pattern always gives year-month-day with a 24 hour clock to the whole second; fractions
    ' of a second are dropped.
    strDateTime = String.Format("{0:yyyy}-{0:MM}-{0:dd} {0:HH}:{0:mm}:{0:ss}", OrigDateAndTime)
    If IsJet Then
      SQLDateTime = "#" & strDateTime & "#"
    Else
      If ForParam Then
        ' The ODBC timestamp escape is used for parameterized text; otherwise style 120 makes
        ' Convert read the yyyy-mm-dd hh:mi:ss form no matter the server's language.
        SQLDateTime = "{ts'" & strDateTime & "'}"
      Else
        SQLDateTime = "Convert(DateTime,'" & strDateTime & "',120)"
      End If
    End If

  End Function


  ' Dates before 12/30/1899 are moved to start at 1/1/1900, keeping the time elapsed since 1/1/0001.
  ' Dates from 12/30/1899 up to 1/1/1900 are moved to start at 1/1/1900, keeping the time elapsed since 12/30/1899.
  ' All other dates are returned unchanged.
  Private Function MELRADEX_UseDBDateZero(ByVal DateVal As Date) As Date
    ' For example, Date.MinValue plus 10 hours becomes 1/1/1900 10:00, and 12/31/1899 06:00, which
    ' is 1 day 6 hours after 12/30/1899, becomes 1/2/1900 06:00.
    If DateVal < New Date(599264352000000000) Then          ' < 12/30/1899 12:00:00.0000 AM
      Return New Date(599266080000000000).AddTicks(DateVal.Subtract(Date.MinValue).Ticks) ' 1/1/1900 12:00:00.0000 AM + elapsed time since 1/1/0001
    ElseIf DateVal < New Date(599266080000000000) Then      ' < 1/1/1900 12:00:00.0000 AM
      Return New Date(599266080000000000).AddTicks(DateVal.Subtract(New Date(599264352000000000)).Ticks) ' 1/1/1900 12:00:00.0000 AM + elapsed time since 12/30/1899 12:00:00.0000 AM
    Else
      Return DateVal
    End If
  End Function


  Private Function MELRADEX_UseDBDateZero(ByVal DateObj As Object) As Date
    ' DBNull maps to the 1/1/1900 floor itself. Any other value must convert to DateTime or CType
    ' throws.
    If IsDBNull(DateObj) Then
      Return New Date(599266080000000000) ' 1/1/1900 12:00:00.0000 AM
    Else
      Return MELRADEX_UseDBDateZero(CType(DateObj, DateTime))
    End If
  End Function
#End Region


#Region "Database Statement Cache Routines"
  Public Sub StmtCacheAdd(ByVal SQL As String)
    Dim StartingContextId As Integer
    Try
      ' StmtCacheFlush takes the same mutex again on this thread. A Mutex allows that, and each
      ' WaitOne is matched by its own ReleaseMutex.
      ClassLock.WaitOne()
      StartingContextId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StmtCacheAdd", -2)

      ' A separator is added only when the statement lacks one. An empty SQL adds a lone ";".
      m_StmtCache.Append(SQL) : If Right(SQL, 1) <> ";" Then m_StmtCache.Append(";")
      ' For Sql Server, flush once the cache grows past 16000 characters. We don't want to
      '   prepare a statement that will exceed the cache at the avaible user connection level.
      ' If connection is to OleDb, each statement is flushed immediately.
      If m_StmtCache.Length > 16000 OrElse Not m_SQLServer Then
        ' On Jet every call flushes at once, so the cache never holds more than one statement
        ' there.
        StmtCacheFlush()
      End If

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StartingContextId)
      ClassLock.ReleaseMutex()
    End Try
  End Sub


  Public Sub StmtCacheFlush()
    Dim StartingContextId As Integer
    Try
      ClassLock.WaitOne()
      StartingContextId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StmtCacheFlush", -2)

      If m_StmtCache.Length > 0 Then
        Dim SqlBatch As String = m_StmtCache.ToString
        ' The buffer is emptied before execution, so a failing batch is dropped, not retried on
        ' the next flush.
        m_StmtCache.Remove(0, m_StmtCache.Length)
        Dim ReturnValue As Object = Nothing
        ExecuteCmd(SqlBatch, CommandType.Text, 600, Nothing, Nothing, ReturnValue, False)
      End If

    Catch ex As Exception
      ' Clears anything still queued after a failure, so all statements queued before the error
      ' are lost.
      m_StmtCache.Remove(0, m_StmtCache.Length)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(StartingContextId)
      ClassLock.ReleaseMutex()
    End Try
  End Sub
#End Region


#Region "Establish Databases and how to connect to them"
  '---------------------------------------------------------------------------------------------
  ' Remember how to connect to the various databases (both Jet and SqlServer if both are used)
  '---------------------------------------------------------------------------------------------
  Public Sub SaveConnectionInfo(Optional ByVal JetPath As String = "", Optional ByVal SQLServerName As String = "", Optional ByVal SQLDBName As String = "")
    ' Empty arguments make the last overload read the settings from the XML file.
    SaveConnectionInfo("", "", JetPath, SQLServerName, SQLDBName)
  End Sub

  Public Sub SaveConnectionInfo(ByVal SqlCePath As String, Optional ByVal JetPath As String = "", Optional ByVal SQLServerName As String = "", Optional ByVal SQLDBName As String = "")
    SaveConnectionInfo(SqlCePath, "", JetPath, SQLServerName, SQLDBName)
  End Sub

  Public Sub SaveConnectionInfo(ByVal SqlCePath As String, ByVal SQLFailoverPartner As String, Optional ByVal JetPath As String = "", Optional ByVal SQLServerName As String = "", Optional ByVal SQLDBName As String = "")
    Try
      ClassLock.WaitOne()
      ' The file is read only when all four paths and names are empty; SQLFailoverPartner does not
      ' count.
      If Len(JetPath) = 0 AndAlso Len(SqlCePath) = 0 AndAlso Len(SQLServerName) = 0 AndAlso Len(SQLDBName) = 0 Then
        Dim DBInfoPath As String
        DBInfoPath = DBInfoFolder & DBInfoFileName
        If Not IO.File.Exists(DBInfoPath) Then
          ' The MELRADEXAdoNet.xml fallback in the same folder is tried only when the configured
          ' name is not SPIADONET.XML, in any case. With no file found, the values stay empty.
          If DBInfoFileName.ToUpperInvariant <> "SPIADONET.XML" Then
            DBInfoPath = DBInfoFolder & "MELRADEXAdoNet.xml"
            If Not IO.File.Exists(DBInfoPath) Then DBInfoPath = ""
          Else
            DBInfoPath = ""
          End If
        End If
        If Len(DBInfoPath) > 0 Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SaveConnectionInfo loading DB values from {0}", DBInfoPath), True)
          ' In the case where trans processing is ON and Runnning Jet, Jet Trans Processing is
          '   set so that the trans database is cleared when the program is restarted. Therefore,
          '   we should never have a situation where we are reading database info from a .XML file
          '   while we already have a transaction in process.
          Dim DBInfo As New DataTable(ModuleName)
          ' The columns are declared before ReadXml so the six fields load as strings into a table
          ' named ModuleName.
          With DBInfo
            .Columns.Add("JetPath", GetType(String))
            .Columns.Add("SQLServerName", GetType(String))
            .Columns.Add("SQLDBName", GetType(String))
            .Columns.Add("Register1", GetType(String))
            .Columns.Add("Register2", GetType(String))
            .Columns.Add("SQLFailoverPartner", GetType(String))
            .ReadXml(DBInfoPath)
            .AcceptChanges()
            ' Only the first row is used. An empty file leaves the arguments as passed and
            ' Register1 and Register2 unchanged.
            If .Rows.Count > 0 Then
              JetPath = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("JetPath"))
              SQLServerName = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("SQLServerName"))
              SQLDBName = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("SQLDBName"))
              Me.Register1 = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("Register1"))
              Me.Register2 = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("Register2"))
              SQLFailoverPartner = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("SQLFailoverPartner"))
            End If
          End With
          DBInfo.Dispose()
        End If
      End If
      ' Concatenating "" turns Nothing into an empty string, so the comparisons below match a
      ' stored empty value.
      JetPath = JetPath & ""
      SQLServerName = SQLServerName & ""
      SQLDBName = SQLDBName & ""
      SQLFailoverPartner = SQLFailoverPartner & ""
      If JetPath <> m_JetPath OrElse SQLServerName <> m_SQLServerName OrElse SQLDBName <> m_SQLDBName OrElse
         SQLFailoverPartner <> _SQLFailoverPartner Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SaveConnectionInfo Set JetPath={0}, SQLServerName={1}, SQLDBName={2}, SQLFailoverPartner={3}",
                                             JetPath, SQLServerName, SQLDBName, SQLFailoverPartner), True)
        End If
        m_JetPath = JetPath & ""
        m_SQLServerName = SQLServerName & ""
        m_SQLDBName = SQLDBName & ""
        _SQLFailoverPartner = SQLFailoverPartner
      End If
      ' The connection string is rebuilt even when nothing changed.
      Call BuildConnectionString()
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      ClassLock.ReleaseMutex()
    End Try
  End Sub

#End Region


End Class
