''' <summary>
''' Stand-in for SQL Server, for the tests and the example site: listens on 127.0.0.1 at the port
''' given first on its command line and speaks TDS 7.4 to System.Data.SqlClient, without
''' encryption. It runs the tables, views and stored procedures of the T-SQL files named after the
''' port on one SQLite database in memory (Mono.Data.Sqlite), fresh at each start: an RPC request
''' runs its procedure's own statements with the values it sends, and a SQL batch runs as it is.
''' A few lines below stand in for the T-SQL forms that SQLite lacks.
''' </summary>
Public Module Server

  ''' <summary>
  ''' Requests from all sessions run one at a time on this one shared connection, because of the
  ''' SyncLock in Converse, unlike SQL Server, which runs sessions side by side.
  ''' </summary>
  Private ReadOnly Db As New SqliteConnection("Data Source=:memory:")
  Private ReadOnly Procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
  Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

  Private Class Procedure
    Public Parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Statements As String()
  End Class

  Public Sub Main(ByVal args() As String)
    Start(args)
    Threading.Thread.Sleep(Threading.Timeout.Infinite)
  End Sub

  ''' <summary>
  ''' Loads the schema files and starts listening; each client is served on a thread of its own.
  ''' </summary>
  Public Sub Start(ByVal args() As String)
    For Each F In {GetType(GetDate), GetType(DateAdd), GetType(NewID), GetType(CharIndex)}
      SqliteFunction.RegisterFunction(F)
    Next
    Db.Open()
    For Each File In args.Skip(1)
      Dim Text = Regex.Replace(IO.File.ReadAllText(File), "--[^\n]*", "")
      For Each Batch In Regex.Split(Text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Dim M = Regex.Match(Batch, "^\s*CREATE\s+PROC(?:EDURE)?\s+(?:dbo\.)?(\w+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If M.Success Then
          Dim P As New Procedure With {.Statements = Statements(M.Groups(3).Value)}
          For Each Declared As Match In Regex.Matches(M.Groups(2).Value, "(@\w+)[^,=]*(?:=\s*([^,]+?)\s*)?(?:,|$)")
            P.Parameters(Declared.Groups(1).Value) = If(Declared.Groups(2).Success, Declared.Groups(2).Value, Nothing)
          Next
          Procedures(M.Groups(1).Value) = P
        Else
          Run(Statements(Batch), Nothing, New BinaryWriter(New MemoryStream), &HFD)
        End If
      Next
    Next
    Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
    Listener.Start()
    Dim Accept As New Threading.Thread(
      Sub()
        Do
          Dim Client = Listener.AcceptTcpClient()
          Dim Session As New Threading.Thread(Sub() Serve(Client)) With {.IsBackground = True}
          Session.Start()
        Loop
      End Sub) With {.IsBackground = True}
    Accept.Start()
  End Sub

  ''' <summary>
  ''' Reads each request, packets joined up to the one marked last, and sends its answer, until
  ''' the client goes.
  ''' </summary>
  Private Sub Serve(ByVal Client As Net.Sockets.TcpClient)
    Using Client
      Try
        Converse(Client.GetStream())
      Catch ex As IOException
      End Try
    End Using
  End Sub

  Private Sub Converse(ByVal Stream As Stream)
    Dim Header(7) As Byte
    Do
      Dim Message As New MemoryStream
      Do
        If Not Fill(Stream, Header) Then Return
        Dim Data((Header(2) * 256 + Header(3)) - 9) As Byte
        If Not Fill(Stream, Data) Then Return
        Message.Write(Data, 0, Data.Length)
      Loop Until (Header(1) And 1) = 1
      Dim Reply As New MemoryStream
      SyncLock Db
        Answer(Header(0), Message.ToArray(), New BinaryWriter(Reply, Encoding.Unicode))
      End SyncLock
      Send(Stream, Reply.ToArray())
    Loop
  End Sub

  Private Function Fill(ByVal Stream As Stream, ByVal Buffer() As Byte) As Boolean
    Dim Done = 0
    While Done < Buffer.Length
      Dim Count = Stream.Read(Buffer, Done, Buffer.Length - Done)
      If Count = 0 Then Return False
      Done += Count
    End While
    Return True
  End Function

  ''' <summary>
  ''' Sends a reply as tabular-result packets of at most 4096 bytes.
  ''' </summary>
  Private Sub Send(ByVal Stream As Stream, ByVal Reply() As Byte)
    Dim Offset = 0
    Dim Number = 1
    Do
      Dim Size = Math.Min(4088, Reply.Length - Offset)
      Dim Last = Offset + Size = Reply.Length
      Dim Packet(Size + 7) As Byte
      Packet(0) = &H4
      Packet(1) = If(Last, 1, 0)
      Packet(2) = (Size + 8) \ 256
      Packet(3) = (Size + 8) Mod 256
      Packet(6) = Number Mod 256
      Array.Copy(Reply, Offset, Packet, 8, Size)
      Stream.Write(Packet, 0, Packet.Length)
      Offset += Size
      Number += 1
    Loop Until Offset = Reply.Length
  End Sub

  Private Sub Answer(ByVal Type As Byte, ByVal Data() As Byte, ByVal Out As BinaryWriter)
    Select Case Type
      Case &H12 ' PRELOGIN: the version, and encryption not supported
        Out.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
      Case &H10 ' LOGIN7: any login is taken
        Out.Write(CByte(&HE3))
        Out.Write(CShort(3 + 2 * "master".Length))
        Out.Write(CByte(1))
        WriteName(Out, "master")
        Out.Write(CByte(0))
        Out.Write(New Byte() {&HE3, 8, 0, 7, 5})
        Out.Write(Collation)
        Out.Write(CByte(0))
        Out.Write(New Byte() {&HAD, 10 + 2 * "SqlServer".Length, 0, 1, &H74, 0, 0, 4})
        WriteName(Out, "SqlServer")
        Out.Write(New Byte() {15, 0, 7, &HD0})
        Done(Out, &HFD, 0, 0, 0)
      Case &H6 ' attention
        Done(Out, &HFD, &H20, 0, 0)
      Case &H1, &H3 ' SQL batch, RPC
        Dim Request As New BinaryReader(New MemoryStream(Data), Encoding.Unicode)
        Request.ReadBytes(Request.ReadInt32() - 4)
        Dim Final As Byte = If(Type = &H1, &HFD, &HFE)
        Try
          If Type = &H1 Then
            Run(Statements(New String(Request.ReadChars((Data.Length - Request.BaseStream.Position) \ 2))), Nothing, Out, &HFD)
          Else
            Execute(Request, Out)
          End If
          Done(Out, Final, 0, 0, 0)
        Catch ex As Exception
          ' Every failure goes back with the same error number, state and severity, and with the
          ' exception's own message, unlike SQL Server, whose error numbers differ from one error
          ' to another.
          Out.Write(CByte(&HAA))
          Out.Write(CShort(14 + 2 * ex.Message.Length))
          Out.Write(50000)
          Out.Write(New Byte() {1, 16})
          Out.Write(CShort(ex.Message.Length))
          Out.Write(ex.Message.ToCharArray())
          Out.Write(New Byte() {0, 0})
          Out.Write(0)
          Done(Out, Final, 2, 0, 0)
        End Try
    End Select
  End Sub

  ''' <summary>
  ''' Runs the procedure that an RPC request names, with its parameters' values; a parameter sent
  ''' as default, or not sent, takes the default that the procedure declares.
  ''' </summary>
  Private Sub Execute(ByVal Request As BinaryReader, ByVal Out As BinaryWriter)
    Dim Name = New String(Request.ReadChars(Request.ReadUInt16()))
    Request.ReadUInt16()
    Dim P As Procedure = Nothing
    If Not Procedures.TryGetValue(Name, P) Then Throw New Exception($"Could not find stored procedure '{Name}'.")
    Dim Sent As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    While Request.BaseStream.Position < Request.BaseStream.Length
      Dim Parameter = New String(Request.ReadChars(Request.ReadByte()))
      Dim Status = Request.ReadByte()
      Dim Value = ReadValue(Request)
      If (Status And 2) = 0 Then Sent(Parameter) = Value
    End While
    Dim Values As New Dictionary(Of String, Object)
    For Each Declared In P.Parameters
      If Sent.ContainsKey(Declared.Key) Then
        Values(Declared.Key) = Sent(Declared.Key)
      ElseIf Declared.Value IsNot Nothing Then
        Values(Declared.Key) = New SqliteCommand("SELECT " & Declared.Value, Db).ExecuteScalar()
      Else
        Throw New Exception($"Procedure or function '{Name}' expects parameter '{Declared.Key}', which was not supplied.")
      End If
    Next
    Run(P.Statements, Values, Out, &HFF)
  End Sub

  ''' <summary>
  ''' Reads one RPC parameter's type and value: int, bit or nvarchar, as SqlClient sends them.
  ''' </summary>
  Private Function ReadValue(ByVal Request As BinaryReader) As Object
    Select Case Request.ReadByte()
      Case &H26
        Request.ReadByte()
        Select Case Request.ReadByte()
          Case 0 : Return DBNull.Value
          Case 1 : Return CInt(Request.ReadByte())
          Case 2 : Return CInt(Request.ReadInt16())
          Case 4 : Return Request.ReadInt32()
          Case Else : Return Request.ReadInt64()
        End Select
      Case &H68
        Request.ReadByte()
        If Request.ReadByte() = 0 Then Return DBNull.Value
        Return Request.ReadByte() <> 0
      Case &HE7
        Dim MaxLength = Request.ReadUInt16()
        Request.ReadBytes(5)
        If MaxLength < &HFFFF Then
          Dim Length = Request.ReadUInt16()
          If Length = &HFFFF Then Return DBNull.Value
          Return New String(Request.ReadChars(Length \ 2))
        End If
        If Request.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
        Dim Text As New StringBuilder
        Dim Chunk = Request.ReadInt32()
        While Chunk > 0
          Text.Append(Request.ReadChars(Chunk \ 2))
          Chunk = Request.ReadInt32()
        End While
        Return Text.ToString()
      Case Else
        ' Date, decimal and the other parameter types that SQL Server takes end the request with
        ' an error here.
        Throw New NotSupportedException("Parameter type not supported.")
    End Select
  End Function

  ''' <summary>
  ''' Splits T-SQL into its statements, each ended by a semicolon, rewritten for SQLite.
  ''' </summary>
  Private Function Statements(ByVal Sql As String) As String()
    ' Splits on every semicolon, even one inside a string literal, unlike SQL Server, which parses
    ' the batch.
    Return Sql.Split(";"c).Select(Function(S) S.Trim()).Where(Function(S) S <> "").Select(AddressOf Translate).ToArray()
  End Function

  ''' <summary>
  ''' Runs statements, and writes a result set for each SELECT and a row count for the others,
  ''' each closed by a token of the given kind.
  ''' </summary>
  Private Sub Run(ByVal Sql As String(), ByVal Values As Dictionary(Of String, Object), ByVal Out As BinaryWriter, ByVal Token As Byte)
    For Each Statement In Sql
      Using Command As New SqliteCommand(Statement, Db)
        If Values IsNot Nothing Then
          For Each Value In Values
            Command.Parameters.AddWithValue(Value.Key, Value.Value)
          Next
        End If
        ' Only a statement whose text begins with SELECT returns rows here, while SQL Server also
        ' returns result sets from statements that begin otherwise, such as WITH.
        If Not Statement.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
          Done(Out, Token, &H11, &HC3, Command.ExecuteNonQuery())
          Continue For
        End If
        Using Reader = Command.ExecuteReader()
          Dim Rows As New List(Of Object())
          While Reader.Read()
            Dim Row(Reader.FieldCount - 1) As Object
            Reader.GetValues(Row)
            Rows.Add(Row)
          End While
          Dim Types(Reader.FieldCount - 1) As TypeCode
          Out.Write(CByte(&H81))
          Out.Write(CShort(Reader.FieldCount))
          For I = 0 To Reader.FieldCount - 1
            Dim Column = I
            Dim Sample = Rows.Select(Function(R) R(Column)).FirstOrDefault(Function(V) Not IsDBNull(V))
            ' Each column's type comes from its first non-null value, or from SQLite's field type
            ' when there is none, not from a declared type as in SQL Server, so one column can
            ' change type from call to call.
            Types(I) = Type.GetTypeCode(If(Sample Is Nothing, Reader.GetFieldType(I), Sample.GetType()))
            Out.Write(0)
            Out.Write(CShort(1))
            WriteType(Out, Types(I))
            WriteName(Out, Reader.GetName(I))
          Next
          For Each Row In Rows
            Out.Write(CByte(&HD1))
            For I = 0 To Row.Length - 1
              WriteValue(Out, Types(I), Row(I))
            Next
          Next
          Done(Out, Token, &H11, &HC1, Rows.Count)
        End Using
      End Using
    Next
  End Sub

  ''' <summary>
  ''' Rewrites the T-SQL forms that SQLite reads otherwise or not at all.
  ''' </summary>
  Private Function Translate(ByVal Sql As String) As String
    ' The identity seed and increment are dropped.
    Sql = Regex.Replace(Sql, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase)
    Sql = Regex.Replace(Sql, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
    Sql = Regex.Replace(Sql, "@@ROWCOUNT", "changes()", RegexOptions.IgnoreCase)
    Sql = Regex.Replace(Sql, "\bDATEADD\s*\(\s*(\w+)", "DATEADD('$1'", RegexOptions.IgnoreCase)
    Dim Top = Regex.Match(Sql, "^(SELECT\s+)TOP\s*\(?\s*(@?\w+)\s*\)?(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
    ' Only a TOP right after the statement's opening SELECT becomes LIMIT, and a TOP in a
    ' subquery, UPDATE or DELETE stays as it is.
    If Top.Success Then Sql = Top.Groups(1).Value & Top.Groups(3).Value & " LIMIT " & Top.Groups(2).Value
    Return Sql
  End Function

  ''' <summary>
  ''' Writes a name as a B_VARCHAR: its length in characters, then the characters.
  ''' </summary>
  Private Sub WriteName(ByVal Out As BinaryWriter, ByVal Name As String)
    Out.Write(CByte(Name.Length))
    Out.Write(Name.ToCharArray())
  End Sub

  Private Sub WriteType(ByVal Out As BinaryWriter, ByVal Type As TypeCode)
    Select Case Type
      Case TypeCode.Boolean : Out.Write(New Byte() {&H68, 1})
      ' Integers of any width go out as a 4-byte int, and floating and decimal values as an 8-byte
      ' float, where SQL Server keeps bigint, decimal and the other types apart.
      Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : Out.Write(New Byte() {&H26, 4})
      Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Out.Write(New Byte() {&H6D, 8})
      Case TypeCode.DateTime : Out.Write(New Byte() {&H6F, 8})
      Case Else
        Out.Write(New Byte() {&HE7, &HFF, &HFF})
        Out.Write(Collation)
    End Select
  End Sub

  Private Sub WriteValue(ByVal Out As BinaryWriter, ByVal Type As TypeCode, ByVal Value As Object)
    Dim Null = IsDBNull(Value)
    Select Case Type
      Case TypeCode.Boolean
        Out.Write(CByte(If(Null, 0, 1)))
        If Not Null Then Out.Write(CBool(Value))
      Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
        Out.Write(CByte(If(Null, 0, 4)))
        If Not Null Then Out.Write(CInt(Value))
      Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
        Out.Write(CByte(If(Null, 0, 8)))
        If Not Null Then Out.Write(CDbl(Value))
      Case TypeCode.DateTime
        Out.Write(CByte(If(Null, 0, 8)))
        If Null Then Return
        Dim Day As Date = Value
        Out.Write((Day.Date - #1/1/1900#).Days)
        Out.Write(CUInt(Day.TimeOfDay.TotalMilliseconds * 0.3))
      Case Else
        If Null Then
          Out.Write(UInt64.MaxValue)
          Return
        End If
        Dim Text = CStr(Value)
        Out.Write(CULng(Text.Length * 2))
        If Text <> "" Then
          Out.Write(Text.Length * 2)
          Out.Write(Text.ToCharArray())
        End If
        Out.Write(0)
    End Select
  End Sub

  ''' <summary>
  ''' Writes a DONE, DONEINPROC or DONEPROC token.
  ''' </summary>
  Private Sub Done(ByVal Out As BinaryWriter, ByVal Token As Byte, ByVal Status As Short, ByVal Command As Short, ByVal Count As Long)
    Out.Write(Token)
    Out.Write(Status)
    Out.Write(Command)
    Out.Write(Count)
  End Sub

  Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

  <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
  Private Class GetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
      ' Returns text in DateFormat, where SQL Server's GETDATE returns a datetime value.
      Return Now.ToString(DateFormat)
    End Function
  End Class

  <SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
  Private Class DateAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
      If UCase(args(0)) <> "HOUR" Then Throw New NotSupportedException("DATEADD takes HOUR only.")
      Return Date.Parse(args(2), Globalization.CultureInfo.InvariantCulture).AddHours(args(1)).ToString(DateFormat)
    End Function
  End Class

  <SqliteFunction(Name:="NEWID", Arguments:=0, FuncType:=FunctionType.Scalar)>
  Private Class NewID
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
      Return Guid.NewGuid().ToString().ToUpper()
    End Function
  End Class

  <SqliteFunction(Name:="CHARINDEX", Arguments:=2, FuncType:=FunctionType.Scalar)>
  Private Class CharIndex
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
      ' Always compares without case and takes no start position, where SQL Server's CHARINDEX
      ' follows the collation and takes an optional third argument.
      Return InStr(CStr(args(1)), CStr(args(0)), CompareMethod.Text)
    End Function
  End Class

End Module
