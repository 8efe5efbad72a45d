' Wraps System.Data.SqlClient calls so callers can open and test connections, build commands, run
' text queries or stored procedures, and load results into DataTables or a Hashtable. Connection
' strings come either as plain strings or from an IDBParams, whose DBParams implementation here
' builds one string per instance and caches it. A stored procedure call is described by a
' SqlDBStoredProc: Check validates its paired name and value arrays, Params turns them into
' SqlParameters, and ExecStoredProcedure copies output ID and timestamp values back onto that same
' object. No method that takes a SqlConnection disposes it, and readers handed back must be closed
' by the caller.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Sydadex.Shared

''' <summary>
''' Holds no fields of its own; each member works only on the connection, strings and objects passed
''' in, so one instance can serve many calls.
''' </summary>
Public Class MSSqlServer

#Region " DB Connection "

  ''' <summary>
  ''' Returns an already opened connection that the caller owns and must close or dispose; a bad
  ''' string or an unreachable server throws here from Open.
  ''' </summary>
  Public Function OpenDBConn(ConnectionString As String) As SqlConnection
    Dim DBConn As New SqlConnection(ConnectionString)
    DBConn.Open()
    Return DBConn
  End Function

  ''' <summary>
  ''' With the DBParams class below, PoolSize and ConnTimeOut reach the string only on the first
  ''' ConnString call for that instance, because the built string is cached and later values are
  ''' ignored.
  ''' </summary>
  Public Function OpenDBConn(DBParams As IDBParams, Optional PoolSize As Short = 400, Optional ConnTimeOut As Short = 120) As SqlConnection
    Return OpenDBConn(DBParams.ConnString(PoolSize, ConnTimeOut))
  End Function

  ''' <summary>
  ''' Tests the settings by opening a throwaway connection with pool size 200 and a 60 second
  ''' connect timeout; any failure is logged to the event log and returned as False instead of
  ''' thrown.
  ''' </summary>
  Public Function VerConnection(DBParams As IDBParams) As Boolean
    Dim DBConn As SqlConnection = Nothing
    VerConnection = False

    Try
      DBConn = OpenDBConn(DBParams.ConnString(200, 60))
      VerConnection = Not DBConn Is Nothing AndAlso
                       DBConn.State = ConnectionState.Open
    Catch ex As Exception
      Log.WriteLog(Log.LevelType.Exception, Log.LoggerType.EventLog, Nothing, ex, Nothing)
      Return False
    Finally
      ' Runs on both paths, including after the Return in Catch, so the test connection never
      ' outlives the call; the null check covers a failure before OpenDBConn returned.
      DBConn?.Dispose()
    End Try

  End Function

#End Region

