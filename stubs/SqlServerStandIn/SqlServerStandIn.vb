' Stands in for Microsoft SQL Server, which can't be had here: a TDS 7.2 (SQL Server 2005) endpoint on a loopback port
' that SqlClient logs in to, handing the SQL it is sent to SQLite (Mono.Data.Sqlite), one database file per database name
' in the folder given. It answers what SyviRel sends: pre-login and login, SQL batches, sp_executesql calls with
' parameters, result sets, row counts, errors as SQL errors, begin/save/commit/rollback transaction (as transaction
' manager requests or as text) and the browse-mode key information SqlCommandBuilder and FillSchema ask for.
' It speaks TDS 7.2, the oldest SqlClient accepts, but gives its version as 8.00: SQL Server 2000's transactions
' (BEGIN TRAN and savepoints), since Mono's System.Transactions can't carry the TransactionScope path of 2005 and later.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class SqlServerStandIn
    Implements IDisposable

    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly DataFolder As String

    ''' <summary>The loopback port it listens on (chosen free by the system).</summary>
    Public ReadOnly Property Port As Integer

    Public Sub New(DataFolder As String)
        Me.DataFolder = DataFolder
        Directory.CreateDirectory(DataFolder)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Accepter As New Threading.Thread(AddressOf AcceptAll) With {.IsBackground = True}
        Accepter.Start()
    End Sub

    Private Sub AcceptAll()
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                Dim Worker As New Threading.Thread(Sub() Call New Session(Client, DataFolder).Run()) With {.IsBackground = True}
                Worker.Start()
            Loop
        Catch ex As SocketException ' listener stopped
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub

    ''' <summary>One client connection: its SQLite connection, transaction and SET options.</summary>
    Private Class Session
        Private Const PacketSize As Integer = 4096
        Private ReadOnly Client As TcpClient
        Private ReadOnly Net As NetworkStream
        Private ReadOnly DataFolder As String
        Private Db As SqliteConnection
        Private TranName As String = Nothing ' Nothing: no transaction open
        Private TranId As Long
        Private FmtOnly, Browse As Boolean
        Private Out As New MemoryStream

        Sub New(Client As TcpClient, DataFolder As String)
            Me.Client = Client : Net = Client.GetStream() : Me.DataFolder = DataFolder
        End Sub

        Sub Run()
            Try
                Do
                    Dim Type As Byte
                    Dim Msg As Byte() = ReadMessage(Type)
                    If Msg Is Nothing Then Exit Do
                    Select Case Type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(Msg)
                        Case &H1 : Batch(Msg)
                        Case &H3 : Rpc(Msg)
                        Case &HE : TransactionRequest(Msg)
                        Case &H6 : Done(&H20, 0, 0) ' attention
                    End Select
                    Send()
                Loop
            Catch ex As IOException
            Finally
                If Db IsNot Nothing Then Db.Dispose()
                Client.Close()
            End Try
        End Sub

