' Logger of Sydadex.Shared, with only what this library calls. A FileSystem entry appends a line to
' Sydadex.log beside the program; this machine has no event log, so an EventLog entry goes to
' standard error instead.
Imports System.IO

Namespace Global.Sydadex.Shared

  Public Class Log

    Public Enum LevelType
      Exception
      Debug
      Info
    End Enum

    Public Enum LoggerType
      EventLog
      FileSystem
    End Enum

    Public Shared ReadOnly FilePath As String = Path.Combine(AppContext.BaseDirectory, "Sydadex.log")
    Private Shared ReadOnly Lock As New Object

    ''' <summary>Writes one line: time, level, message and the exception's message, if any.</summary>
    Public Shared Sub WriteLog(Level As LevelType, Logger As LoggerType, Message As String, ex As Exception, Data As Object)
      Dim Line As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {Level} {Message}{If(ex Is Nothing, "", " " & ex.Message)}"
      SyncLock Lock
        If Logger = LoggerType.EventLog Then
          Console.Error.WriteLine(Line)
        Else
          File.AppendAllText(FilePath, Line & Environment.NewLine)
        End If
      End SyncLock
    End Sub

  End Class

End Namespace