#Region " Command "

  ''' <summary>
  ''' Ritorna un SqlCommand inizializzato con la stringa di connessione e la query sql
  ''' </summary>
  Public Function CreateCommand(ByVal cmdText As String, ByVal ConnectionString As String, Optional ByVal Type As CommandType = CommandType.Text, Optional Timeout As Integer = 360) As SqlCommand
    ' Opens a new connection for the command; disposing the command does not close it, so the
    ' caller must close Cmd.Connection.
    Return CreateCommand(cmdText, OpenDBConn(ConnectionString), Type, Timeout)
  End Function

  ''' <summary>
  ''' Ritorna un SqlCommand inizializzato con la stringa di connessione e la query sql e che utilizza i params previsti.
  ''' </summary>
  Public Function CreateCommand(ByVal cmdText As String, DBParams As IDBParams, Optional ByVal Type As CommandType = CommandType.Text, Optional Timeout As Integer = 360) As SqlCommand
    ' Builds the string with pool size 200 and connect timeout 60 and then goes through the
    ' overload above, so this also opens a new connection.
    Return CreateCommand(cmdText, DBParams.ConnString(200, 60), Type, Timeout)
  End Function

  ''' <summary>
  ''' Ritorna un SqlCommand inizializzato dalla SqlConnection e dall'sql
  ''' </summary>
  Public Function CreateCommand(ByVal cmdText As String, DBConn As SqlConnection, Optional ByVal Type As CommandType = CommandType.Text, Optional Timeout As Integer = 360) As SqlCommand
    ' Does not open DBConn, which must be open before the command runs; Timeout is in seconds and
    ' defaults to 360 rather than the SqlCommand default of 30.
    Return New SqlCommand(cmdText, DBConn) With {
            .CommandType = Type,
            .CommandTimeout = Timeout
        }
  End Function

#End Region

#Region " SP "

  ''' <summary>
  ''' Chooses which Execute call ExecStoredProcedure makes and so what its Object result holds: the
  ''' first column of the first row, an open SqlDataReader, or the affected row count.
  ''' </summary>
  Enum ReturnValueType
    None
    Scalar
    Reader
  End Enum

  Function ExecStoredProcedure(ByRef SPProperty As SqlDBStoredProc, ByVal DBConn As SqlConnection, ByVal ReturnValueType As ReturnValueType, Optional ByVal CmdTimeOut As Integer = 360) As Object

    ' Check also replaces null arrays and names with empty ones, which Params relies on; a missing
    ' procedure name or arrays of different length stop the call here.
    If Not SPProperty.Check() Then Throw New ArgumentException("Check non superato.", "SPProperty")

    ' Only a Closed connection is opened, and it is left open afterwards so that a returned reader
    ' can still read from it.
    If DBConn.State = ConnectionState.Closed Then DBConn.Open()

    Using Cmd As SqlCommand = CreateCommand(SPProperty.StoredProcName, DBConn, CommandType.StoredProcedure, CmdTimeOut)

      ' Params builds new SqlParameter objects on every call, so the ones added here belong only
      ' to this command.
      Dim Parameters As Collection(Of DbParameter) = SPProperty.Params
      If Parameters.Count > 0 Then
        Cmd.Parameters.AddRange(Parameters.ToArray)
      End If

      'Esegue la SP
      Select Case ReturnValueType
        Case ReturnValueType.Scalar 'esegue la SP 'SELECT COUNT...'
          ExecStoredProcedure = Cmd.ExecuteScalar
        Case ReturnValueType.Reader 'ritorna un SqlDataReader associato alla SP ('SELECT usergroup...')  
          ' The reader goes back to the caller, who must close it; with the default behavior,
          ' closing it leaves DBConn open.
          ExecStoredProcedure = Cmd.ExecuteReader
        Case Else 'esegue la SP 'UPDATE...' o 'INSERT...' o 'DELETE...'
          ExecStoredProcedure = Cmd.ExecuteNonQuery
      End Select

      ' Output values are read from the command's parameters after execution, looked up by
      ' IDFieldName as stored; Params gives that parameter Output direction only when the name
      ' equals its '@'-prefixed ParameterName.
      If SPProperty.NeedIDFieldValue Then SPProperty.IDFieldValue = CType(Cmd.Parameters.Item(SPProperty.IDFieldName).Value, Long)
      ' The timestamp stays an Object as returned; CreateParameterTimestamp has already given
      ' TimeStampFieldName its '@' prefix when it built this parameter.
      If SPProperty.NeedTimeStampFieldValue Then SPProperty.TimeStampFieldValue = Cmd.Parameters.Item(SPProperty.TimeStampFieldName).Value

    End Using

  End Function

#End Region

#Region " DataTable "

  ''' <summary>
  ''' Loads only the column layout, no rows, by reading the schema of a SELECT over the whole table;
  ''' TableName goes into the SQL text as given, and the adapter opens and closes DBConn itself if
  ''' it is closed.
  ''' </summary>
  Public Function GetTableSchema(TableName As String, DBConn As SqlConnection, Optional PrimaryKeyColumnsName As String() = Nothing) As DataTable
    Dim results As New DataTable()

    Using da As New SqlDataAdapter($"SELECT * FROM {TableName}", DBConn)
      da.FillSchema(results, SchemaType.Mapped)
    End Using

    ' Given key names replace whatever primary key the schema load set, in the order listed,
    ' matched by name against the loaded columns.
    If Not PrimaryKeyColumnsName Is Nothing AndAlso PrimaryKeyColumnsName.Length > 0 Then
      Dim Columns(PrimaryKeyColumnsName.GetUpperBound(0)) As DataColumn
      For i = 0 To PrimaryKeyColumnsName.GetUpperBound(0)
        Columns(i) = results.Columns(PrimaryKeyColumnsName(i))
      Next
      results.PrimaryKey = Columns
    End If

    Return results
  End Function

  ''' <summary>
  ''' Ritorna un DataTable con i dati e lo schema ottenuti dalla query
  ''' </summary>
  ''' <param name="CmdText">Query sql da eseguire.</param>
  ''' <param name="DBConn">Connessione al DB da utilizzare.</param>
  ''' <param name="PrimaryKeyColumnName">Indica il nome del campo chiave primaria.
  ''' <remarks>Se si usa una SP non passare uno '*' come select ma una select che ritorni i campi specifici.</remarks></param>
  ''' <param name="CommandTimeOut">Timeout del comando prima del quale va in errore.</param>
  ''' <param name="DataTableName">Nome da attribuire al DataTable generato</param>
  Public Function GetDataTable(CmdText As String, DBConn As SqlConnection, Optional ByVal PrimaryKeyColumnName As String = Nothing, Optional CommandTimeOut As Integer = 360, Optional DataTableName As String = Nothing) As DataTable
    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.FileSystem, $"GetDataTable: {CmdText}", Nothing, Nothing)

    GetDataTable = New DataTable
    ' BeginLoadData turns off notifications, index upkeep and constraints while Fill adds rows;
    ' EndLoadData turns them back on and can throw if the loaded rows break a constraint.
    GetDataTable.BeginLoadData()

    ' The adapter opens DBConn if it is closed and closes it again afterwards, so both an open and
    ' a closed connection work.
    Using da As New SqlDataAdapter(CmdText, DBConn)
      da.SelectCommand.CommandTimeout = CommandTimeOut
      ' Fill the DataTable with the records returned by the query.
      da.Fill(GetDataTable)
    End Using

    GetDataTable.EndLoadData()

    ' A whitespace-only name counts as none; because the key is set after loading, duplicate
    ' values in that column make this assignment throw.
    If Not PrimaryKeyColumnName Is Nothing AndAlso Not PrimaryKeyColumnName.Trim.Equals(String.Empty) Then
      GetDataTable.PrimaryKey = New DataColumn() {GetDataTable.Columns(PrimaryKeyColumnName)}
    End If

    If String.IsNullOrEmpty(DataTableName) = False Then
      GetDataTable.TableName = DataTableName
    End If
  End Function

  ''' <summary>
  ''' Ritorna un DataTable con i dati e lo schema ottenuti dalla query
  ''' </summary>
  ''' <param name="CmdText">Query sql da eseguire.</param>
  ''' <param name="DBConn">Connessione al DB da utilizzare.</param>
  ''' <param name="PrimaryKeyColumnsName">Specifica il nome delle colonne da usare come chiave primaria.
  ''' <remarks>Se si usa una SP non passare uno '*' come select ma una select che ritorni i campi specifici.</remarks></param>
  ''' <param name="CommandTimeOut">Timeout del comando prima del quale va in errore.</param>
  ''' <param name="DataTableName">Nome da attribuire al DataTable generato</param>
  Public Function GetDataTable(CmdText As String, DBConn As SqlConnection, ByVal PrimaryKeyColumnsName() As String, Optional CommandTimeOut As Integer = 360, Optional DataTableName As String = Nothing) As DataTable
    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.FileSystem, $"GetDataTable: {CmdText}", Nothing, Nothing)

    GetDataTable = New DataTable
    GetDataTable.BeginLoadData()

    Using da As New SqlDataAdapter(CmdText, DBConn)
      da.SelectCommand.CommandTimeout = CommandTimeOut
      da.Fill(GetDataTable)
    End Using

    GetDataTable.EndLoadData()

    ' Unlike the single-key overload, names not found in the loaded columns are skipped: with
    ' names {"ID","X","Code"} and no X column the key becomes {ID, Code}, and if none match the
    ' key is an empty array.
    If Not PrimaryKeyColumnsName Is Nothing AndAlso PrimaryKeyColumnsName.Length > 0 Then
      Dim Columns As DataColumn() = {}
      For i As Int32 = 0 To PrimaryKeyColumnsName.GetUpperBound(0)
        If GetDataTable.Columns.IndexOf(PrimaryKeyColumnsName(i)) <> -1 Then
          ' Columns starts empty with upper bound -1, so each ReDim grows it by one and the found
          ' column goes into the new last slot.
          ReDim Preserve Columns(Columns.GetUpperBound(0) + 1)
          Columns(Columns.GetUpperBound(0)) = GetDataTable.Columns(PrimaryKeyColumnsName(i))
        End If
      Next
      GetDataTable.PrimaryKey = Columns
    End If

    If String.IsNullOrEmpty(DataTableName) = False Then
      GetDataTable.TableName = DataTableName
    End If

  End Function

  Public Function GetDataTable(ByRef SPProperty As SqlDBStoredProc, ByVal DBConn As SqlConnection, Optional DataTableName As String = Nothing,
                                  Optional PrimaryKeyColumnName As String = Nothing, Optional RemoveColReadOnly As Boolean = True, Optional Sort As String = Nothing) As DataTable
    GetDataTable = New DataTable
    GetDataTable.BeginLoadData()
    ' Runs the procedure through ExecStoredProcedure in Reader mode with a 360 second timeout, so
    ' output ID and timestamp values are copied onto SPProperty the same way; DBConn stays open
    ' after the reader is closed.
    Using Reader As SqlDataReader = ExecStoredProcedure(SPProperty, DBConn, ReturnValueType.Reader, 360)
      GetDataTable.Load(Reader)
    End Using
    GetDataTable.EndLoadData()

    ' Load can mark columns read-only from the reader's schema; clearing the flag on every column
    ' lets callers edit the loaded rows.
    If RemoveColReadOnly Then
      Dim i As Int32
      For i = 0 To GetDataTable.Columns.Count - 1
        GetDataTable.Columns(i).ReadOnly = False
      Next
    End If

    If String.IsNullOrEmpty(DataTableName) = False Then GetDataTable.TableName = DataTableName

    If String.IsNullOrEmpty(PrimaryKeyColumnName) = False Then
      GetDataTable.PrimaryKey = New DataColumn() {GetDataTable.Columns(PrimaryKeyColumnName)}
    End If

    ' With a Sort expression such as "Name DESC" the result is a new sorted copy taken from the
    ' default view rather than the loaded table; without one, the loaded table itself is returned.
    If String.IsNullOrEmpty(Sort) = False Then
      GetDataTable.DefaultView.Sort = Sort
      Return GetDataTable.DefaultView.ToTable()
    End If
  End Function

