Imports System.IO.Pipes

Namespace Ipc
    ''' <summary>
    ''' Thin client used by the settings / operator window to talk to the already-running agent.
    ''' </summary>
    Friend NotInheritable Class AgentPipeClient
        ''' <summary>
        ''' The server builds its pipe from this name too.
        ''' </summary>
        Public Const PipeName As String = "TeltaDex.Agent.v1"
        Private Const ConnectTimeoutMs As Integer = 3000
        Private Const DefaultTimeoutMs As Integer = 30000
        Private Const ProbeTimeoutMs As Integer = 500

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Tells whether an agent pipe server is currently accepting connections.
        ''' </summary>
        Public Shared Function IsServerRunning() As Boolean
            ' A successful probe opens and then closes a real connection. The server sees the pipe
            ' close at once, ignores it and goes back to waiting.
            Try
                Using client As New NamedPipeClientStream(".", PipeName, PipeDirection.InOut, PipeOptions.None)
                    client.Connect(ProbeTimeoutMs)
                    Return client.IsConnected
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends a command to the running agent and returns its single-line response.
        ''' Throws <see cref="TimeoutException"/> or I/O exceptions when the agent is not reachable.
        ''' </summary>
        Public Shared Function Command(commandName As String, Optional payload As String = Nothing, Optional timeoutMs As Integer = DefaultTimeoutMs) As String
            Using client As New NamedPipeClientStream(".", PipeName, PipeDirection.InOut, PipeOptions.None)
                client.Connect(ConnectTimeoutMs)
                Dim request As String
                ' With an empty payload only the command name is sent. Otherwise the server splits
                ' the request at the first line feed, so the command name itself must not contain
                ' one.
                If String.IsNullOrEmpty(payload) Then
                    request = commandName
                Else
                    request = commandName & vbLf & payload
                End If
                PipeTransport.WriteMessage(client, request)
                Dim response As String = PipeTransport.ReadMessage(client, timeoutMs)
                Return If(response, String.Empty)
            End Using
        End Function
    End Class
End Namespace
