Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports TeltaDex.Agent.Core
Imports TeltaDex.Agent.Ipc
Imports TeltaDex.Agent.Settings
Imports TeltaDex.Agent.WhatsApp

' The agent's pipe name and data folder are fixed, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An AgentEngine started as Program starts it, on a data folder emptied first, and spoken to
''' through AgentPipeClient.
''' </summary>
Friend NotInheritable Class RunningAgent
    Implements IDisposable

    Public ReadOnly ExitEvent As New ManualResetEvent(False)
    Public ReadOnly Engine As AgentEngine

    Public Sub New(Optional settings As WhatsAppSettings = Nothing, Optional keepData As Boolean = False)
        If Not keepData Then TestSupport.ResetData()
        If settings IsNot Nothing Then SettingsStore.Save(settings)
        Engine = New AgentEngine(ExitEvent)
        Engine.Start()
    End Sub

    ''' <summary>
    ''' Under Mono a client that connects while the server is replacing its one-client stream
    ''' lands on the closing socket and is reset before anything is read; it then tries again.
    ''' </summary>
    Public Function Command(name As String, Optional payload As String = Nothing) As String
        Try
            Return AgentPipeClient.Command(name, payload, 10000)
        Catch ex As IOException When ex.Message.Contains("reset by peer")
            Thread.Sleep(200)
            Return AgentPipeClient.Command(name, payload, 10000)
        End Try
    End Function

    ''' <summary>
    ''' Waits until the queue holds no Pending or Processing item, then returns its items.
    ''' </summary>
    Public Function SettledItems() As List(Of QueueItem)
        TestSupport.WaitUntil(Function() Engine.GetWhatsAppQueueItems().All(Function(i) i.State <> QueueItemState.Pending AndAlso i.State <> QueueItemState.Processing))
        Return Engine.GetWhatsAppQueueItems()
    End Function

    ''' <summary>
    ''' A Stop that comes while the server is making its next stream leaves that stream waiting;
    ''' the probe takes it, so the next engine in this process gets the pipe's clients.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Engine.Stop()
        AgentPipeClient.IsServerRunning()
    End Sub
End Class

Friend NotInheritable Class TestSupport
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Empties the agent's data folder (the test command points it at a temporary one), keeping
    ''' the logs.
    ''' </summary>
    Public Shared Sub ResetData()
        Dim folder = SettingsStore.DataDirectory()
        If Not Directory.Exists(folder) Then Return
        For Each entry In Directory.GetFileSystemEntries(folder).Where(Function(e) Path.GetFileName(e) <> "Logs")
            If Directory.Exists(entry) Then Directory.Delete(entry, True) Else File.Delete(entry)
        Next
    End Sub

    ''' <summary>
    ''' Polls until the condition holds or 20 seconds pass, running this thread's message loop in
    ''' between so that a form under test gets its events.
    ''' </summary>
    Public Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim deadline = DateTime.UtcNow.AddSeconds(20)
        Do Until condition() OrElse DateTime.UtcNow > deadline
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Shared Function RepositoryRoot() As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(TestSupport).Assembly.Location), "..", "..", "..", ".."))
    End Function

    Public Shared Function LogText() As String
        Dim folder = Path.Combine(SettingsStore.DataDirectory(), "Logs")
        Return String.Join(vbLf, Directory.GetFiles(folder, "agent-*.log").Select(Function(f) File.ReadAllText(f)))
    End Function
End Class