#End Region

#Region " Hashtable "

  ''' <summary>
  ''' The connection must already be open, since ExecuteReader does not open it; each row adds one
  ''' entry from the two named columns, a repeated key makes Add throw, and DBNull values are stored
  ''' as they are.
  ''' </summary>
  Public Function GetHashTable(CmdText As String, KeyField As String, ValueField As String, DBConn As SqlConnection) As Hashtable
    Dim Reader As SqlDataReader = ExecuteReader(CmdText, DBConn, CommandBehavior.Default, 360)

    GetHashTable = New Hashtable
    While Reader.Read
      GetHashTable.Add(Reader(KeyField), Reader(ValueField))
    End While
    Reader.Close()
  End Function

#End Region

#Region " Execute "

  ''' <summary>
  ''' Requires an open connection; the command is disposed on return but its reader stays open, and
  ''' closing that reader also closes DBConn only when Behavior includes
  ''' CommandBehavior.CloseConnection.
  ''' </summary>
  Public Function ExecuteReader(CmdText As String, DBConn As SqlConnection, Optional Behavior As CommandBehavior = CommandBehavior.Default, Optional CommandTimeOut As Int32 = 360) As SqlDataReader
    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.FileSystem, $"ExecuteReader: {CmdText}", Nothing, Nothing)

    Using Cmd As New SqlCommand(CmdText, DBConn)
      Cmd.CommandTimeout = CommandTimeOut
      ExecuteReader = Cmd.ExecuteReader(Behavior)
    End Using
  End Function

  Public Function ExecuteReader(CmdText As String, ConnectionString As String, Optional Behavior As CommandBehavior = CommandBehavior.Default) As SqlDataReader
    ' The freshly opened connection is referenced only by the reader, so passing
    ' CommandBehavior.CloseConnection lets closing the reader close it too.
    Return ExecuteReader(CmdText, OpenDBConn(ConnectionString), Behavior, 360)
  End Function

  Public Function ExecuteReader(CmdText As String, DBParams As IDBParams, Optional Behavior As CommandBehavior = CommandBehavior.Default) As SqlDataReader
    ' Uses pool size 200 and connect timeout 60, then the string overload, so it also opens a new
    ' connection.
    Return ExecuteReader(CmdText, DBParams.ConnString(200, 60), Behavior)
  End Function

  ''' <summary>
  ''' Needs an open connection and keeps the SqlCommand default timeout of 30 seconds; returns the
  ''' first column of the first row, or Nothing when there are no rows.
  ''' </summary>
  Public Function ExecuteScalar(CmdText As String, DBConn As SqlConnection) As Object
    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.FileSystem, $"ExecuteScalar: {CmdText}", Nothing, Nothing)

    Using Cmd As New SqlCommand(CmdText, DBConn)
      Return Cmd.ExecuteScalar
    End Using

  End Function

  Public Function ExecuteNonQuery(CmdText As String, DBConn As SqlConnection, Optional Timeout As Integer = 30) As Integer
    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.FileSystem, $"ExecuteNonQuery: {CmdText}", Nothing, Nothing)

    ' Unlike ExecuteScalar and ExecuteReader, this opens a Closed connection itself and leaves it
    ' open; it returns the number of rows affected, or -1 for statements that report none.
    If DBConn.State = ConnectionState.Closed Then DBConn.Open()
    Return (New SqlCommand(CmdText, DBConn) With {.CommandTimeout = Timeout}).ExecuteNonQuery
  End Function

