' Starts the desktop agent as a single instance: a named mutex decides whether this process runs,
' and a second process instead sends the running one a SHOW command over the pipe client and
' exits. The first process applies the stored UI language, registers itself under the per-user Run
' key, starts AgentEngine with a shared ManualResetEvent, creates the main form and runs a message
' loop without a main form. The engine reaches the form through its ShowMainWindow event and
' through the shutdown event, both marshalled to the UI thread with BeginInvoke, and engine.Stop
' runs after the loop ends.
Imports System.Threading
Imports Microsoft.Win32
Imports System.Reflection
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Core

Public NotInheritable Class Program
    Private Const StartupRunKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const StartupRunValueName As String = "TeltaDex.Agent"

    Private Sub New()
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Dim mutexName As String = "TeltaDex.Agent.SingleInstance"
        Dim created As Boolean = False
        ' Asking for initial ownership and then waiting with zero timeout means this thread's wait
        ' succeeds at once, while a mutex held by another process makes WaitOne return False.
        Using guard As New Mutex(True, mutexName, created)
            If Not guard.WaitOne(TimeSpan.Zero, False) Then
                Try
                    ' A failure to reach the running instance is ignored; this process exits
                    ' either way.
                    Ipc.AgentPipeClient.Command("SHOW", Nothing, 2000)
                Catch ex As Exception
                End Try
                Return
            End If

            Windows.Forms.Application.EnableVisualStyles()
            Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)

            ' The language is set before the main form is constructed.
            Localization.UILanguage.Current = Settings.SettingsStore.Load().Language
            RegisterWindowsStartup()

            Dim shuttingDown As New ManualResetEvent(False)
            Dim engine As New AgentEngine(shuttingDown)
            engine.Start()

            Dim mainWindow As Forms.frmMain = Nothing
            ' The handler is attached before mainWindow exists and the engine is already running,
            ' so the Nothing check covers an event raised in that gap.
            AddHandler engine.ShowMainWindow, Sub(s, e)
                                                  If mainWindow IsNot Nothing Then
                                                      Try
                                                          mainWindow.BeginInvoke(New MethodInvoker(AddressOf mainWindow.ShowMain))
                                                      Catch ex As Exception
                                                      End Try
                                                  End If
                                              End Sub

            mainWindow = New Forms.frmMain(engine)
            ' Reading Handle creates the window handle on this thread, which BeginInvoke needs
            ' before calls from other threads can be marshalled to the form.
            Dim msgHandle As IntPtr = mainWindow.Handle

            ' Blocks until the engine sets shuttingDown, then asks the form to shut down on the UI
            ' thread; as a background thread it does not keep the process alive.
            Dim shutdownWatcher As New Thread(
                Sub()
                    shuttingDown.WaitOne()
                    Try
                        mainWindow.BeginInvoke(New MethodInvoker(AddressOf mainWindow.Shutdown))
                    Catch ex As Exception
                    End Try
                End Sub)
            shutdownWatcher.IsBackground = True
            shutdownWatcher.Start()

            ' With no form passed, the loop ends only when Application.Exit or ExitThread is
            ' called; engine.Stop follows.
            Windows.Forms.Application.Run()
            engine.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' Writes the quoted executable path on each start, overwriting the previous value, and skips
    ''' build-output paths; any failure is logged and startup continues.
    ''' </summary>
    Private Shared Sub RegisterWindowsStartup()
        Try
            Dim executablePath As String = Assembly.GetExecutingAssembly().Location
            If String.IsNullOrWhiteSpace(executablePath) OrElse IsDevelopmentPath(executablePath) Then
                Return
            End If

            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(StartupRunKeyPath)
                key.SetValue(StartupRunValueName, """" & executablePath & """", RegistryValueKind.String)
            End Using

            AgentLogger.Info("Windows startup registration: " & executablePath)
        Catch ex As Exception
            AgentLogger.LogException("Failed to register Windows startup entry.", ex)
        End Try
    End Sub

    Private Shared Function IsDevelopmentPath(ByVal path As String) As Boolean
        ' A lower-cased substring match, so C:\src\App\bin\Debug\agent.exe counts as a development
        ' path.
        Dim normalized As String = path.ToLowerInvariant()
        Return normalized.Contains("\bin\debug\") OrElse
               normalized.Contains("\bin\release\") OrElse
               normalized.Contains("\obj\")
    End Function
End Class
