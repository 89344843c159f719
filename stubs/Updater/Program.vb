' Stand-in for the agent's updater program (TeltaDex.Agent.Updater.exe), for tests and local runs.
' UpdateAvailableDialog starts it with "--package" ZIP "--agent-exe" PATH and then stops the agent.
' It waits a few seconds at most for the agent's pipe to close, extracts the package over the agent's
' folder, starts the agent again and logs each step to Logs\updater.log beside the agent's own logs.
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Pipes
Imports System.Threading

Public Module Program
    Private ReadOnly LogPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TeltaDex", "Agent", "Logs", "updater.log")

    Public Function Main(args As String()) As Integer
        Dim packagePath = ArgumentValue(args, "--package")
        Dim agentExe = ArgumentValue(args, "--agent-exe")
        If packagePath Is Nothing OrElse agentExe Is Nothing Then
            Log("Usage: TeltaDex.Agent.Updater.exe --package ZIP --agent-exe PATH")
            Return 2
        End If
        Log("Updater started (package=" & packagePath & ", agent=" & agentExe & ").")

        Dim deadline = DateTime.UtcNow.AddSeconds(5)
        While AgentAnswers() AndAlso DateTime.UtcNow < deadline
            Thread.Sleep(200)
        End While
        Log(If(AgentAnswers(), "The agent still answers; updating anyway.", "The agent has ended."))

        Try
            Dim agentFolder = Path.GetDirectoryName(Path.GetFullPath(agentExe))
            Using archive = ZipFile.OpenRead(packagePath)
                For Each entry In archive.Entries.Where(Function(e) e.Name <> String.Empty)
                    Dim target = Path.Combine(agentFolder, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    entry.ExtractToFile(target, True)
                    Log("Extracted " & entry.FullName & ".")
                Next
            End Using
        Catch ex As Exception
            Log("Extracting the package failed: " & ex.Message)
            Return 1
        End Try

        Try
            Process.Start(New ProcessStartInfo(agentExe) With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(Path.GetFullPath(agentExe))})
            Log("Agent started again.")
        Catch ex As Exception
            Log("Starting the agent failed: " & ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    Private Function AgentAnswers() As Boolean
        Try
            Using client As New NamedPipeClientStream(".", "TeltaDex.Agent.v1", PipeDirection.InOut)
                client.Connect(200)
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ArgumentValue(args As String(), name As String) As String
        Dim index = Array.IndexOf(args, name)
        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), Nothing)
    End Function

    Private Sub Log(message As String)
        Console.WriteLine(message)
        Directory.CreateDirectory(Path.GetDirectoryName(LogPath))
        File.AppendAllText(LogPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & message & Environment.NewLine)
    End Sub
End Module