#Region "Packets"
        Private Function ReadExact(Count As Integer) As Byte()
            Dim Buf(Count - 1) As Byte
            Dim Got As Integer
            While Got < Count
                Dim N As Integer = Net.Read(Buf, Got, Count - Got)
                If N = 0 Then Return Nothing
                Got += N
            End While
            Return Buf
        End Function

        Private Function ReadMessage(ByRef Type As Byte) As Byte()
            Dim Body As New MemoryStream
            Do
                Dim Header As Byte() = ReadExact(8)
                If Header Is Nothing Then Return Nothing
                Type = Header(0)
                Dim Data As Byte() = ReadExact(Header(2) * 256 + Header(3) - 8)
                If Data Is Nothing Then Return Nothing
                Body.Write(Data, 0, Data.Length)
                If (Header(1) And 1) <> 0 Then Return Body.ToArray()
            Loop
        End Function

        ''' <summary>Sends the tokens gathered in Out as one tabular-result message.</summary>
        Private Sub Send()
            Dim Data As Byte() = Out.ToArray()
            Out = New MemoryStream
            Dim Pos As Integer, PacketId As Byte = 1
            Do
                Dim Len As Integer = Math.Min(PacketSize - 8, Data.Length - Pos)
                Dim Last As Boolean = Pos + Len >= Data.Length
                Dim Header As Byte() = {4, CByte(If(Last, 1, 0)), CByte((Len + 8) >> 8), CByte((Len + 8) And 255), 0, 0, PacketId, 0}
                Net.Write(Header, 0, 8)
                Net.Write(Data, Pos, Len)
                Pos += Len : PacketId = CByte((PacketId + 1) And 255)
                If Last Then Exit Do
            Loop
        End Sub

        Private Sub Put(ParamArray Bytes As Byte())
            Out.Write(Bytes, 0, Bytes.Length)
        End Sub
        Private Sub PutU16(V As Integer)
            Put(CByte(V And 255), CByte((V >> 8) And 255))
        End Sub
        Private Sub Put32(V As Integer)
            Put(BitConverter.GetBytes(V))
        End Sub
        ''' <summary>B_VARCHAR: character count in one byte, then UCS-2.</summary>
        Private Sub PutBVarChar(S As String)
            Put(CByte(S.Length)) : Put(Encoding.Unicode.GetBytes(S))
        End Sub
        ''' <summary>Writes a token whose body is built by Body, preceded by its two-byte length.</summary>
        Private Sub PutToken(Token As Byte, Body As Action)
            Dim Outer As MemoryStream = Out
            Out = New MemoryStream : Body() : Dim Data As Byte() = Out.ToArray() : Out = Outer
            Put(Token) : PutU16(Data.Length) : Put(Data)
        End Sub
        Private Sub EnvChange(Kind As Byte, NewValue As Byte(), OldValue As Byte())
            PutToken(&HE3, Sub()
                               Put(Kind, CByte(NewValue.Length)) : Put(NewValue) : Put(CByte(OldValue.Length)) : Put(OldValue)
                           End Sub)
        End Sub
        Private Sub EnvChangeText(Kind As Byte, NewValue As String, OldValue As String)
            PutToken(&HE3, Sub()
                               Put(Kind) : PutBVarChar(NewValue) : PutBVarChar(OldValue)
                           End Sub)
        End Sub
        Private Sub Done(Status As Integer, CurCmd As Integer, Count As Long, Optional Token As Byte = &HFD)
            Put(Token) : PutU16(Status) : PutU16(CurCmd) : Put(BitConverter.GetBytes(Count))
        End Sub
        Private Sub PutError(Number As Integer, Message As String)
            PutToken(&HAA, Sub()
                               Put32(Number) : Put(1, 16)
                               PutU16(Message.Length) : Put(Encoding.Unicode.GetBytes(Message))
                               PutBVarChar("SqlServerStandIn") : PutBVarChar("") : Put32(1)
                           End Sub)
        End Sub
#End Region

#Region "Log-in"
        Private Sub PreLogin()
            ' VERSION, ENCRYPTION (not supported), INSTOPT (ok), THREADID, MARS (off), terminator.
            Dim Options As Byte()() = {New Byte() {8, 0, 0, 1, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
            Dim Offset As Integer = Options.Length * 5 + 1
            For I As Integer = 0 To Options.Length - 1
                Put(CByte(I), CByte(Offset >> 8), CByte(Offset And 255), 0, CByte(Options(I).Length))
                Offset += Options(I).Length
            Next
            Put(&HFF)
            For Each O As Byte() In Options : Put(O) : Next
        End Sub

        ''' <summary>
        ''' Only the database name is read from the login record; user name and password are never
        ''' looked at, so any login succeeds here, unlike SQL Server, which checks them.
        ''' </summary>
        Private Sub Login(Msg As Byte())
            Dim DbName As String = Encoding.Unicode.GetString(Msg, BitConverter.ToUInt16(Msg, 68), BitConverter.ToUInt16(Msg, 70) * 2)
            If DbName.Length = 0 Then DbName = "master"
            Db = New SqliteConnection("Data Source=" & Path.Combine(DataFolder, DbName & ".db") & ";Version=3;Default Timeout=30")
            Db.Open()
            EnvChangeText(1, DbName, "master")
            EnvChange(7, New Byte() {9, 4, &HD0, 0, &H34}, New Byte() {}) ' collation Latin1_General_CI_AS
            EnvChangeText(4, CStr(PacketSize), CStr(PacketSize))
            PutToken(&HAD, Sub()
                               Put(1, &H72, 9, 0, 2) ' SQL interface, TDS 7.2
                               PutBVarChar("SqlServerStandIn")
                               Put(8, 0, 0, 1) ' version 8.00.0001
                           End Sub)
            Done(0, 0, 0)
        End Sub
#End Region

#Region "Batches and RPC"
        ''' <summary>Skips ALL_HEADERS (TDS 7.2 and later put them before every request).</summary>
        Private Shared Function AfterHeaders(Msg As Byte()) As Integer
            Return BitConverter.ToInt32(Msg, 0)
        End Function

        Private Sub Batch(Msg As Byte())
            Dim Start As Integer = AfterHeaders(Msg)
            Dim Sql As String = Encoding.Unicode.GetString(Msg, Start, Msg.Length - Start)
            For Each Statement As String In SplitBatch(Sql)
                If Not Execute(Statement, Nothing, &HFD) Then Done(2, 0, 0) : Return
            Next
            Done(0, 0, 0)
        End Sub

        Private Sub Rpc(Msg As Byte())
            Dim R As New BinaryReader(New MemoryStream(Msg))
            R.BaseStream.Position = AfterHeaders(Msg)
            Dim NameLen As Integer = R.ReadUInt16()
            Dim Proc As String = If(NameLen = &HFFFF, If(R.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(R.ReadBytes(NameLen * 2)))
            R.ReadUInt16() ' option flags
            Dim Params As New List(Of KeyValuePair(Of String, Object))
            While R.BaseStream.Position < Msg.Length
                Dim Name As String = Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte() * 2))
                R.ReadByte() ' status flags
                Params.Add(New KeyValuePair(Of String, Object)(Name, ReadValue(R)))
            End While
            Dim Ok As Boolean
            ' Only sp_executesql runs: any other procedure name gets error 2812 even where SQL
            ' Server would run it, and no OUTPUT parameter values are ever sent back, unlike SQL
            ' Server.
            If Proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) AndAlso Params.Count > 0 Then
                Ok = Execute(CStr(Params(0).Value), Params.Skip(2).ToList(), &HFF)
            Else
                PutError(2812, "Could not find stored procedure '" & Proc & "'.")
            End If
            Put(&H79) : Put32(0) ' return status
            Done(If(Ok, 0, 2), 0, 0, &HFE)
        End Sub

        ''' <summary>Reads one parameter's TYPE_INFO and value as SqlClient writes them.</summary>
        Private Shared Function ReadValue(R As BinaryReader) As Object
            Dim Type As Byte = R.ReadByte()
            Select Case Type
                Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMEN GUID
                    R.ReadByte()
                    Dim B As Byte() = R.ReadBytes(R.ReadByte())
                    If B.Length = 0 Then Return DBNull.Value
                    Select Case Type
                        Case &H26 : Return If(B.Length = 8, BitConverter.ToInt64(B, 0), If(B.Length = 4, BitConverter.ToInt32(B, 0), If(B.Length = 2, CInt(BitConverter.ToInt16(B, 0)), CInt(B(0)))))
                        Case &H68 : Return B(0) <> 0
                        Case &H6D : Return If(B.Length = 8, BitConverter.ToDouble(B, 0), CDbl(BitConverter.ToSingle(B, 0)))
                        Case &H6E : Return If(B.Length = 8, ((CLng(BitConverter.ToInt32(B, 0)) << 32) Or BitConverter.ToUInt32(B, 4)) / 10000D, BitConverter.ToInt32(B, 0) / 10000D)
                        Case &H6F : Return FromSqlDate(BitConverter.ToInt32(B, 0), BitConverter.ToUInt32(B, 4))
                        Case Else : Return New Guid(B)
                    End Select
                Case &H6A, &H6C ' DECIMALN NUMERICN
                    R.ReadByte() : R.ReadByte()
                    Dim Scale As Byte = R.ReadByte()
                    Dim Len As Integer = R.ReadByte()
                    If Len = 0 Then Return DBNull.Value
                    Dim Positive As Boolean = R.ReadByte() = 1
                    Dim Mag(15) As Byte
                    R.ReadBytes(Len - 1).CopyTo(Mag, 0)
                    Return New Decimal(BitConverter.ToInt32(Mag, 0), BitConverter.ToInt32(Mag, 4), BitConverter.ToInt32(Mag, 8), Not Positive, Scale)
                Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                    Dim MaxLen As Integer = R.ReadUInt16()
                    If Type <> &HA5 AndAlso Type <> &HAD Then R.ReadBytes(5) ' collation
                    Dim B As Byte()
                    If MaxLen = &HFFFF Then ' PLP (max)
                        If R.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                        Dim All As New MemoryStream
                        Do
                            Dim Chunk As Integer = R.ReadInt32()
                            If Chunk = 0 Then Exit Do
                            All.Write(R.ReadBytes(Chunk), 0, Chunk)
                        Loop
                        B = All.ToArray()
                    Else
                        Dim Len As Integer = R.ReadUInt16()
                        If Len = &HFFFF Then Return DBNull.Value
                        B = R.ReadBytes(Len)
                    End If
                    If Type = &HA5 OrElse Type = &HAD Then Return B
                    Return If(Type = &HE7 OrElse Type = &HEF, Encoding.Unicode.GetString(B), Encoding.Default.GetString(B))
                Case &H63 ' NTEXT
                    R.ReadInt32() : R.ReadBytes(5)
                    Dim Len As Integer = R.ReadInt32()
                    If Len = -1 Then Return DBNull.Value
                    Return Encoding.Unicode.GetString(R.ReadBytes(Len))
            End Select
            Throw New NotSupportedException("Parameter type " & Type)
        End Function

        Private Shared Function FromSqlDate(Days As Integer, Ticks As UInteger) As Date
            Return New Date(1900, 1, 1).AddDays(Days).AddMilliseconds(Math.Floor(Ticks / 0.3 + 0.5))
        End Function

        ''' <summary>Splits a batch at semicolons and before the SET options SqlClient appends, outside quotes.</summary>
        Private Shared Function SplitBatch(Sql As String) As List(Of String)
            Dim Parts As New List(Of String)
            Dim Quote As Char = Nothing, Start As Integer
            For I As Integer = 0 To Sql.Length - 1
                Dim C As Char = Sql(I)
                If Quote <> Nothing Then
                    If C = Quote Then Quote = Nothing
                ElseIf C = "'"c Then
                    Quote = "'"c
                ElseIf C = "["c Then
                    Quote = "]"c
                ElseIf C = ";"c OrElse (Char.IsWhiteSpace(C) AndAlso Regex.IsMatch(Sql.Substring(I + 1), "^SET\s+(FMTONLY|NO_BROWSETABLE)\b", RegexOptions.IgnoreCase)) Then
                    Parts.Add(Sql.Substring(Start, I - Start)) : Start = I + 1
                End If
            Next
            Parts.Add(Sql.Substring(Start))
            Return Parts.Select(Function(P) P.Trim()).Where(Function(P) P.Length > 0).ToList()
        End Function
