' Stand-in for SQL Server, so that the library's jobs can run on a machine without one. It listens on
' 127.0.0.1 at the port given as its argument and speaks enough of SQL Server's wire protocol (TDS
' 7.4, no encryption) for System.Data.SqlClient: PRELOGIN, LOGIN7 (any user and password; the
' database named selects the SQLite file <name>.db in the working folder), SQL batches, RPC calls of
' sp_executesql and of procedures stored by CREATE PROCEDURE, and attention. The SQL itself runs on
' SQLite; integer, real, text, blob and NULL go back as bigint, float, nvarchar(max), varbinary(max)
' and NULL, SET FMTONLY ON/OFF is honoured and other SET options are ignored. In a procedure body,
' SET @p = expression gives @p the value SQLite computes, and output parameters go back with their
' last values. Start it with: dotnet run --project stubs -- PORT
Public Module Program

  Private ReadOnly Procs As New Concurrent.ConcurrentDictionary(Of String, String)
  Private ReadOnly Ansi As Encoding = GetAnsi()

  Private Function GetAnsi() As Encoding
    Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    Return Encoding.GetEncoding(1252)
  End Function

  Sub Main(args As String())
    Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
    Listener.Start()
    Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{args(0)}")
    Do
      Dim Client As New Session(Listener.AcceptTcpClient())
      Call New Thread(AddressOf Client.Run) With {.IsBackground = True}.Start()
    Loop
  End Sub

  ''' <summary>One client connection, answered one message at a time.</summary>
  Private Class Session
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private ReadOnly Out As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Out)
    Private Conn As SqliteConnection
    Private Db As String
    Private FmtOnly As Boolean

    Sub New(Client As TcpClient)
      Me.Client = Client
      Net = Client.GetStream()
    End Sub

    Sub Run()
      Try
        Dim Kind As Byte, Message As Byte() = Nothing
        While ReadMessage(Kind, Message)
          Try
            Select Case Kind
              Case &H12 : W.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
              Case &H10 : Login(Message)
              Case 1 : Batch(Message)
              Case 3 : Rpc(Message)
              Case 6 : Done(&HFD, &H20, 0, 0)
            End Select
          Catch ex As Exception When Not TypeOf ex Is IOException
            SendError(ex.Message)
          End Try
          Send()
        End While
      Catch ex As IOException
      Finally
        Conn?.Dispose()
        Client.Dispose()
      End Try
    End Sub

    Private Function Fill(Buffer As Byte()) As Boolean
      Dim Got = 0
      While Got < Buffer.Length
        Dim Count = Net.Read(Buffer, Got, Buffer.Length - Got)
        If Count = 0 Then Return False
        Got += Count
      End While
      Return True
    End Function

    Private Function ReadMessage(ByRef Kind As Byte, ByRef Message As Byte()) As Boolean
      Dim Body As New MemoryStream, Header(7) As Byte
      Do
        If Not Fill(Header) Then Return False
        Kind = Header(0)
        Dim Part(Header(2) * 256 + Header(3) - 9) As Byte
        If Not Fill(Part) Then Return False
        Body.Write(Part, 0, Part.Length)
      Loop Until (Header(1) And 1) = 1
      Message = Body.ToArray()
      Return True
    End Function

    ''' <summary>Sends what was written to Out as one reply, in packets of at most 4096 bytes.</summary>
    Private Sub Send()
      W.Flush()
      Dim Data As Byte() = Out.ToArray(), Pos = 0, Id = 1
      Out.SetLength(0)
      Do
        Dim Size = Math.Min(4088, Data.Length - Pos)
        Net.Write(New Byte() {4, If(Pos + Size = Data.Length, 1, 0), (Size + 8) >> 8, (Size + 8) And 255, 0, 0, Id And 255, 0}, 0, 8)
        Net.Write(Data, Pos, Size)
        Pos += Size : Id += 1
      Loop Until Pos = Data.Length
    End Sub

    Private Sub Token(Kind As Byte, Body As Action)
      W.Write(Kind) : W.Write(0US)
      Dim Start = Out.Position
      Body()
      Dim Size = Out.Position - Start
      Out.Position = Start - 2 : W.Write(CUShort(Size)) : Out.Position = Start + Size
    End Sub

    Private Sub BVarChar(S As String)
      W.Write(CByte(S.Length)) : W.Write(Encoding.Unicode.GetBytes(S))
    End Sub

    Private Sub Done(Kind As Byte, Status As UShort, Command As UShort, Rows As Long)
      W.Write(Kind) : W.Write(Status) : W.Write(Command) : W.Write(Rows)
    End Sub

    Private Sub SendError(Text As String)
      Token(&HAA, Sub()
                    ' Every error goes back as number 50000, state 1, class 16 with SQLite's
                    ' message text, unlike SQL Server, which sends the error's own number and text
                    ' (an unknown table gives error 208, "Invalid object name").
                    W.Write(50000) : W.Write(CByte(1)) : W.Write(CByte(16))
                    W.Write(CUShort(Text.Length)) : W.Write(Encoding.Unicode.GetBytes(Text))
                    BVarChar("") : BVarChar("") : W.Write(0)
                  End Sub)
      Done(&HFD, 2, 0, 0)
    End Sub

    Private Sub Login(M As Byte())
      Dim Offset = BitConverter.ToUInt16(M, 68), Length = BitConverter.ToUInt16(M, 70)
      Db = If(Length = 0, "master", Encoding.Unicode.GetString(M, Offset, Length * 2))
      Conn = New SqliteConnection($"Data Source={Db}.db")
      Conn.Open()
      Token(&HE3, Sub()
                    W.Write(CByte(1)) : BVarChar(Db) : BVarChar("master")
                  End Sub)
      Token(&HE3, Sub() W.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}))
      Token(&HAD, Sub()
                    W.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar("SQL Server stand-in") : W.Write(New Byte() {16, 0, 0, 0})
                  End Sub)
      Done(&HFD, 0, 0, 0)
    End Sub

    Private Function Key(Name As String) As String
      Return $"{Db}|{Name.Replace("[", "").Replace("]", "").ToLowerInvariant()}"
    End Function

    Private Sub Batch(M As Byte())
      Dim Skip = BitConverter.ToInt32(M, 0)
      Dim Sql = Encoding.Unicode.GetString(M, Skip, M.Length - Skip)
      Dim Create = Regex.Match(Sql, "^\s*CREATE\s+PROC(?:EDURE)?\s+([\w.\[\]]+).*?\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
      If Create.Success Then
        ' A second CREATE PROCEDURE for a stored name silently replaces it here, and procedures
        ' live only in this process's memory, unlike SQL Server, which rejects creating an
        ' existing name and keeps procedures in the database.
        Procs(Key(Create.Groups(1).Value)) = Create.Groups(2).Value
      Else
        RunBody(Sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), &HFD)
      End If
      Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Runs each statement of a batch or procedure body; SqlClient puts SET options right after the
    ''' command text without a ';', so they are split off first.
    ''' </summary>
    Private Sub RunBody(Sql As String, Params As Dictionary(Of String, Object), Tok As Byte)
      For Each Part In Regex.Split(Sql, "(\bSET\s+\w+\s+(?:ON|OFF)\b)", RegexOptions.IgnoreCase)
        Dim SetOption = Regex.Match(Part, "^SET\s+(\w+)\s+(ON|OFF)$", RegexOptions.IgnoreCase)
        If SetOption.Success Then
          If SetOption.Groups(1).Value.ToUpperInvariant() = "FMTONLY" Then FmtOnly = SetOption.Groups(2).Value.ToUpperInvariant() = "ON"
          Continue For
        End If
        ' Statements are split only at semicolons outside quotes and brackets, so two statements
        ' with no ';' between them run as one SQLite command, whereas SQL Server needs no
        ' separator.
        For Each Statement As Match In Regex.Matches(Part, "(?:'[^']*'|""[^""]*""|\[[^\]]*\]|[^;'""\[])+")
          If Statement.Value.Trim() <> "" Then Run(Statement.Value, Params, Tok)
        Next
      Next
    End Sub

    Private Sub Run(Sql As String, Params As Dictionary(Of String, Object), Tok As Byte)
      Dim Assign = Regex.Match(Sql, "^\s*SET\s+(@\w+)\s*=(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
      Using Cmd = Conn.CreateCommand()
        Cmd.CommandText = If(Assign.Success, "SELECT " & Assign.Groups(2).Value, Sql)
        For Each P In Params
          Cmd.Parameters.AddWithValue(P.Key, If(P.Value, DBNull.Value))
        Next
        Using R = Cmd.ExecuteReader()
          If Assign.Success Then
            Params(Assign.Groups(1).Value) = If(R.Read(), Norm(R.GetValue(0)), Nothing)
          ElseIf R.FieldCount > 0 Then
            SendRows(R, Tok)
          ElseIf Regex.IsMatch(Sql, "^\s*(INSERT|UPDATE|DELETE|REPLACE)\b", RegexOptions.IgnoreCase) Then
            Done(Tok, &H11, 0, R.RecordsAffected)
          Else
            Done(Tok, 1, 0, 0)
          End If
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Sends one result set; each column takes the type of its first non-null value, or of its
    ''' declared type when it has none.
    ''' </summary>
    Private Sub SendRows(R As SqliteDataReader, Tok As Byte)
      Dim Rows As New List(Of Object())
      While Not FmtOnly AndAlso R.Read()
        Dim Row(R.FieldCount - 1) As Object
        For i = 0 To Row.Length - 1 : Row(i) = Norm(R.GetValue(i)) : Next
        Rows.Add(Row)
      End While
      Dim Kinds(R.FieldCount - 1) As Object
      For i = 0 To Kinds.Length - 1
        For Each Row In Rows
          If Row(i) IsNot Nothing Then Kinds(i) = Row(i) : Exit For
        Next
        If Kinds(i) Is Nothing Then Kinds(i) = Declared(R.GetDataTypeName(i))
      Next
      W.Write(CByte(&H81)) : W.Write(CUShort(Kinds.Length))
      For i = 0 To Kinds.Length - 1
        W.Write(0) : W.Write(9US) : TypeInfo(Kinds(i)) : BVarChar(R.GetName(i))
      Next
      For Each Row In Rows
        W.Write(CByte(&HD1))
        For i = 0 To Row.Length - 1 : Value(Kinds(i), Row(i)) : Next
      Next
      Done(Tok, &H11, &HC1, Rows.Count)
    End Sub

    Private Shared Function Declared(Name As String) As Object
      Name = Name.ToUpperInvariant()
      If Name.Contains("INT") Then Return 0L
      If Name.Contains("REAL") OrElse Name.Contains("FLOA") OrElse Name.Contains("DOUB") Then Return 0.0
      If Name.Contains("BLOB") Then Return New Byte() {}
      Return ""
    End Function

    Private Shared Function Norm(V As Object) As Object
      Select Case True
        Case V Is Nothing OrElse TypeOf V Is DBNull : Return Nothing
        Case TypeOf V Is Boolean : Return If(CBool(V), 1L, 0L)
        Case TypeOf V Is DateTime : Return CDate(V).ToString("yyyy-MM-dd HH:mm:ss.fff")
        Case TypeOf V Is Single OrElse TypeOf V Is Double OrElse TypeOf V Is Decimal : Return CDbl(V)
        Case TypeOf V Is String OrElse TypeOf V Is Byte() : Return V
        Case Else : Return CLng(V)
      End Select
    End Function

    ''' <summary>bigint, float, varbinary(max) or nvarchar(max), after the kind of value.</summary>
    Private Sub TypeInfo(Kind As Object)
      If TypeOf Kind Is Long Then
        W.Write(New Byte() {&H26, 8})
      ElseIf TypeOf Kind Is Double Then
        W.Write(New Byte() {&H6D, 8})
      ElseIf TypeOf Kind Is Byte() Then
        W.Write(CByte(&HA5)) : W.Write(&HFFFFUS)
      Else
        W.Write(CByte(&HE7)) : W.Write(&HFFFFUS) : W.Write(Collation)
      End If
    End Sub

    Private Sub Value(Kind As Object, V As Object)
      If TypeOf Kind Is Long OrElse TypeOf Kind Is Double Then
        If V Is Nothing Then
          W.Write(CByte(0))
        Else
          W.Write(CByte(8))
          If TypeOf Kind Is Long Then W.Write(CLng(V)) Else W.Write(CDbl(V))
        End If
      ElseIf V Is Nothing Then
        W.Write(ULong.MaxValue)
      Else
        Dim Bytes As Byte() = If(TypeOf Kind Is Byte(), If(TypeOf V Is Byte(), V, Encoding.UTF8.GetBytes(CStr(V))), Encoding.Unicode.GetBytes(CStr(V)))
        W.Write(CULng(Bytes.Length))
        If Bytes.Length > 0 Then W.Write(Bytes.Length) : W.Write(Bytes)
        W.Write(0)
      End If
    End Sub

    ''' <summary>
    ''' Runs sp_executesql or a stored procedure with the RPC's parameters bound by name, then sends
    ''' the return status and each output parameter's last value.
    ''' </summary>
    Private Sub Rpc(M As Byte())
      Dim Pos = BitConverter.ToInt32(M, 0), Name As String = Nothing, Body As String = Nothing
      Dim NameLength = BitConverter.ToUInt16(M, Pos) : Pos += 2
      If NameLength = &HFFFF Then
        Pos += 2
      Else
        Name = Encoding.Unicode.GetString(M, Pos, NameLength * 2) : Pos += NameLength * 2
      End If
      Pos += 2
      Dim Params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      Dim Outputs As New List(Of KeyValuePair(Of Integer, String)), Index = 0
      While Pos < M.Length
        Dim ParamName = Encoding.Unicode.GetString(M, Pos + 1, M(Pos) * 2) : Pos += 1 + M(Pos) * 2
        Dim Status = M(Pos) : Pos += 1
        Dim V = ReadValue(M, Pos)
        If Name Is Nothing AndAlso Index < 2 Then
          If Index = 0 Then Body = CStr(V)
        Else
          Params(ParamName) = Norm(V)
          If (Status And 1) = 1 Then Outputs.Add(New KeyValuePair(Of Integer, String)(Index, ParamName))
        End If
        Index += 1
      End While
      If Name IsNot Nothing AndAlso Not Procs.TryGetValue(Key(Name), Body) Then Throw New InvalidOperationException($"Could not find stored procedure '{Name}'.")
      RunBody(Body, Params, &HFF)
      ' The return status is always 0 here, whereas SQL Server sends the value of the procedure's
      ' RETURN statement.
      W.Write(CByte(&H79)) : W.Write(0)
      For Each Output In Outputs
        Dim V = Params(Output.Value)
        W.Write(CByte(&HAC)) : W.Write(CUShort(Output.Key)) : BVarChar(Output.Value) : W.Write(CByte(1)) : W.Write(0) : W.Write(9US)
        ' Output parameters take their type from their final value (bigint, float, varbinary(max)
        ' or nvarchar(max), or bigint when null), not from their declaration as SQL Server does;
        ' @TS declared timestamp thus returns as varbinary(max).
        TypeInfo(If(V, 0L)) : Value(If(V, 0L), V)
      Next
      Done(&HFE, 0, 0, 0)
    End Sub

    Private Function ReadValue(M As Byte(), ByRef Pos As Integer) As Object
      Dim Kind = M(Pos) : Pos += 1
      Select Case Kind
        Case &H26, &H68, &H6D, &H6F
          Dim Size = M(Pos + 1) : Pos += 2
          Dim Start = Pos : Pos += Size
          If Size = 0 Then Return Nothing
          If Kind = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(M, Start)).AddMilliseconds(BitConverter.ToUInt32(M, Start + 4) * 10 / 3)
          If Kind = &H6D Then Return If(Size = 4, CDbl(BitConverter.ToSingle(M, Start)), BitConverter.ToDouble(M, Start))
          Select Case Size
            Case 1 : Return CLng(M(Start))
            Case 2 : Return CLng(BitConverter.ToInt16(M, Start))
            Case 4 : Return CLng(BitConverter.ToInt32(M, Start))
            Case Else : Return BitConverter.ToInt64(M, Start)
          End Select
        Case &H6A, &H6C
          Dim Scale = M(Pos + 2), Size = M(Pos + 3) : Pos += 4
          Dim Start = Pos : Pos += Size
          If Size = 0 Then Return Nothing
          Dim Magnitude As Double = 0
          For i = Size - 1 To 1 Step -1 : Magnitude = Magnitude * 256 + M(Start + i) : Next
          Return If(M(Start) = 1, 1, -1) * Magnitude / 10 ^ Scale
        Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
          Dim MaxSize = BitConverter.ToUInt16(M, Pos) : Pos += 2
          If Kind <> &HA5 AndAlso Kind <> &HAD Then Pos += 5
          Dim Bytes As New MemoryStream
          If MaxSize = &HFFFF Then
            If BitConverter.ToUInt64(M, Pos) = ULong.MaxValue Then Pos += 8 : Return Nothing
            Pos += 8
            Dim Chunk = BitConverter.ToInt32(M, Pos)
            While Chunk > 0
              Bytes.Write(M, Pos + 4, Chunk) : Pos += 4 + Chunk
              Chunk = BitConverter.ToInt32(M, Pos)
            End While
            Pos += 4
          Else
            Dim Size = BitConverter.ToUInt16(M, Pos) : Pos += 2
            If Size = &HFFFF Then Return Nothing
            Bytes.Write(M, Pos, Size) : Pos += Size
          End If
          If Kind = &HA5 OrElse Kind = &HAD Then Return Bytes.ToArray()
          Return If(Kind = &HA7 OrElse Kind = &HAF, Ansi, Encoding.Unicode).GetString(Bytes.ToArray())
        Case Else
          Throw New NotSupportedException($"Parameter type 0x{Kind:X2} is not supported.")
      End Select
    End Function

  End Class

End Module
