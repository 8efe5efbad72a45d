' Example: runs each job of the library once against the server named in the connection string given
' as its argument, on a table Items and a procedure AddItem that it creates, and prints what comes
' back. Run: dotnet run --project example -- "Server=127.0.0.1,14330;Database=demo;User ID=sa;Pwd=x"
Module Program

  Sub Main(args As String())
    Dim Db As New MSSqlServer
    ' Only this parse of args(0) fills DBParams, and the same raw string is reused as a connection
    ' string for the second ExecuteReader further down; with no argument, args(0) throws
    ' IndexOutOfRangeException.
    Dim Given As New SqlConnectionStringBuilder(args(0))
    Dim Params As New MSSqlServer.DBParams With {.DBServer = Given.DataSource, .DBName = Given.InitialCatalog, .DBUserName = Given.UserID, .DBUserPwd = Given.Password}
    Console.WriteLine($"VerConnection: {Db.VerConnection(Params)}")

    Using DBConn As SqlConnection = Db.OpenDBConn(Params)
      Console.WriteLine($"OpenDBConn: {DBConn.State}")
      Db.ExecuteNonQuery("DROP TABLE IF EXISTS Items", DBConn)
      ' INTEGER PRIMARY KEY, BLOB, randomblob and last_insert_rowid are SQLite forms, which the
      ' server in stubs hands to SQLite unchanged; an INSERT that leaves ID out then gets the next
      ' rowid.
      Db.ExecuteNonQuery("CREATE TABLE Items(ID INTEGER PRIMARY KEY, Name TEXT, TS BLOB)", DBConn)
      ' ID and TS come back as output parameters, and the closing SELECT is the result set that
      ' the Scalar and Reader modes below read, in ID order.
      Db.ExecuteNonQuery("CREATE PROCEDURE AddItem @Name varchar(50), @ID bigint OUTPUT, @TS timestamp OUTPUT AS " &
                         "INSERT INTO Items(Name, TS) VALUES(@Name, randomblob(8)); SET @ID = last_insert_rowid(); " &
                         "SET @TS = (SELECT TS FROM Items WHERE ID = @ID); SELECT ID, Name FROM Items ORDER BY ID", DBConn)

      Using Cmd As SqlCommand = Db.CreateCommand("INSERT INTO Items(Name) VALUES(@Name)", DBConn)
        Cmd.Parameters.AddWithValue("@Name", "first")
        Console.WriteLine($"CreateCommand: {Cmd.ExecuteNonQuery()} row(s) inserted")
      End Using

      ' Each pass adds one row, so the table then holds four: "first" plus one per mode; a fresh
      ' SqlDBStoredProc is built per pass because IDFieldValue and TimeStampFieldValue are read
      ' back from that object.
      For Each Mode In {MSSqlServer.ReturnValueType.None, MSSqlServer.ReturnValueType.Scalar, MSSqlServer.ReturnValueType.Reader}
        Dim Proc = AddItem($"by {Mode}")
        Dim Result = Db.ExecStoredProcedure(Proc, DBConn, Mode)
        ' Without MARS, SqlClient refuses other commands on DBConn while a reader is open, so the
        ' reader is drained and disposed here before the next pass reuses the connection.
        If TypeOf Result Is SqlDataReader Then
          Using Reader As SqlDataReader = Result
            Dim Count = 0
            While Reader.Read() : Count += 1 : End While
            Result = $"reader of {Count} row(s)"
          End Using
        End If
        Console.WriteLine($"ExecStoredProcedure {Mode}: {Result}, ID {Proc.IDFieldValue}, TimeStamp {Hex(Proc.TimeStampFieldValue)}")
      Next

      ' All four rows so far get upper-cased, so this prints 4 when every earlier step succeeded.
      Console.WriteLine($"ExecuteNonQuery: {Db.ExecuteNonQuery("UPDATE Items SET Name = upper(Name)", DBConn)} row(s) changed")
      Dim Schema = Db.GetTableSchema("Items", DBConn, {"ID"})
      Console.WriteLine($"GetTableSchema: {String.Join(", ", Schema.Columns.Cast(Of DataColumn).Select(Function(c) $"{c.ColumnName} {c.DataType.Name}"))}, {Schema.Rows.Count} rows, key {Schema.PrimaryKey(0).ColumnName}")
      Console.WriteLine($"GetDataTable by key name: {Rows(Db.GetDataTable("SELECT ID, Name FROM Items", DBConn, "ID"))}")
      ' "Missing" names no column; the tests expect such names to be skipped, so this prints 1.
      Dim Keyed = Db.GetDataTable("SELECT ID, Name FROM Items", DBConn, {"ID", "Missing"})
      Console.WriteLine($"GetDataTable by key names: {Keyed.PrimaryKey.Length} key column(s) of 2 names")
      Dim Proc2 = AddItem("by table")
      ' Proc2 adds a fifth row before the rows are read, and "Name DESC" orders them by the
      ' upper-cased names plus the new "by table".
      Console.WriteLine($"GetDataTable by procedure, sorted by Name DESC: {Rows(Db.GetDataTable(Proc2, DBConn, "Items", "ID", True, "Name DESC"))}")
      Dim Names = Db.GetHashTable("SELECT ID, Name FROM Items", "ID", "Name", DBConn)
      ' Hashtable keys match by Equals, and a boxed Integer 1 does not equal a boxed Long 1, so
      ' the key must be 1L to hit an ID that came back as bigint.
      Console.WriteLine($"GetHashTable: {Names.Count} entries, ID 1 = {Names(1L)}")

      Using Reader = Db.ExecuteReader("SELECT Name FROM Items WHERE ID = 1", DBConn)
        Reader.Read()
        Console.WriteLine($"ExecuteReader on a connection: {Reader(0)}")
      End Using
      ' CloseConnection makes disposing the reader close the second connection opened from the
      ' string, while DBConn stays open.
      Using Reader = Db.ExecuteReader("SELECT COUNT(*) FROM Items", args(0), CommandBehavior.CloseConnection)
        Reader.Read()
        Console.WriteLine($"ExecuteReader on a connection string: {Reader(0)}")
      End Using
      Using Reader = Db.ExecuteReader("SELECT MAX(ID) FROM Items", Params, CommandBehavior.CloseConnection)
        Reader.Read()
        Console.WriteLine($"ExecuteReader on DBParams: {Reader(0)}")
      End Using
      Console.WriteLine($"ExecuteScalar: {Db.ExecuteScalar("SELECT COUNT(*) FROM Items", DBConn)} items")

      ' With IDs 1, 3, 4 and 5 left, the tests expect GetID to return the first gap, 2.
      Using Cmd As SqlCommand = Db.CreateCommand("DELETE FROM Items WHERE ID = @ID", DBConn)
        Cmd.Parameters.AddWithValue("@ID", 2)
        Cmd.ExecuteNonQuery()
      End Using
      Console.WriteLine($"GetID after deleting ID 2: {Db.GetID(DBConn, "Items", "ID")}")
    End Using
  End Sub

  Function AddItem(Name As String) As MSSqlServer.SqlDBStoredProc
    ' "TS" and "@ID" match the timestamp and ID field names given to the constructor, so the tests
    ' expect both to be sent as output; ParamValues must pair one to one with ParamNames.
    Return New MSSqlServer.SqlDBStoredProc("AddItem", "TS", "@ID") With {.ParamNames = {"Name", "@ID", "TS"}, .ParamValues = {Name, 0L, Nothing}}
  End Function

  Function Hex(Value As Object) As String
    ' A byte array prints as dash-separated hex pairs such as "0A-FF-…"; any other value prints in
    ' parentheses, and Nothing as "(Nothing)".
    Return If(TypeOf Value Is Byte(), BitConverter.ToString(Value), $"({If(Value, "Nothing")})")
  End Function

  Function Rows(Table As DataTable) As String
    ' Rows are separated by "; " and values within a row by spaces, e.g. "1 FIRST; 3 BY SCALAR".
    Return String.Join("; ", Table.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
  End Function

End Module
