''' <summary>
''' Exposes database server, name and login settings, plus a connection-string function taking
''' optional pool size and timeout.
''' </summary>
Public Interface IDBParams
    Property DBServer() As String
    Property DBName() As String
    Property DBUserName() As String
    Property DBUserPwd() As String
    Function ConnString(Optional ByVal PoolSize As Short = 200, Optional ByVal ConnTimeOut As Short = 60) As String
End Interface
