' Appends timestamped, level-tagged lines to a daily-named log file under the local application
' data folder. Every public method funnels into Write, which serializes file access through one
' shared lock.
Imports System.IO
Imports System.Text

Namespace Logging
    ''' <summary>
    ''' Append-only per-process logger. Files live under
    ''' <c>%LOCALAPPDATA%\TeltaDex\Agent\Logs\agent-YYYY-MM-DD.log</c>. All writes are synchronous
    ''' so that the file is always consistent on disk.
    ''' </summary>
    Public NotInheritable Class AgentLogger
        Private Shared ReadOnly _lock As New Object
        Private Shared ReadOnly _logDirectory As String
        Private Shared ReadOnly _currentLogFileName As String

        Shared Sub New()
            _logDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                        "TeltaDex",
                                        "Agent",
                                        "Logs")
            ' The file name is fixed once, at type initialisation. A process that runs past
            ' midnight keeps writing to the file named for the day it started.
            _currentLogFileName = $"agent-{DateTime.Now:yyyy-MM-dd}.log"
        End Sub

        Private Sub New()
        End Sub

        Public Shared Sub Info(message As String)
            Write(LogLevel.Info, message)
        End Sub

        Public Shared Sub Warn(message As String)
            Write(LogLevel.Warning, message)
        End Sub

        Public Shared Sub [Error](message As String)
            Write(LogLevel.Error, message)
        End Sub

        Public Shared Sub LogException(message As String, ex As Exception)
            If ex Is Nothing Then
                Write(LogLevel.Error, message)
            Else
                Write(LogLevel.Error, message & Environment.NewLine & ex.ToString())
            End If
        End Sub

        Private Shared Sub Write(level As LogLevel, message As String)
            ' Blank or Nothing messages are dropped without writing anything.
            If String.IsNullOrWhiteSpace(message) Then Return
            Try
                SyncLock _lock
                    ' This runs on every write, so a log folder deleted while running is
                    ' recreated. It does nothing when the folder already exists.
                    Directory.CreateDirectory(_logDirectory)
                    ' Each line has a millisecond timestamp, the upper-cased level name (for
                    ' example "[WARNING]" for Warn), and then the message.
                    Dim line As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{level.ToString().ToUpperInvariant()}] {message}{Environment.NewLine}"
                    File.AppendAllText(Path.Combine(_logDirectory, _currentLogFileName), line, Encoding.UTF8)
                End SyncLock
            Catch ex As Exception
                ' Swallow all file I/O errors: the logger must never take the agent down.
            End Try
        End Sub
    End Class
End Namespace
