' Runs a loop that accepts one client on a named pipe, reads one framed request, splits it into a
' command name and payload, maps it to an engine call, writes back a single response, and then
' drops the connection. Start runs ServerLoop on a background thread. Stop clears _running and,
' under _streamLock, disposes the stream the loop is currently using, so the loop's blocking call
' fails and the thread returns. Responses are "OK", "OK:" plus data, or "ERR:" plus a reason. On
' platforms other than Windows the pipe gets no access rules.
Imports System.IO
Imports System.IO.Pipes
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports TeltaDex.Agent.Core
Imports TeltaDex.Agent.Logging

Namespace Ipc
    ''' <summary>
    ''' Single-instance named pipe server that lets a UI entry point
    ''' route commands into an already-running engine instance.
    ''' </summary>
    ''' <remarks>
    ''' The server processes one client at a time. Pipe ACLs are tight: only the current Windows user
    ''' SID can open the pipe. This prevents any other local user from touching the running engine.
    ''' </remarks>
    Friend NotInheritable Class AgentPipeServer
        ''' <summary>
        ''' Every dispatched command ends up as a call on this engine; STOP calls it only after the
        ''' reply is written.
        ''' </summary>
        Private ReadOnly _engine As AgentEngine
        Private _serverThread As Thread
        Private ReadOnly _pipeSecurity As PipeSecurity
        ''' <summary>
        ''' The stream of the current connection or wait, shared with Stop and guarded by
        ''' _streamLock. It is Nothing between iterations, so Stop has nothing to dispose then.
        ''' </summary>
        Private _currentStream As NamedPipeServerStream
        Private _streamLock As New Object
        ''' <summary>
        ''' Set by Start and Stop on the caller's thread and read by ServerLoop before each new
        ''' connection, without a lock.
        ''' </summary>
        Private _running As Boolean = False

        ''' <summary>
        ''' Builds the worker thread but does not start it, so no pipe exists until Start is called.
        ''' </summary>
        Public Sub New(engine As AgentEngine)
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))
            _engine = engine
            ' Mono supports neither WindowsIdentity.User nor a PipeSecurity, so elsewhere the pipe
            ' is created without one.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                ' The SID of the account running this process is the only identity granted access
                ' below. The rights include data, attribute and instance creation, but not
                ' changing permissions or ownership.
                Dim currentUserSid As SecurityIdentifier = WindowsIdentity.GetCurrent.User
                _pipeSecurity = New PipeSecurity()
                _pipeSecurity.AddAccessRule(New PipeAccessRule(currentUserSid,
                    PipeAccessRights.ReadData _
                    Or PipeAccessRights.WriteData _
                    Or PipeAccessRights.ReadAttributes _
                    Or PipeAccessRights.WriteAttributes _
                    Or PipeAccessRights.ReadExtendedAttributes _
                    Or PipeAccessRights.WriteExtendedAttributes _
                    Or PipeAccessRights.CreateNewInstance _
                    Or PipeAccessRights.ReadPermissions,
                    AccessControlType.Allow))
            End If
            ' A background thread does not keep the process alive after the foreground threads
            ' end.
            _serverThread = New Thread(AddressOf ServerLoop)
            _serverThread.IsBackground = True
            _serverThread.Name = "CalrelorAgent.PipeServer"
        End Sub

        Public Sub Start()
            ' Start is a no-op while running. A Thread can only be started once, so a Start after
            ' Stop runs the loop on a new one.
            If _running Then Return
            _running = True
            If Not _serverThread.ThreadState.HasFlag(Threading.ThreadState.Unstarted) Then
                ' The replacement keeps the old thread's name.
                _serverThread = New Thread(AddressOf ServerLoop) With {.IsBackground = True, .Name = _serverThread.Name}
            End If
            _serverThread.Start()
            AgentLogger.Info("Agent pipe server started.")
        End Sub

        ''' <summary>
        ''' Does not wait for the thread to finish. A request being handled when the stream is
        ''' disposed fails on its next pipe call. Calling this before Start only logs.
        ''' </summary>
        Public Sub [Stop]()
            _running = False
            SyncLock _streamLock
                If _currentStream IsNot Nothing Then
                    Try
                        _currentStream.Dispose()
                    Catch ex As Exception
                    End Try
                    _currentStream = Nothing
                End If
            End SyncLock
            AgentLogger.Info("Agent pipe server stopped.")
        End Sub

        ''' <summary>
        ''' Allows at most one instance and uses byte mode, because PipeTransport adds its own
        ''' length prefix. Each loop iteration creates a fresh instance after the previous one is
        ''' disposed.
        ''' </summary>
        Private Function CreateStream() As NamedPipeServerStream
            Return New NamedPipeServerStream(
                AgentPipeClient.PipeName,
                PipeDirection.InOut,
                1,
                PipeTransmissionMode.Byte,
                PipeOptions.None,
                4096,
                4096,
                _pipeSecurity)
        End Function

        Private Sub ServerLoop()
            While _running
                Dim stream As NamedPipeServerStream = Nothing
                Try
                    ' Set before the wait, so Finally disposes the stream when the wait fails too.
                    stream = CreateStream()
                    SyncLock _streamLock
                        _currentStream = stream
                    End SyncLock
                    ' Blocks until a client connects or Stop disposes the stream.
                    stream.WaitForConnection()

                    ' A client that sends nothing within 30 seconds causes a TimeoutException. The
                    ' general handler logs it, and the loop moves on to the next connection.
                    Dim request As String = PipeTransport.ReadMessage(stream, 30000)
                    Dim commandName As String = Nothing
                    Dim payload As String = Nothing
                    ParseRequest(request, commandName, payload)
                    Dim response As String = Dispatch(commandName, payload)
                    PipeTransport.WriteMessage(stream, response)

                    ' STOP is acted on only after its "OK" has been written, so the client gets a
                    ' reply before the engine is asked to stop.
                    If String.Equals(commandName, "STOP", StringComparison.OrdinalIgnoreCase) Then
                        _engine.RequestStop()
                    End If
                Catch ex As ObjectDisposedException
                    ' Reached when Stop disposed the stream. Finally still runs, and then the
                    ' thread ends.
                    Return
                Catch ex As EndOfStreamException
                    ' peer disconnected
                Catch ex As IOException
                    ' same treatment as EndOfStream
                Catch ex As Exception
                    ' Any other failure is logged, and the loop keeps serving new connections.
                    AgentLogger.LogException("Agent pipe connection error.", ex)
                Finally
                    ' Each connection carries exactly one request and one response.
                    If stream IsNot Nothing Then
                        Try
                            stream.Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                    SyncLock _streamLock
                        _currentStream = Nothing
                    End SyncLock
                End Try
            End While
        End Sub

        ''' <summary>
        ''' Only the first LF splits the request. The command is trimmed, but the payload is kept as
        ''' is. For example, "SEND" LF "X" LF "hi" gives the command "SEND" and the payload "X" LF
        ''' "hi". An empty or Nothing request leaves both values empty, and Dispatch answers
        ''' "ERR:Unknown command.".
        ''' </summary>
        Private Shared Sub ParseRequest(request As String, ByRef command As String, ByRef payload As String)
            command = String.Empty
            payload = String.Empty
            If String.IsNullOrEmpty(request) Then Return
            Dim splitIndex As Integer = request.IndexOf(vbLf)
            If splitIndex < 0 Then
                command = request.Trim()
            Else
                command = request.Substring(0, splitIndex).Trim()
                payload = request.Substring(splitIndex + 1)
            End If
        End Sub

        Private Function Dispatch(command As String, payload As String) As String
            ' Matching ignores case. The command is never Nothing, because ParseRequest always
            ' assigns it.
            Select Case command.ToUpperInvariant()
                Case "START"
                    _engine.Start()
                    Return "OK"
                Case "STOP"
                    Return "OK"
                Case "STATUS"
                    Return "OK:" & _engine.StateText
                Case "VERSION"
                    Return "OK:" & _engine.Version
                Case "SETSECRET"
                    _engine.SetSecret(payload)
                    Return "OK"
                Case "SHOW"
                    _engine.RequestShowMainWindow()
                    Return "OK"
                Case "SEND"
                    Return DispatchSend(payload)
                Case "SENDMANY"
                    Return DispatchSendMany(payload)
                Case "QSTATUS"
                    Dim raw As String = _engine.GetWhatsAppQueueStatus()
                    ' The engine returning Nothing is reported as the agent not running.
                    If raw Is Nothing Then Return "ERR:Agent is not running."
                    Return "OK:" & raw
                Case "PAUSE"
                    If _engine.PauseWhatsAppQueue() Then Return "OK"
                    Return "ERR:Agent is not running."
                Case "RESUME"
                    If _engine.ResumeWhatsAppQueue() Then Return "OK"
                    Return "ERR:Agent is not running."
                Case "TESTCONN"
                    Dim reason As String = Nothing
                    ' The engine fills reason through the ByRef argument. A default text is used
                    ' when it leaves reason empty.
                    If _engine.TestWhatsAppConnection(reason) Then Return "OK"
                    Return "ERR:" & If(String.IsNullOrEmpty(reason), "Connection test failed.", reason)
                Case Else
                    Return "ERR:Unknown command."
            End Select
        End Function

        Private Function DispatchSend(payload As String) As String
            Dim phone As String = String.Empty
            Dim message As String = String.Empty
            ParseSendPayload(payload, phone, message)
            Dim reason As String = Nothing
            If _engine.SendWhatsAppMessage(phone, message, reason) Then Return "OK"
            Return "ERR:" & If(String.IsNullOrEmpty(reason), "Send failed.", reason)
        End Function

        ''' <summary>
        ''' Unlike SEND, the payload is passed to the engine unparsed.
        ''' </summary>
        Private Function DispatchSendMany(payload As String) As String
            Dim reason As String = Nothing
            If _engine.SendWhatsAppMessages(payload, reason) Then Return "OK"
            Return "ERR:" & If(String.IsNullOrEmpty(reason), "Send failed.", reason)
        End Function

        ''' <summary>
        ''' The phone is the trimmed text before the first LF, and the message is everything after
        ''' it. For example, "X" LF "a" LF "b" gives the phone "X" and the message "a" LF "b". A
        ''' payload without an LF becomes the phone alone, with an empty message.
        ''' </summary>
        Private Shared Sub ParseSendPayload(payload As String, ByRef phone As String, ByRef message As String)
            phone = String.Empty
            message = String.Empty
            If String.IsNullOrEmpty(payload) Then Return
            Dim splitIndex As Integer = payload.IndexOf(vbLf)
            If splitIndex < 0 Then
                phone = payload.Trim()
            Else
                phone = payload.Substring(0, splitIndex).Trim()
                message = payload.Substring(splitIndex + 1)
            End If
        End Sub
    End Class
End Namespace
