' Tests of the library's jobs and of the rules they rest on, run against the SQL Server stand-in
' from stubs/, which they start on a free port of this machine.
Public Class MSSqlServerTests

  ''' <summary>
  ''' Shared initializers run once, in textual order, so the server is started on first use of the
  ''' class and Port is set before ConnString reads it.
  ''' </summary>
  Private Shared ReadOnly Port As Integer = StartStandIn()
  Private Shared ReadOnly ConnString As String = $"Server=127.0.0.1,{Port};Database=tests;User ID=sa;Pwd=secret"
  Private ReadOnly Db As New MSSqlServer

  Private Shared Function FreePort() As Integer
    ' Port 0 asks the OS for any free port; stopping the listener releases it for the server to
    ' bind.
    Dim Probe As New TcpListener(IPAddress.Loopback, 0)
    Probe.Start()
    FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
    Probe.Stop()
  End Function

  Private Shared Function StartStandIn() As Integer
    Dim Free = FreePort()
    ' The server opens <Database>.db in the working folder, so Database=tests means tests.db;
    ' deleting it before the server starts gives every run an empty database.
    File.Delete("tests.db")
    Call New Thread(Sub() SqlServerStandIn.Program.Main({Free.ToString()})) With {.IsBackground = True}.Start()
    ' Polls every 50 ms until a TCP connect succeeds, and only then hands back the port; it never
    ' gives up if nothing starts listening.
    Do
      Try
        Using Client As New TcpClient("127.0.0.1", Free)
        End Using
        Return Free
      Catch ex As SocketException
        Thread.Sleep(50)
      End Try
    Loop
  End Function

  ''' <summary>
  ''' Server is overridden to aim at a port with no listener, and Pwd to plant a password that can
  ''' be searched for in the log.
  ''' </summary>
  Private Shared Function Params(Optional Server As String = Nothing, Optional Pwd As String = "secret") As MSSqlServer.DBParams
    Return New MSSqlServer.DBParams With {.DBServer = If(Server, $"127.0.0.1,{Port}"), .DBName = "tests", .DBUserName = "sa", .DBUserPwd = Pwd}
  End Function

  ''' <summary>Makes table Name(ID, Name, TS) afresh, with one row Ni per ID i, on a new open connection.</summary>
  Private Function NewTable(Name As String, ParamArray IDs As Integer()) As SqlConnection
    ' The caller owns and must dispose the returned open connection; every test shares tests.db,
    ' which is why each uses its own table name and drops it first.
    Dim Conn = Db.OpenDBConn(ConnString)
    Db.ExecuteNonQuery($"DROP TABLE IF EXISTS {Name}", Conn)
    Db.ExecuteNonQuery($"CREATE TABLE {Name}(ID INTEGER PRIMARY KEY, Name TEXT, TS BLOB)", Conn)
    For Each ID In IDs
      Using Cmd = Db.CreateCommand($"INSERT INTO {Name}(ID, Name) VALUES(@ID, @Name)", Conn)
        Cmd.Parameters.AddWithValue("@ID", ID)
        Cmd.Parameters.AddWithValue("@Name", $"N{ID}")
        Cmd.ExecuteNonQuery()
      End Using
    Next
    Return Conn
  End Function

  ''' <summary>Stores procedure Add{Table}, which adds a row and hands back its ID and timestamp.</summary>
  Private Function AddProc(Conn As SqlConnection, Table As String, Name As String) As MSSqlServer.SqlDBStoredProc
    ' Called twice for one table (as in the Scalar/Reader test), the second CREATE replaces the
    ' first in the server in stubs instead of failing.
    Db.ExecuteNonQuery($"CREATE PROCEDURE Add{Table} @Name varchar(50), @ID bigint OUTPUT, @TS timestamp OUTPUT AS " &
                       $"INSERT INTO {Table}(Name, TS) VALUES(@Name, randomblob(8)); SET @ID = last_insert_rowid(); " &
                       $"SET @TS = (SELECT TS FROM {Table} WHERE ID = @ID); SELECT ID, Name FROM {Table} ORDER BY ID", Conn)
    Return New MSSqlServer.SqlDBStoredProc($"Add{Table}", "TS", "@ID") With {.ParamNames = {"Name", "@ID", "TS"}, .ParamValues = {Name, 0L, Nothing}}
  End Function

  <Fact>
  Public Sub OpenDBConn_OpensFromDBParams()
    Using Conn = Db.OpenDBConn(Params())
      Assert.Equal(ConnectionState.Open, Conn.State)
      Assert.Equal(Of Object)(1L, Db.ExecuteScalar("SELECT 1", Conn))
    End Using
  End Sub

  <Fact>
  Public Sub VerConnection_TrueWhenServerAnswers_FalseAndLoggedWhereNothingListens()
    Assert.True(Db.VerConnection(Params()))
    ' The freed port has no listener; ConnString caches the first string it builds (see the
    ' DBParams test), so calling it here fixes the arguments for this DBParams' later calls.
    Dim Dead = Params($"127.0.0.1,{FreePort()}"), Errors As New StringWriter, Old = Console.Error
    Dead.ConnString(200, 2)
    ' Log writes EventLog entries to standard error, so it is redirected to capture them and
    ' restored in Finally even when the assert fails; "Exception" is the level name written.
    Console.SetError(Errors)
    Try
      Assert.False(Db.VerConnection(Dead))
    Finally
      Console.SetError(Old)
    End Try
    Assert.Contains("Exception", Errors.ToString())
  End Sub

  <Fact>
  Public Sub CreateCommand_RunsParameterizedCommandOnNewConnection()
    ' NewTable's connection is disposed at once, because CreateCommand with a string opens its own
    ' connection, closed at the end.
    NewTable("Created").Dispose()
    Using Cmd = Db.CreateCommand("INSERT INTO Created(Name) VALUES(@Name)", ConnString)
      Cmd.Parameters.AddWithValue("@Name", "Ann")
      Assert.Equal(1, Cmd.ExecuteNonQuery())
      Assert.Equal("Ann", CStr(Db.ExecuteScalar("SELECT Name FROM Created", Cmd.Connection)))
      Cmd.Connection.Close()
    End Using
  End Sub

  <Fact>
  Public Sub ExecStoredProcedure_CopiesOutputIdAndTimestampBack()
    Using Conn = NewTable("Proc", 1, 2)
      Dim Proc = AddProc(Conn, "Proc", "Bob")
      Assert.Equal(Of Object)(1, Db.ExecStoredProcedure(Proc, Conn, MSSqlServer.ReturnValueType.None))
      ' Rows 1 and 2 exist, so the inserted row gets rowid 3, which must be copied back into
      ' IDFieldValue.
      Assert.Equal(3L, Proc.IDFieldValue)
      Dim Stamp As Byte() = Proc.TimeStampFieldValue
      Assert.Equal(8, Stamp.Length)
      Assert.Equal(Of Byte())(Db.ExecuteScalar("SELECT TS FROM Proc WHERE Name = 'Bob'", Conn), Stamp)
    End Using
  End Sub

  <Fact>
  Public Sub ExecStoredProcedure_ScalarGivesFirstValue_ReaderGivesRows()
    Using Conn = NewTable("Modes", 5)
      ' Scalar gives the first column of the first row of the closing SELECT, ordered by ID, so 5
      ' (the seeded row) rather than the new ID 6.
      Assert.Equal(Of Object)(5L, Db.ExecStoredProcedure(AddProc(Conn, "Modes", "A"), Conn, MSSqlServer.ReturnValueType.Scalar))
      Using Reader As SqlDataReader = Db.ExecStoredProcedure(AddProc(Conn, "Modes", "B"), Conn, MSSqlServer.ReturnValueType.Reader)
        Dim Names As New List(Of String)
        While Reader.Read() : Names.Add(Reader("Name")) : End While
        ' Row A was added by the Scalar call and B by this one, so the reader sees three rows in
        ' ID order.
        Assert.Equal({"N5", "A", "B"}, Names)
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub ExecStoredProcedure_ThrowsWhenCheckFails()
    Using Conn = Db.OpenDBConn(ConnString)
      ' A missing procedure name and three names against two values are both expected to fail as
      ' ArgumentException.
      Assert.Throws(Of ArgumentException)(Function() Db.ExecStoredProcedure(New MSSqlServer.SqlDBStoredProc(Nothing), Conn, MSSqlServer.ReturnValueType.None))
      Dim Uneven As New MSSqlServer.SqlDBStoredProc("P") With {.ParamNames = {"A", "B", "C"}, .ParamValues = {1, 2}}
      Assert.Throws(Of ArgumentException)(Function() Db.ExecStoredProcedure(Uneven, Conn, MSSqlServer.ReturnValueType.None))
    End Using
  End Sub

  <Fact>
  Public Sub Params_SizesStringsAndMarksIdAndTimestampAsOutput()
    Dim Proc As New MSSqlServer.SqlDBStoredProc("P", "TS", "@ID") With {.ParamNames = {"Name", "@ID", "TS"}, .ParamValues = {"abc", 0L, Nothing}}
    Proc.Check()
    Dim P = Proc.Params().Cast(Of SqlParameter).ToArray()
    ' "abc" becomes VarChar with Size 3, its length; 0L becomes BigInt; the TS field becomes
    ' Timestamp, and its name gains the '@' prefix.
    Assert.Equal({SqlDbType.VarChar, SqlDbType.BigInt, SqlDbType.Timestamp}, P.Select(Function(x) x.SqlDbType))
    Assert.Equal(3, P(0).Size)
    Assert.Equal({ParameterDirection.Input, ParameterDirection.Output, ParameterDirection.Output}, P.Select(Function(x) x.Direction))
    Assert.Equal("@TS", P(2).ParameterName)
  End Sub

  <Fact>
  Public Sub GetTableSchema_LoadsColumnsWithoutRowsAndGivenKey()
    Using Conn = NewTable("Schema", 1, 2)
      Dim Schema = Db.GetTableSchema("Schema", Conn, {"Name"})
      ' With no rows sent, the server in stubs types columns from their declared SQLite types:
      ' INTEGER to Int64, TEXT to String, BLOB to Byte[].
      Assert.Equal({"ID Int64", "Name String", "TS Byte[]"}, Schema.Columns.Cast(Of DataColumn).Select(Function(c) $"{c.ColumnName} {c.DataType.Name}"))
      Assert.Empty(Schema.Rows)
      Assert.Equal({Schema.Columns("Name")}, Schema.PrimaryKey)
    End Using
  End Sub

  <Fact>
  Public Sub GetDataTable_ByKeyName()
    Using Conn = NewTable("ByKey", 1, 2)
      Dim Table = Db.GetDataTable("SELECT ID, Name FROM ByKey", Conn, "ID", DataTableName:="Keyed")
      Assert.Equal("Keyed", Table.TableName)
      ' The key column holds Int64, so Find needs 2L; an Integer 2 would not match.
      Assert.Equal("N2", CStr(Table.Rows.Find(2L)("Name")))
    End Using
  End Sub

  <Fact>
  Public Sub GetDataTable_ByKeyNames_SkipsNamesNotFound()
    Using Conn = NewTable("ByKeys", 1, 2)
      ' "Missing" comes first and is skipped, leaving ID as the only key column.
      Dim Table = Db.GetDataTable("SELECT ID, Name FROM ByKeys", Conn, {"Missing", "ID"})
      Assert.Equal(2, Table.Rows.Count)
      Assert.Equal({Table.Columns("ID")}, Table.PrimaryKey)
    End Using
  End Sub

  <Fact>
  Public Sub GetDataTable_ByProcedure_SortedAndEditable()
    Using Conn = NewTable("ByProc", 1)
      Dim Table = Db.GetDataTable(AddProc(Conn, "ByProc", "Zed"), Conn, "Items", "ID", True, "Name DESC")
      ' "Name DESC" puts Zed before N1 even though N1 has the lower ID.
      Assert.Equal({"Zed", "N1"}, Table.Rows.Cast(Of DataRow).Select(Function(r) r("Name")))
      Assert.DoesNotContain(Table.Columns.Cast(Of DataColumn), Function(c) c.ReadOnly)
    End Using
  End Sub

  <Fact>
  Public Sub GetHashTable_MapsKeyToValue()
    Using Conn = NewTable("Hash", 1, 2)
      Dim Hash = Db.GetHashTable("SELECT ID, Name FROM Hash", "ID", "Name", Conn)
      Assert.Equal(2, Hash.Count)
      Assert.Equal("N2", CStr(Hash(2L)))
    End Using
  End Sub

  <Fact>
  Public Sub ExecuteReader_OnConnection_LeavesItOpen()
    Using Conn = NewTable("ReadConn", 1, 2)
      Using Reader = Db.ExecuteReader("SELECT Name FROM ReadConn ORDER BY ID", Conn)
        Assert.True(Reader.Read())
        Assert.Equal("N1", Reader.GetString(0))
      End Using
      ' A reader on a passed connection must leave it open, unlike the CloseConnection cases
      ' below.
      Assert.Equal(ConnectionState.Open, Conn.State)
    End Using
  End Sub

  <Fact>
  Public Sub ExecuteReader_OnConnectionString()
    NewTable("ReadString", 4).Dispose()
    Using Reader = Db.ExecuteReader("SELECT Name FROM ReadString", ConnString, CommandBehavior.CloseConnection)
      Assert.True(Reader.Read())
      Assert.Equal("N4", Reader.GetString(0))
    End Using
  End Sub

  <Fact>
  Public Sub ExecuteReader_OnDBParams()
    NewTable("ReadParams", 6).Dispose()
    Using Reader = Db.ExecuteReader("SELECT Name FROM ReadParams", Params(), CommandBehavior.CloseConnection)
      Assert.True(Reader.Read())
      Assert.Equal("N6", Reader.GetString(0))
    End Using
  End Sub

  <Fact>
  Public Sub ExecuteScalar_GivesFirstValue()
    Using Conn = NewTable("Scalar", 1, 2, 3)
      Assert.Equal(Of Object)(3L, Db.ExecuteScalar("SELECT COUNT(*) FROM Scalar", Conn))
    End Using
  End Sub

  <Fact>
  Public Sub ExecuteNonQuery_OpensClosedConnectionAndLogs()
    Using Conn = NewTable("NonQuery", 1, 2)
      ' Closing first checks that ExecuteNonQuery opens the connection itself; both rows are
      ' updated, so 2.
      Conn.Close()
      Assert.Equal(2, Db.ExecuteNonQuery("UPDATE NonQuery SET Name = upper(Name)", Conn))
      Assert.Equal(ConnectionState.Open, Conn.State)
      ' The log file is shared by all tests and runs, so only containment can be checked.
      Assert.Contains("Debug ExecuteNonQuery: UPDATE NonQuery", File.ReadAllText(Log.FilePath))
    End Using
  End Sub

  <Fact>
  Public Sub GetID_FindsFirstGap()
    Using Conn = NewTable("Gap", 1, 3)
      ' IDs 1 and 3 leave 2 free; the next test covers no gap (1, 2, 3 gives 4) and an empty table
      ' (gives 1).
      Assert.Equal(2, Db.GetID(Conn, "Gap", "ID"))
    End Using
  End Sub

  <Fact>
  Public Sub GetID_FollowsLastIdWithoutGap_AndStartsAtOneOnEmptyTable()
    Using Conn = NewTable("NoGap", 1, 2, 3)
      Assert.Equal(4, Db.GetID(Conn, "NoGap", "ID"))
    End Using
    Using Conn = NewTable("Empty")
      Assert.Equal(1, Db.GetID(Conn, "Empty", "ID"))
    End Using
  End Sub

  <Fact>
  Public Sub DBParams_CachesFirstStringAndHidesPassword()
    ' A Guid makes the password unique, so finding it in the shared log could only come from this
    ' test.
    Dim Pwd = $"pw{Guid.NewGuid():N}", P = Params(Pwd:=Pwd)
    Dim First = P.ConnString(10, 5)
    P.DBName = "other"
    ' Changing DBName and passing other arguments still returns the first string, proving it is
    ' cached.
    Assert.Equal(First, P.ConnString(20, 9))
    Assert.Contains("Max Pool Size=10", First)
    Assert.Contains(Pwd, First)
    Dim Logged = File.ReadAllText(Log.FilePath)
    Assert.Contains("Password=*****", Logged)
    Assert.DoesNotContain(Pwd, Logged)
  End Sub

  <Fact>
  Public Sub BadTableName_ThrowsSqlException()
    Using Conn = Db.OpenDBConn(ConnString)
      Dim ex = Assert.Throws(Of SqlException)(Function() Db.GetDataTable("SELECT * FROM Nowhere", Conn, "ID"))
      ' The server in stubs passes SQLite's error text through, so the message is SQLite's "no
      ' such table".
      Assert.Contains("no such table: Nowhere", ex.Message)
    End Using
  End Sub

End Class
