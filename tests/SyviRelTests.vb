Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading.Tasks
Imports SyviRel
Imports Xunit

''' <summary>SyviRel's jobs through MELRADEXAdoNet, against the SQL Server stand-in on a free loopback port.</summary>
Public Class SyviRelTests
  ''' <summary>
  ''' A new folder name for each run, GUID without dashes, so repeated runs never share the server's
  ''' files or the info folder used below.
  ''' </summary>
  Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "SyviRelTests" & Guid.NewGuid().ToString("N"))
  ''' <summary>
  ''' The server keeps its files under Folder and listens on Port; "host,port" is the form SqlClient
  ''' takes for an explicit TCP port.
  ''' </summary>
  Private Shared ReadOnly Server As New SqlServerStandIn.SqlServerStandIn(Folder)
  Private Shared ReadOnly ServerName As String = "127.0.0.1," & Server.Port
  Private Shared ReadOnly ConnString As String = "Server=" & ServerName & ";Initial Catalog=SyviRel;User ID=sa;Password=sa"

  ''' <summary>
  ''' Mono's net.tcp channels leave an ambient transaction on the thread that opens them: a WCF test run earlier on
  ''' this thread must not enlist these connections in it.
  ''' </summary>
  Public Sub New()
    Transactions.Transaction.Current = Nothing
  End Sub

  Shared Sub New()
    Transactions.Transaction.Current = Nothing
    ' Runs once for the class: loads the control-table script from the output folder, then makes
    ' Items, which RunsSql and DataAdapterSyncsATable share, keeping apart by Id (10 and 11
    ' against 1 and 2) so their primary keys never collide.
    Using Db As MELRADEXAdoNet = Open()
      Db.ExecuteCmd(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "MELRADEX_Control.sql")))
      Db.ExecuteCmd("CREATE TABLE Items (Id int NOT NULL PRIMARY KEY, Name nvarchar(50) NULL)")
    End Using
  End Sub

  ''' <summary>
  ''' Each call gives a new instance; Extra is appended to the base string as is, so it must begin
  ''' with ";".
  ''' </summary>
  Private Shared Function Open(Optional Extra As String = "") As MELRADEXAdoNet
    Return New MELRADEXAdoNet(TestCommon.Instance) With {.DBConnString = ConnString & Extra}
  End Function

  ''' <summary>A register as DalvaTix's Symmetric.TranslateFrom reads it: Base64 of IV and AES-CBC text.</summary>
  Private Shared Function Register(Value As String, n As Integer) As String
    ' Aes.Create makes a random 16-byte IV, which is put in front of the cipher text so the reader
    ' can split it off; the key is the SHA-256 of the text joined with n, so Register1 and
    ' Register2 are encrypted with different keys.
    Using Alg As Security.Cryptography.Aes = Security.Cryptography.Aes.Create(), Sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
      Alg.Key = Sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes("MELRADEX" & n))
      Dim Plain As Byte() = System.Text.Encoding.UTF8.GetBytes(Value)
      Return Convert.ToBase64String(Alg.IV.Concat(Alg.CreateEncryptor().TransformFinalBlock(Plain, 0, Plain.Length)).ToArray())
    End Using
  End Function

  <Fact>
  Public Sub ConnectionInfoFileConnects()
    Dim InfoFolder As String = Path.Combine(Folder, "info") & Path.DirectorySeparatorChar
    Using Writer As New MELRADEXAdoNet(TestCommon.Instance)
      ' Writer gets no connection string, only the two registers and the server and database
      ' names; Reader below gets only the folder, so its OpenDatabase succeeds only if
      ' WriteConnectionInfo stored everything needed to connect.
      Writer.Register1 = Register("sa", 1) : Writer.Register2 = Register("sa", 2)
      Writer.SaveConnectionInfo("", ServerName, "SyviRel")
      Writer.WriteConnectionInfo(InfoFolder)
    End Using
    Using Reader As New MELRADEXAdoNet(TestCommon.Instance)
      Reader.DBInfoFolder = InfoFolder
      Reader.SaveConnectionInfo()
      Assert.Equal(0, Reader.OpenDatabase())
      Assert.Equal("SyviRel", Reader.DatabaseName)
    End Using
  End Sub

  <Fact>
  Public Sub OpensAndClosesKeepingTheCallersTimeout()
    ' SqlClient's default timeout is 15 s, so reading 7 back shows the caller's setting survived
    ' into the connection the class opens.
    Using Db As MELRADEXAdoNet = Open(";Connect Timeout=7")
      Dim Opened As Boolean
      Assert.Equal(0, Db.OpenDatabase("", Opened))
      Assert.True(Opened AndAlso Db.IsSqlServer)
      Assert.Equal(7, Db.SQLDBConnection.ConnectionTimeout)
      Db.CloseDB()
      Assert.Equal(ConnectionState.Closed, Db.SQLDBConnection.State)
    End Using
  End Sub

  <Fact>
  Public Sub RunsSql()
    Using Db As MELRADEXAdoNet = Open()
      ' Empty commas skip optional arguments; values and parameter names are parallel arrays, and
      ' 1 is the count of rows inserted.
      Assert.Equal(1, Db.ExecuteCmd("INSERT INTO Items (Id, Name) VALUES (@Id, @Name)", , , {10, "ten"}, {"@Id", "@Name"}))
      Dim Name As Object = Nothing
      ' With a result variable and True at the end, the first selected value comes back in Name.
      Db.ExecutePreparedCmd("SELECT Name FROM Items WHERE Id = @Id", , , , {10}, {"@Id"}, Name, True)
      Assert.Equal("ten", Name)
      Dim Rows As DataTable = Nothing
      Db.FillDataTable("SELECT Id, Name FROM Items WHERE Id = @Id", Rows, , , {10}, {"@Id"})
      Assert.Equal("ten", Rows.Rows(0)("Name"))
      ' A value of Nothing goes to the database as NULL and is read back as DBNull, not Nothing.
      Assert.Equal(1, Db.ExecuteCmd("INSERT INTO Items (Id, Name) VALUES (@Id, @Name)", , , {11, Nothing}, {"@Id", "@Name"}))
      Db.ExecutePreparedCmd("SELECT Name FROM Items WHERE Id = @Id", , , , {11}, {"@Id"}, Name, True)
      Assert.IsType(Of DBNull)(Name)
      Dim Key As Object = Nothing
      ' 9000000000000000001 is far above Int32's range, so equality shows the Long parameter
      ' round-trips without truncation.
      Db.ExecutePreparedCmd("SELECT @Key", , , , {9000000000000000001L}, {"@Key"}, Key, True)
      Assert.Equal(9000000000000000001L, CLng(Key))
    End Using
  End Sub

  <Fact>
  Public Sub ControlValuesKeepEachType()
    Using Db As MELRADEXAdoNet = Open()
      Dim Day As Date = #1/2/2020 3:04:05 AM#
      ' And, not AndAlso, so every set runs even if one returns False; EachType.Int is set twice,
      ' so the get below must see 43, not 42.
      Assert.True(Db.ControlValueSet("EachType.Text", "abc") And Db.ControlValueSet("EachType.Int", 42) And Db.ControlValueSet("EachType.Flag", True) And
                  Db.ControlValueSet("EachType.Date", Day) And Db.ControlValueSet("EachType.Float", 1.5) And Db.ControlValueSet("EachType.Money", 12.25D) And
                  Db.ControlValueSet("EachType.Long", 8589934591L) And Db.ControlValueSet("EachType.Int", 43))
      Assert.Equal("abc", Db.ControlValueGet("EachType.Text", ""))
      Assert.Equal(43, Db.ControlValueGet("EachType.Int", 0))
      Assert.True(Db.ControlValueGet("EachType.Flag", False))
      Assert.Equal(Day, Db.ControlValueGet("EachType.Date", Date.MinValue))
      Assert.Equal(1.5, Db.ControlValueGet("EachType.Float", 0.0))
      Assert.Equal(12.25D, Db.ControlValueGet("EachType.Money", 0D))
      Assert.Equal(8589934591L, Db.ControlValueGet("EachType.Long", 0L))
      Assert.Equal(7, Db.ControlValueGet("EachType.Missing", 7))
      Dim Original As Integer = 1
      ' Passed with 1 while 43 is stored, the set returns False, leaves the value, and fills
      ' Original with the stored 43.
      Assert.False(Db.ControlValueSet("EachType.Int", 44, Original))
      Assert.Equal(43, Original)
    End Using
  End Sub

  <Fact>
  Public Sub ControlValueSetRecordsTheGivenUser()
    Using Db As MELRADEXAdoNet = Open()
      ' The fourth argument is recorded as LastUser, and the second set must replace it.
      Db.ControlValueSet("NetUser", 1, , "someone")
      Db.ControlValueSet("NetUser", 2, , "other")
      Dim User As Object = Nothing
      Db.ExecuteCmd("SELECT LastUser FROM MELRADEX_Control WHERE ItemName = @ItemName", , , {"NetUser"}, {"@ItemName"}, User, True)
      Assert.Equal("other", User)
    End Using
  End Sub

  <Fact>
  Public Sub SequenceNumbersComeInBlocks()
    Using Db As MELRADEXAdoNet = Open()
      Dim NextNum, EndOfRange As Integer
      ' A block of 10 is reserved: the first call gives 1 with EndOfRange 10, the second gives 2
      ' from that block, and the plain call after it gives 11, the first number past the reserved
      ' range.
      Assert.Equal(1, Db.ControlNumIncrement("Blocks.Seq", 10, False, NextNum, EndOfRange))
      Assert.Equal(10, EndOfRange)
      Assert.Equal(2, Db.ControlNumIncrement("Blocks.Seq", 10, False, NextNum, EndOfRange))
      Assert.Equal(11, Db.ControlNumIncrement("Blocks.Seq", 10))
      ' Step 5 on the decimal sequence: 1, then 1 + 5 = 6.
      Assert.Equal(1D, Db.ControlNumIncrementDec("Blocks.Dec", 5D))
      Assert.Equal(6D, Db.ControlNumIncrementDec("Blocks.Dec", 5D))
      Assert.Equal(1244, Db.CheckDigitMod11Next(1236))
    End Using
  End Sub

  <Fact>
  Public Sub SequenceWrapsNearIntegerMaxValue()
    Using Db As MELRADEXAdoNet = Open()
      ' At Integer.MaxValue - 1 the next increment reaches the limit; it runs on another thread
      ' with a 20 s wait, so a loop fails the test instead of hanging it, and 2 is what the test
      ' expects after the wrap.
      Db.ControlValueSet("Wrap", Integer.MaxValue - 1)
      Dim Taking As Task(Of Integer) = Task.Run(Function() Db.ControlNumIncrement("Wrap"))
      Assert.True(Taking.Wait(20000), "ControlNumIncrement never ended")
      Assert.Equal(2, Taking.Result)
    End Using
  End Sub

  <Fact>
  Public Sub NestedTransactionsCommitAndRollBack()
    Using Db As MELRADEXAdoNet = Open()
      ' The inner Begin only raises the level to 2; CommitTransaction(True) must then commit both
      ' levels, since Nested.Kept survives the later rollback and the level reads 0 afterward.
      Db.BeginTransaction()
      Db.ControlValueSet("Nested.Kept", 1)
      Db.BeginTransaction()
      Assert.Equal(2, Db.TransactionNestingLevel)
      Db.CommitTransaction(True)
      Assert.True(LockFree(Db), "ClassLock still held after CommitTransaction(True)")
      Db.BeginTransaction()
      Db.ControlValueSet("Nested.Dropped", 1)
      Db.RollbackTransaction()
      Assert.Equal(0, Db.TransactionNestingLevel)
      Assert.Equal(1, Db.ControlValueGet("Nested.Kept", 0))
      Assert.Equal(0, Db.ControlValueGet("Nested.Dropped", 0))
    End Using
  End Sub

  ''' <summary>Whether another thread can take the instance's lock within two seconds.</summary>
  Private Shared Function LockFree(Db As MELRADEXAdoNet) As Boolean
    ' Tried on a pool thread because a Mutex is re-entrant for its owner: the calling thread could
    ' always take it again even if it were still held.
    Return Task.Run(Function()
                      ' ReleaseMutex has to come from the thread that acquired it, so it stays
                      ' inside this lambda.
                      If Not Db.ClassLock.WaitOne(2000) Then Return False
                      Db.ClassLock.ReleaseMutex()
                      Return True
                    End Function).Result
  End Function

  <Fact>
  Public Sub TransactionThatCannotStartFreesTheLock()
    Using Db As MELRADEXAdoNet = Open()
      Db.OpenDatabase()
      ' SqlClient allows one transaction per connection, so the class's own BeginTransaction must
      ' throw here, and after that the level must still be 0 and the lock free.
      Using Own As SqlTransaction = Db.SQLDBConnection.BeginTransaction()
        Assert.Throws(Of InvalidOperationException)(Sub() Db.BeginTransaction())
      End Using
      Assert.Equal(0, Db.TransactionNestingLevel)
      Assert.True(LockFree(Db), "ClassLock still held after a failed BeginTransaction")
    End Using
  End Sub

  <Fact>
  Public Sub ControlRowInsertedByNameTakesTheDefaults()
    Using Db As MELRADEXAdoNet = Open()
      ' Only ItemName is given, so every other column takes its table default; the set runs on a
      ' task with a 20 s limit so a hang fails the test.
      Db.ExecuteCmd("INSERT INTO MELRADEX_Control (ItemName) VALUES (@ItemName)", , , {"Bare"}, {"@ItemName"})
      Dim Setting As Task(Of Boolean) = Task.Run(Function() Db.ControlValueSet("Bare", "abc"))
      Assert.True(Setting.Wait(20000), "ControlValueSet never ended")
      Assert.Equal("abc", Db.ControlValueGet("Bare", ""))
    End Using
  End Sub

  <Fact>
  Public Sub DataAdapterSyncsATable()
    Using Db As MELRADEXAdoNet = Open()
      Db.ExecuteCmd("INSERT INTO Items (Id, Name) VALUES (@Id, @Name)", , , {1, "one"}, {"@Id", "@Name"})
      Dim Items As New DataTable("Items"), Adapter As SqlDataAdapter = Nothing
      ' Rows.Find below needs a primary key on the DataTable, which this init and fill must bring
      ' over from the Items table.
      Db.DataAdapterInit(Items, True, Adapter, , True)
      Db.DataAdapterFill(Items, Nothing, Adapter)
      Items.Rows.Find(1)("Name") = "uno"
      Items.Rows.Add(2, "two")
      ' 2 is one modified row ("uno") plus one added row.
      Assert.Equal(2, Db.DataAdapterUpdate(Items, Adapter))
      Dim Name As Object = Nothing
      Db.ExecuteCmd("SELECT Name FROM Items WHERE Id = @Id", , , {1}, {"@Id"}, Name, True)
      Assert.Equal("uno", Name)
    End Using
  End Sub

  <Fact>
  Public Sub SqlDialectHelpers()
    Using Db As MELRADEXAdoNet = Open()
      ' "<1>" takes the first value with its quote doubled, and "<N>" becomes the N of a Unicode
      ' literal: O'Brien becomes N'O''Brien'.
      Assert.Equal("Name = N'O''Brien'", Db.FormatSQLCommands("Name = <N>'<1>'", {"O'Brien"}))
      Assert.Equal("a%b_", Db.SqlLike("a*b?"))
      Assert.Equal("[%]x[_][[]", Db.SqlRemoveLikeCharacters("%x_["))
      ' Style 120 is yyyy-mm-dd hh:mi:ss on a 24-hour clock, so 3:04:05 PM is written as 15:04:05.
      Assert.Equal("Convert(DateTime,'2020-01-02 15:04:05',120)", Db.SQLDateTime(#1/2/2020 3:04:05 PM#))
    End Using
  End Sub

  <Fact>
  Public Sub CopiesAndDiagnostics()
    Dim Source As New DataTable("T")
    Source.Columns.Add("A", GetType(Integer))
    ' After AcceptChanges, Delete only marks row 2 Deleted instead of removing it; the copy must
    ' skip that row, leaving one.
    Source.Rows.Add(1) : Source.Rows.Add(2) : Source.AcceptChanges() : Source.Rows(1).Delete()
    Dim Copy As DataTable = Source.Clone()
    MELRADEXAdoNet.CopyDataTable(Source, Copy)
    Assert.Equal(1, Copy.Rows.Count)
    Assert.Contains("1", MELRADEXAdoNet.DisplayTableRows(Copy))
  End Sub

  <Fact>
  Public Sub HandleDataExceptionPassesItsArgumentsOn()
    Using Db As MELRADEXAdoNet = Open()
      Db.OpenDatabase()
      Dim Failure As SqlException = Assert.Throws(Of SqlException)(Sub() Call New SqlCommand("SELECT * FROM Nowhere", Db.SQLDBConnection).ExecuteScalar())
      ' 208 is SQL Server's error number for an invalid object name.
      Assert.Equal(208, Failure.Number)
      Dim Retry As Boolean, Started As Boolean = True
      ' Started = True says a transaction is open; the handler is expected to roll it back and
      ' clear the flag.
      Assert.True(Db.HandleDataException(Failure, Nothing, Retry, Date.UtcNow, False, , Started))
      Assert.False(Started, "the transaction it was told of was not rolled back")
    End Using
  End Sub
End Class