#End Region

#Region " ID "

  ''' <summary>
  ''' Ottiene un identificativo progressivo per una tabella anche se manca un ID.
  ''' </summary>
  ''' <param name="DBConn">Connessione al db su cui verrà fatta la ricerca.</param>
  ''' <param name="TableName">Nome della tabella da iterare per l'ottenimento dell'ID.</param>
  ''' <param name="IDFieldName">Nome del campo chiave.</param>
  ''' <returns>Il primo ID mancante nella sequenza.</returns>
  ''' <remarks>Se non vengono trovati ID tra due record verrà ritornato il primo ID disponibile subito dopo (minimo incremento 1)</remarks>
  Function GetID(ByVal DBConn As SqlConnection, ByVal TableName As String, ByVal IDFieldName As String) As Integer
    ' Walks the IDs in ascending order from an assumed previous value of 0 and stops at the first
    ' jump greater than 1: for 1,2,3,5 reading 5 gives 5-3 = 2 and 4 is returned; 1,2,3 gives 4,
    ' an empty table 1, and IDs starting at 3 give 1, while equal IDs differ by 0 and do not stop
    ' the walk.
    Dim ProgIDX As Int32
    ' Both names go into the SQL text as given, and the same field name serves as the selected
    ' column and the sort key.
    Dim sqlString As String = String.Format("SELECT {0} FROM {1} ORDER BY {2} ASC", IDFieldName, TableName, IDFieldName)
    ' Needs an open connection; only the reader is closed after the walk, and the connection keeps
    ' its state.
    Dim Reader As SqlDataReader = ExecuteReader(sqlString, DBConn, CommandBehavior.SingleResult, 360)
    Dim LastIDRead As Integer = 0
    While Reader.Read
      ProgIDX = CType(Reader(IDFieldName), Integer)
      If ProgIDX - LastIDRead > 1 Then Exit While 'trovato il primo ID disponibile
      LastIDRead = ProgIDX
    End While
    Reader.Close()
    Return LastIDRead + 1
  End Function