#End Region

#Region "Statements"
        ''' <summary>Runs one statement, writing its tokens; False after an error (sent as a SQL error).</summary>
        Private Function Execute(Sql As String, Params As List(Of KeyValuePair(Of String, Object)), DoneToken As Byte) As Boolean
            Dim M As Match = Regex.Match(Sql, "^SET\s+(\w+)\s+(ON|OFF)\b|^SET\s", RegexOptions.IgnoreCase)
            ' Every SET statement is accepted, but only FMTONLY and NO_BROWSETABLE change anything
            ' here; others, such as SET NOCOUNT ON, have no effect, so row counts are still sent,
            ' unlike SQL Server.
            If M.Success Then
                Dim IsOn As Boolean = M.Groups(2).Value.Equals("ON", StringComparison.OrdinalIgnoreCase)
                Select Case M.Groups(1).Value.ToUpperInvariant()
                    Case "FMTONLY" : FmtOnly = IsOn
                    Case "NO_BROWSETABLE" : Browse = IsOn
                End Select
                Return True
            End If
            Try
                M = Regex.Match(Sql, "^(BEGIN|SAVE|COMMIT|ROLLBACK)(\s+TRAN(SACTION)?)?(\s+(\w+))?\s*$", RegexOptions.IgnoreCase)
                If M.Success Then
                    Transaction(M.Groups(1).Value.ToUpperInvariant(), M.Groups(5).Value)
                    Done(&H1, 0, 0, DoneToken)
                    Return True
                End If
                ' Text is compared by SQLite's rules, which by default are case-sensitive, whereas
                ' SQL Server ignores case under the Latin1_General_CI_AS collation announced at
                ' log-in.
                Using Cmd As New SqliteCommand(Regex.Replace(Sql, "(?:\bN)?('(?:[^']|'')*')", "$1"), Db)
                    If Params IsNot Nothing Then
                        For Each P As KeyValuePair(Of String, Object) In Params
                            Cmd.Parameters.AddWithValue(P.Key, ToSqlite(P.Value))
                        Next
                    End If
                    Dim Verb As String = Sql.Split({" "c, vbCr(0), vbLf(0), vbTab(0)}, 2)(0).ToUpperInvariant()
                    If FmtOnly AndAlso Verb <> "SELECT" Then Return True
                    Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                        If Reader.FieldCount = 0 Then
                            Dim CurCmd As Integer = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, Verb)
                            If CurCmd < 0 Then
                                Done(&H1, 0, 0, DoneToken)
                            Else
                                Done(&H11, &HC3 + CurCmd, Reader.RecordsAffected, DoneToken)
                            End If
                        Else
                            Done(&H11, &HC1, ResultSet(Reader), DoneToken)
                        End If
                    End Using
                End Using
                Return True
            Catch ex As SqliteException
                ' Every SQLite constraint failure becomes 2627, the number SQL Server keeps for
                ' duplicate keys; SQL Server reports a NULL in a NOT NULL column as 515 and a
                ' failed foreign key or check as 547.
                PutError(If(ex.Message.Contains("constraint"), 2627, If(ex.Message.Contains("no such table"), 208, 102)), ex.Message)
                Return False
            End Try
        End Function

        Private Shared Function ToSqlite(Value As Object) As Object
            If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            ' Decimal parameters are stored as Double and come back as float columns, so they can
            ' lose digits that SQL Server's exact decimal and money types keep.
            If TypeOf Value Is Decimal Then Return CDbl(Value)
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1L, 0L)
            If TypeOf Value Is Guid Then Return Value.ToString()
            Return Value
        End Function

        ''' <summary>Sends the rows (none under FMTONLY) with their metadata; returns the row count.</summary>
        Private Function ResultSet(Reader As SqliteDataReader) As Integer
            Dim Count As Integer = Reader.FieldCount
            Dim Rows As New List(Of Object())
            Dim Schema As DataTable = If(Browse, Reader.GetSchemaTable(), Nothing)
            While Not FmtOnly AndAlso Reader.Read()
                Dim Row(Count - 1) As Object
                For I As Integer = 0 To Count - 1
                    Try
                        Row(I) = Reader.GetValue(I)
                    Catch ex As FormatException
                        Row(I) = Reader.GetString(I)
                    End Try
                Next
                Rows.Add(Row)
            End While
            ' Column kinds: i int, l bigint, f float, m money, d datetime, b bit, s nvarchar.
            Dim Kinds(Count - 1) As Char
            For I As Integer = 0 To Count - 1
                Dim Declared As String = If(Reader.GetDataTypeName(I), "").ToUpperInvariant()
                Dim Sample As Object = Rows.Select(Function(Rw) Rw(I)).FirstOrDefault(Function(V) V IsNot Nothing AndAlso Not IsDBNull(V))
                Kinds(I) = If(Declared.Contains("BIGINT"), "l"c, If(Declared.Contains("INT"), "i"c, If(Declared.Contains("MONEY"), "m"c,
                    If(Declared.Contains("FLOA") OrElse Declared.Contains("REAL") OrElse Declared.Contains("DOUB") OrElse Declared.Contains("DEC") OrElse Declared.Contains("NUM"), "f"c,
                    If(Declared.Contains("DATE"), "d"c, If(Declared.Contains("BIT"), "b"c, If(Declared.Length > 0, "s"c,
                    If(TypeOf Sample Is Long OrElse TypeOf Sample Is Integer, If(Rows.All(Function(Rw) IsDBNull(Rw(I)) OrElse Math.Abs(Convert.ToInt64(Rw(I))) <= Integer.MaxValue), "i"c, "l"c),
                    If(TypeOf Sample Is Double, "f"c, "s"c)))))))))
            Next
            Put(&H81) : PutU16(Count)
            For I As Integer = 0 To Count - 1
                Put32(0) ' user type
                PutU16(If(Schema IsNot Nothing AndAlso CBool(Schema.Rows(I)("IsKey")), &H8, &H9)) ' nullable unless a key; updatable
                Select Case Kinds(I)
                    Case "i"c : Put(&H26, 4)
                    Case "l"c : Put(&H26, 8)
                    Case "f"c : Put(&H6D, 8)
                    Case "m"c : Put(&H6E, 8)
                    Case "d"c : Put(&H6F, 8)
                    Case "b"c : Put(&H68, 1)
                    Case Else : Put(&HE7) : PutU16(8000) : Put(9, 4, &HD0, 0, &H34)
                End Select
                PutBVarChar(Reader.GetName(I))
            Next
            If Schema IsNot Nothing Then BrowseInfo(Schema, Reader)
            For Each Row As Object() In Rows
                Put(&HD1)
                For I As Integer = 0 To Count - 1
                    PutValue(Kinds(I), Row(I))
                Next
            Next
            Return Rows.Count
        End Function

        ''' <summary>TABNAME and COLINFO: the base table, base column and key flag of each column.</summary>
        Private Sub BrowseInfo(Schema As DataTable, Reader As SqliteDataReader)
            Dim Tables As New List(Of String)
            For Each Col As DataRow In Schema.Rows
                Dim T As String = If(IsDBNull(Col("BaseTableName")), "", CStr(Col("BaseTableName")))
                If T.Length > 0 AndAlso Not Tables.Contains(T) Then Tables.Add(T)
            Next
            PutToken(&HA4, Sub()
                               For Each T As String In Tables
                                   Put(1) : PutU16(T.Length) : Put(Encoding.Unicode.GetBytes(T))
                               Next
                           End Sub)
            PutToken(&HA5, Sub()
                               For I As Integer = 0 To Schema.Rows.Count - 1
                                   Dim Col As DataRow = Schema.Rows(I)
                                   Dim Table As Integer = Tables.IndexOf(If(IsDBNull(Col("BaseTableName")), "", CStr(Col("BaseTableName")))) + 1
                                   Dim Base As String = If(IsDBNull(Col("BaseColumnName")), "", CStr(Col("BaseColumnName")))
                                   Dim Status As Integer = If(Table = 0, &H4, 0) Or If(CBool(Col("IsKey")), &H8, 0) Or If(Table > 0 AndAlso Base <> Reader.GetName(I), &H20, 0)
                                   Put(CByte(I + 1), CByte(Table), CByte(Status))
                                   If (Status And &H20) <> 0 Then PutBVarChar(Base)
                               Next
                           End Sub)
        End Sub

        Private Sub PutValue(Kind As Char, V As Object)
            Dim Null As Boolean = V Is Nothing OrElse IsDBNull(V)
            Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Select Case Kind
                Case "s"c
                    If Null Then PutU16(&HFFFF) : Return
                    Dim B As Byte() = Encoding.Unicode.GetBytes(If(TypeOf V Is Byte(), Encoding.UTF8.GetString(CType(V, Byte())), Convert.ToString(V, Inv)))
                    PutU16(B.Length) : Put(B)
                    Return
                Case Else
                    If Null Then Put(0) : Return
            End Select
            Select Case Kind
                Case "i"c : Put(4) : Put32(Convert.ToInt32(V, Inv))
                Case "l"c : Put(8) : Put(BitConverter.GetBytes(Convert.ToInt64(V, Inv)))
                Case "f"c : Put(8) : Put(BitConverter.GetBytes(Convert.ToDouble(V, Inv)))
                Case "b"c : Put(1) : Put(CByte(If(Convert.ToBoolean(If(TypeOf V Is String, V.Equals("1") OrElse V.Equals("True"), V), Inv), 1, 0)))
                Case "m"c
                    Dim Money As Long = CLng(Math.Round(Convert.ToDecimal(V, Inv) * 10000D))
                    Put(8) : Put32(CInt(Money >> 32)) : Put(BitConverter.GetBytes(CUInt(Money And &HFFFFFFFFL)))
                Case "d"c
                    Dim D As Date = If(TypeOf V Is String, Date.Parse(CStr(V), Inv), Convert.ToDateTime(V, Inv))
                    Put(8) : Put32((D.Date - New Date(1900, 1, 1)).Days)
                    Put(BitConverter.GetBytes(CUInt(Math.Floor(D.TimeOfDay.Ticks / TimeSpan.TicksPerMillisecond * 0.3 + 0.5))))
            End Select
        End Sub
#End Region

#Region "Transactions"
        ''' <summary>A transaction manager request: begin (5), commit (7), rollback (8) or save (9).</summary>
        Private Sub TransactionRequest(Msg As Byte())
            Dim Pos As Integer = AfterHeaders(Msg)
            Dim Request As Integer = BitConverter.ToUInt16(Msg, Pos)
            ' The isolation level carried by a begin request is skipped and never applied here,
            ' unlike SQL Server, which runs the transaction at the requested level.
            Pos += If(Request = 5, 3, 2) ' begin carries an isolation level first
            Dim Name As String = Encoding.Unicode.GetString(Msg, Pos + 1, Msg(Pos)) ' length in bytes here
            Try
                Transaction(If(Request = 5, "BEGIN", If(Request = 7, "COMMIT", If(Request = 8, "ROLLBACK", "SAVE"))), Name)
                Done(0, 0, 0)
            Catch ex As SqliteException
                PutError(3903, ex.Message)
                Done(2, 0, 0)
            End Try
        End Sub

        Private Sub Transaction(Verb As String, Name As String)
            Dim Descriptor As Byte() = BitConverter.GetBytes(TranId)
            Select Case Verb
                Case "BEGIN"
                    If TranName IsNot Nothing Then Return ' nested BEGIN only counts on SQL Server
                    Run("BEGIN")
                    TranName = Name : TranId += 1
                    EnvChange(8, BitConverter.GetBytes(TranId), New Byte() {})
                Case "SAVE"
                    ' A SAVE with no transaction open is not refused here as SQL Server refuses
                    ' it; SQLite then opens a transaction of its own that TranName does not
                    ' record.
                    Run("SAVEPOINT [" & Name & "]")
                Case "COMMIT"
                    ' A COMMIT or ROLLBACK with no transaction open is ignored here, whereas SQL
                    ' Server raises error 3902 or 3903; and because nested BEGINs are not counted,
                    ' the first COMMIT ends the whole transaction.
                    If TranName Is Nothing Then Return
                    Run("COMMIT") : TranName = Nothing
                    EnvChange(9, New Byte() {}, Descriptor)
                Case "ROLLBACK"
                    If TranName Is Nothing Then Return
                    If Name.Length > 0 AndAlso Not Name.Equals(TranName, StringComparison.OrdinalIgnoreCase) Then
                        Run("ROLLBACK TO [" & Name & "]") ' to a savepoint; the transaction stays open
                    Else
                        Run("ROLLBACK") : TranName = Nothing
                        EnvChange(10, New Byte() {}, Descriptor)
                    End If
            End Select
        End Sub

        Private Sub Run(Sql As String)
            Using Cmd As New SqliteCommand(Sql, Db)
                Cmd.ExecuteNonQuery()
            End Using
        End Sub
#End Region
    End Class
End Class