#End Region

#Region " DBParams "

  ''' <summary>
  ''' Builds a SQL Server login connection string from the four properties once per instance and
  ''' caches it, so property changes after the first ConnString call, and the pool size or timeout
  ''' of later calls, have no effect.
  ''' </summary>
  Public Class DBParams : Implements IDBParams
    Private _ConnStrBuilder As SqlConnectionStringBuilder

    Public Property DBServer As String Implements IDBParams.DBServer
    Public Property DBName As String Implements IDBParams.DBName
    Public Property DBUserName As String Implements IDBParams.DBUserName
    Public Property DBUserPwd As String Implements IDBParams.DBUserPwd

    Public Function ConnString(Optional PoolSize As Short = 200, Optional ConnTimeOut As Short = 60) As String Implements IDBParams.ConnString
      If _ConnStrBuilder Is Nothing Then
        ' The four values are joined into one string that the builder parses; IntegratedSecurity
        ' is then forced off so that the user ID and password are what log in.
        _ConnStrBuilder = New SqlConnectionStringBuilder(String.Format("Server={0};Database={1};User ID={2};Pwd={3};", DBServer, DBName, DBUserName, DBUserPwd)) With {
          .IntegratedSecurity = False,
          .ConnectTimeout = ConnTimeOut,
          .MaxPoolSize = PoolSize
        }
        ' The logged copy has its password replaced, so the real password is not written to the
        ' file log; logging happens only when the string is first built.
        Dim LogConnStrBuilder As New SqlConnectionStringBuilder(_ConnStrBuilder.ConnectionString) With {.Password = "*****"}
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileSystem, $"DB Connection string: '{LogConnStrBuilder.ConnectionString}'.", Nothing, Nothing)
      End If
      Return _ConnStrBuilder.ConnectionString
    End Function
  End Class

#End Region

  ''' <summary>
  ''' Describes one stored procedure call: its name, parameter names and values paired by index, and
  ''' optional names of output ID and timestamp parameters, whose values ExecStoredProcedure writes
  ''' into IDFieldValue and TimeStampFieldValue.
  ''' </summary>
  Public Class SqlDBStoredProc : Implements IDBStoredProc

#Region " IDBStoredProc "

    Public Property StoredProcName As String Implements IDBStoredProc.StoredProcName
    Public Property ParamNames As String() Implements IDBStoredProc.ParamNames
    Public Property ParamValues As Object() Implements IDBStoredProc.ParamValues
    Public Property IDFieldName As String Implements IDBStoredProc.IDFieldName
    Public Property IDFieldValue As Long Implements IDBStoredProc.IDFieldValue
    Public Property TimeStampFieldName As String Implements IDBStoredProc.TimeStampFieldName
    Public Property TimeStampFieldValue As Object Implements IDBStoredProc.TimeStampFieldValue

    Public ReadOnly Property NeedIDFieldValue() As Boolean Implements IDBStoredProc.NeedIDFieldValue
      Get
        ' An empty or null name reads as False, and the constructor and Check both turn null into
        ' empty.
        Return Not String.IsNullOrEmpty(IDFieldName)
      End Get
    End Property

    Public ReadOnly Property NeedTimeStampFieldValue() As Boolean Implements IDBStoredProc.NeedTimeStampFieldValue
      Get
        Return Not String.IsNullOrEmpty(TimeStampFieldName)
      End Get
    End Property

    ''' <summary>
    ''' Permette di ottenere il SqlDbType equivalente ad un DbType.
    ''' </summary>
    ''' <param name="dbT">DbType desiderato.</param>
    ''' <returns>Il l'enumerazione SqlDbType ricercato.</returns>
    Private Function GetSqlDbType(dbT As DbType) As SqlDbType
      ' String, AnsiString and StringFixedLength map to VarChar and AnsiStringFixedLength to Char;
      ' Date, DateTime and Time all map to DateTime; unsigned integers, VarNumeric and unlisted
      ' types fall back to Variant.
      Select Case dbT
        Case DbType.AnsiString : Return SqlDbType.VarChar
        Case DbType.AnsiStringFixedLength : Return SqlDbType.Char
        Case DbType.Binary : Return SqlDbType.Binary
        Case DbType.Boolean : Return SqlDbType.Bit
        Case DbType.Byte : Return SqlDbType.TinyInt
        Case DbType.Currency : Return SqlDbType.Money
        Case DbType.Date : Return SqlDbType.DateTime
        Case DbType.DateTime : Return SqlDbType.DateTime
        Case DbType.Decimal : Return SqlDbType.Decimal
        Case DbType.Double : Return SqlDbType.Float
        Case DbType.Guid : Return SqlDbType.UniqueIdentifier
        Case DbType.Int16 : Return SqlDbType.SmallInt
        Case DbType.Int32 : Return SqlDbType.Int
        Case DbType.Int64 : Return SqlDbType.BigInt
        Case DbType.Object : Return SqlDbType.Variant
        Case DbType.String : Return SqlDbType.VarChar
        Case DbType.StringFixedLength : Return SqlDbType.VarChar
        Case DbType.Time : Return SqlDbType.DateTime
        Case DbType.SByte : Return SqlDbType.TinyInt

        Case DbType.Single : Return SqlDbType.Float
        Case DbType.UInt16 : Return SqlDbType.Variant
        Case DbType.UInt32 : Return SqlDbType.Variant
        Case DbType.UInt64 : Return SqlDbType.Variant
        Case DbType.VarNumeric : Return SqlDbType.Variant
        Case Else : Return SqlDbType.Variant

      End Select
    End Function

    ''' <summary>
    ''' Permette di creare un parametro lasciando dedurre il tipo dal valore.
    ''' </summary>
    ''' <param name="parameterName">Nome del parametro, solitamente fa riferimento ad una colonna del DB (può iniziare con @).</param>
    ''' <param name="Value">Valore da attribuire al parametro.</param>
    ''' <returns>Il parametro definito.</returns>
    Public Function CreateParameter(parameterName As String, Value As Object) As SqlParameter
      ' Adds a leading '@' when it is missing, so "Name" and "@Name" give the same parameter;
      ' SqlParameter infers the type from the value.
      If Not parameterName.StartsWith("@") Then parameterName = String.Format("@{0}", parameterName)
      Return New SqlParameter(parameterName, Value)
    End Function

    ''' <summary>
    ''' Permette di creare un parametro specificando il DbType.
    ''' </summary>
    ''' <param name="parameterName">Nome del parametro, solitamente fa riferimento ad una colonna del DB (può iniziare con @).</param>
    ''' <param name="Type">DbType da attribuire al parametro.</param>
    ''' <param name="Size">Dimensione del parametro richiesta dal DbType (nel DB).</param>
    ''' <param name="Value">Valore da attribuire al parametro.</param>
    ''' <returns>Il parametro ottenuto.</returns>
    Private Function CreateParameter(parameterName As String, Type As DbType, Size As Integer, Value As Object) As SqlParameter
      If Not parameterName.StartsWith("@") Then parameterName = String.Format("@{0}", parameterName)
      ' Params passes the string's length as Size, so "abc" becomes a VarChar parameter of size 3.
      Return New SqlParameter(parameterName, GetSqlDbType(Type), Size) With {.Value = Value}
    End Function

    ''' <summary>
    ''' Permette di creare il parametro per la gestione concorrenziale dei dati (TimeStamp)
    ''' </summary>
    ''' <returns>Il parametro ottenuto.</returns>
    ''' <remarks>Se manca viene aggiunta la '@' al nome.</remarks>
    Private Function CreateParameterTimestamp() As SqlParameter
      ' The prefix is written back into TimeStampFieldName itself, so the Output check in Params
      ' and the lookup in ExecStoredProcedure both then use the '@' name; no value is set because
      ' the parameter only brings one back.
      If Not _TimeStampFieldName.StartsWith("@") Then _TimeStampFieldName = String.Format("@{0}", _TimeStampFieldName)
      Return New SqlParameter(_TimeStampFieldName, SqlDbType.Timestamp)
    End Function

    ''' <summary>
    ''' Effettua un check di base ed inizializza le costanti se nulle.
    ''' </summary>
    ''' <returns>"True" se i dati minimi sono stati definiti.</returns>
    Public Function Check() As Boolean Implements IDBStoredProc.Check
      ' For example, three names with two values return False, which makes ExecStoredProcedure
      ' throw ArgumentException.
      If String.IsNullOrEmpty(_StoredProcName) Then Return False

      If _ParamNames Is Nothing Then _ParamNames = {}
      If _ParamValues Is Nothing Then _ParamValues = {}

      If _ParamNames.Length <> _ParamValues.Length Then Return False

      If _IDFieldName Is Nothing Then _IDFieldName = String.Empty
      If _TimeStampFieldName Is Nothing Then _TimeStampFieldName = String.Empty

      Return True
    End Function

    ''' <summary>
    ''' Genera dei parametri di una SP
    ''' </summary>
    ''' <returns>Gli oggetti parametro.</returns>
    Public Function Params() As Collection(Of DbParameter) Implements IDBStoredProc.Params
      ' Reads the arrays without null checks, so Check must run first; strings become VarChar
      ' parameters sized to their length, a null value under the timestamp name becomes the
      ' timestamp parameter, and anything else gets an inferred type.
      Params = New Collection(Of DbParameter)
      Dim p As SqlParameter

      If _ParamNames.Length > 0 Then
        For PosIDX As Int32 = 0 To _ParamNames.GetUpperBound(0)
          If TypeOf _ParamValues(PosIDX) Is String Then

            p = CreateParameter(_ParamNames(PosIDX), DbType.AnsiString, CType(_ParamValues(PosIDX), String).Length, _ParamValues(PosIDX))

          ElseIf _ParamValues(PosIDX) Is Nothing AndAlso _ParamNames(PosIDX) = _TimeStampFieldName Then

            p = CreateParameterTimestamp()

          Else

            p = CreateParameter(_ParamNames(PosIDX), _ParamValues(PosIDX))

          End If

          ' With names {"Name","Stamp"}, values {"Bob", Nothing} and TimeStampFieldName "Stamp",
          ' the result is "@Name" as Input VarChar(3) and "@Stamp" as an Output Timestamp, because
          ' the timestamp name was prefixed just before this comparison.
          p.Direction = If(p.ParameterName.Equals(_IDFieldName) OrElse p.ParameterName.Equals(_TimeStampFieldName), ParameterDirection.Output, ParameterDirection.Input)
          Params.Add(p)
        Next
      End If
    End Function

#End Region

    ''' <summary>
    ''' Null optional names become empty strings, and IDFieldValue holds -1 until
    ''' ExecStoredProcedure reads an ID back.
    ''' </summary>
    Public Sub New(ByVal StoredProcName As String, Optional ByVal TimeStampFieldName As String = Nothing, Optional ByVal IDFieldName As String = Nothing)
      _StoredProcName = StoredProcName
      _TimeStampFieldName = If(TimeStampFieldName, String.Empty)
      _IDFieldName = If(IDFieldName, String.Empty)
      _IDFieldValue = -1
      _TimeStampFieldValue = Nothing
      ParamNames = {}
      ParamValues = {}
    End Sub

  End Class

End Class
