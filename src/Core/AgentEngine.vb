' Coordinates the agent's lifetime and routes requests to a WhatsApp queue and service and a
' backend API client. The pipe server receives a reference to this engine. Start marks the engine
' Running, then builds the components in order. Stop detaches them under the lock and shuts each
' one down outside it. Every public operation fetches its component through a locked getter and
' returns "Agent is not running." or a neutral value when that component is Nothing. RequestStop
' only sets the exit event passed to the constructor and does not call Stop itself.
Imports TeltaDex.Agent.Backend
Imports TeltaDex.Agent.Ipc
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Settings
Imports TeltaDex.Agent.WhatsApp

Namespace Core
    Public NotInheritable Class AgentEngine

        ''' <summary>
        ''' Guards _state and the three component references, so readers see either all components
        ''' from one Start or Nothing.
        ''' </summary>
        Private ReadOnly _sync As New Object()
        Private ReadOnly _exitEvent As Threading.ManualResetEvent
        Private ReadOnly _pipeServer As AgentPipeServer
        Private _whatsAppService As WhatsAppService
        Private _whatsAppQueue As WhatsAppQueue
        Private _backendApi As BackendApi
        ''' <summary>
        ''' Only the values "Stopped" and "Running" are assigned, and comparisons are plain string
        ''' equality.
        ''' </summary>
        Private _state As String = "Stopped"
        Public Event ShowMainWindow As EventHandler

        Public Sub New(exitEvent As Threading.ManualResetEvent)
            If exitEvent Is Nothing Then Throw New ArgumentNullException(NameOf(exitEvent))
            _exitEvent = exitEvent
            ' The pipe server is created once and is started and stopped on every Start and Stop
            ' cycle.
            _pipeServer = New AgentPipeServer(Me)
        End Sub

        Public ReadOnly Property StateText As String
            Get
                SyncLock _sync
                    Return _state
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Version As String
            Get
                Dim v = GetType(AgentEngine).Assembly.GetName().Version
                Return If(v Is Nothing, "1.0.0.0", v.ToString())
            End Get
        End Property

        Public Sub RequestShowMainWindow()
            RaiseEvent ShowMainWindow(Me, EventArgs.Empty)
        End Sub

        Public Sub Start()
            ' The state becomes Running before any component exists, so a second concurrent Start
            ' returns early instead of building a second set.
            SyncLock _sync
                If _state = "Running" Then Return
                _state = "Running"
            End SyncLock

            ' Loads the license secret before the components are built; this call catches its own
            ' errors and clears the secret on failure.
            LicenseValidator.LoadSecretFromRegistry()
            Try
                ' Settings are read again on every Start, so changes saved while stopped take
                ' effect on the next start.
                _whatsAppService = New WhatsAppService(SettingsStore.Load())
                _whatsAppQueue = New WhatsAppQueue(_whatsAppService)
                _whatsAppQueue.Start()
                _backendApi = New BackendApi()
                _pipeServer.Start()
            Catch
                ' A failed start leaves the engine stopped, so a later Start can try again.
                SyncLock _sync
                    _state = "Stopped"
                End SyncLock
                Throw
            End Try
            AgentLogger.Info("TeltaDex Agent engine started (pid=" & ProcessId() & ").")
        End Sub

        Public Sub SetSecret(secret As String)
            LicenseValidator.SetSecret(secret)
            AgentLogger.Info("License secret updated via pipe.")
        End Sub

        Public Function SendWhatsAppMessage(phoneNumber As String, message As String, ByRef errorMessage As String) As Boolean
            Dim queue = GetQueue()
            If queue Is Nothing Then
                errorMessage = "Agent is not running."
                Return False
            End If

            Return queue.Add(phoneNumber, message, errorMessage)
        End Function

        ''' <summary>
        ''' The payload is a list of "phone|message" entries separated by ";". For example,
        ''' "111|hi;222|a|b;bad" queues "hi" to 111 and "a|b" to 222, because the extra pipes are
        ''' joined back into the message. "bad" fails, giving "1 of 3 message(s) were not queued.
        ''' Invalid phone|message entry." Blank entries are skipped and not counted, so a Nothing or
        ''' empty payload returns True with nothing queued.
        ''' </summary>
        Public Function SendWhatsAppMessages(payload As String, ByRef errorMessage As String) As Boolean
            errorMessage = Nothing
            Dim successfulCount As Integer = 0
            Dim failedCount As Integer = 0
            Dim firstError As String = Nothing

            For Each encodedMessage In If(payload, String.Empty).Split(";"C)
                If String.IsNullOrWhiteSpace(encodedMessage) Then Continue For

                Dim parts = encodedMessage.Split("|"C)
                If parts.Length < 2 Then
                    failedCount += 1
                    If firstError Is Nothing Then firstError = "Invalid phone|message entry."
                    Continue For
                End If

                Dim phoneNumber = parts(0).Trim()
                ' Only the phone number is trimmed; the message text keeps its whitespace.
                Dim message = String.Join("|", parts, 1, parts.Length - 1)
                Dim messageError As String = Nothing
                If SendWhatsAppMessage(phoneNumber, message, messageError) Then
                    successfulCount += 1
                Else
                    failedCount += 1
                    If firstError Is Nothing Then firstError = messageError
                End If
            Next

            ' Any failure makes the whole call return False, even though the entries that
            ' succeeded stay queued.
            If failedCount = 0 Then Return True

            ' Only the first error text is reported; later ones are counted but dropped.
            errorMessage = String.Format("{0} of {1} message(s) were not queued. {2}", failedCount, successfulCount + failedCount, If(firstError, String.Empty))
            Return False
        End Function

        Public Function GetWhatsAppQueueStatus() As String
            Dim queue = GetQueue()
            ' Nothing here means the engine is stopped, which callers can tell apart from an empty
            ' status text.
            Return If(queue Is Nothing, Nothing, queue.GetStatusText())
        End Function

        ''' <summary>
        ''' False only means the engine is stopped; once a queue exists, the pause itself always
        ''' reports True.
        ''' </summary>
        Public Function PauseWhatsAppQueue() As Boolean
            Dim queue = GetQueue()
            If queue Is Nothing Then Return False
            queue.Pause()
            Return True
        End Function

        Public Function ResumeWhatsAppQueue() As Boolean
            Dim queue = GetQueue()
            If queue Is Nothing Then Return False
            queue.Resume()
            Return True
        End Function

        Public Function RetryWhatsAppMessage(messageId As Guid) As Boolean
            Dim queue = GetQueue()
            Return queue IsNot Nothing AndAlso queue.Retry(messageId)
        End Function

        Public Function CancelWhatsAppMessage(messageId As Guid) As Boolean
            Dim queue = GetQueue()
            Return queue IsNot Nothing AndAlso queue.Cancel(messageId)
        End Function

        Public Function ClearWhatsAppQueueHistory() As Integer
            Dim queue = GetQueue()
            ' Returns the number of items the queue removed, or 0 when the engine is stopped.
            Return If(queue Is Nothing, 0, queue.ClearTerminalItems())
        End Function

        Public Function GetWhatsAppQueueItems() As List(Of QueueItem)
            Dim queue = GetQueue()
            Return If(queue Is Nothing, New List(Of QueueItem)(), queue.GetItems())
        End Function

        Public Function TestWhatsAppConnection(ByRef errorMessage As String) As Boolean
            Dim service = GetService()
            If service Is Nothing Then
                errorMessage = "Agent is not running."
                Return False
            End If

            Return service.TestConnection(errorMessage)
        End Function

        ''' <summary>
        ''' Only signals the exit event; the components keep running until Stop is called.
        ''' </summary>
        Public Sub RequestStop()
            AgentLogger.Info("TeltaDex Agent engine stop requested.")
            Try
                _exitEvent.Set()
            Catch ex As Exception
                AgentLogger.LogException("Failed to signal engine exit.", ex)
            End Try
        End Sub

        Public Sub [Stop]()
            ' The pipe server is stopped first, before the components it routes requests to are
            ' torn down.
            _pipeServer.Stop()

            Dim service As WhatsAppService = Nothing
            Dim queue As WhatsAppQueue = Nothing
            Dim api As BackendApi = Nothing
            ' Clearing the references under the lock makes the getters return Nothing at once. The
            ' slower shutdown work runs after the lock is released, so it does not block StateText
            ' or the getters.
            SyncLock _sync
                service = _whatsAppService
                queue = _whatsAppQueue
                api = _backendApi
                _whatsAppService = Nothing
                _whatsAppQueue = Nothing
                _backendApi = Nothing
                _state = "Stopped"
            End SyncLock

            ' Each shutdown step has its own Try, so one failure is logged and the rest still run.
            ' The queue worker stops before the service it sends through is disposed.
            If queue IsNot Nothing Then
                Try
                    queue.StopWorker()
                Catch ex As Exception
                    AgentLogger.LogException("Failed to stop WhatsApp queue.", ex)
                End Try
            End If
            If service IsNot Nothing Then
                Try
                    service.Dispose()
                Catch ex As Exception
                    AgentLogger.LogException("Failed to dispose WhatsApp service.", ex)
                End Try
            End If
            If api IsNot Nothing Then
                Try
                    api.Dispose()
                Catch ex As Exception
                    AgentLogger.LogException("Failed to dispose Backend API client.", ex)
                End Try
            End If

            AgentLogger.Info("TeltaDex Agent engine stopped.")
        End Sub


        ''' <summary>
        ''' The update check always reports the fixed product name and version code from AgentInfo,
        ''' not the assembly version.
        ''' </summary>
        Public Function CheckForUpdates(ByRef updateInfo As UpdateInfo, ByRef errorMessage As String) As Boolean
            Dim api = GetBackendApi()
            If api Is Nothing Then
                errorMessage = "Agent is not running."
                Return False
            End If

            Return api.CheckForUpdate(AgentInfo.Product, AgentInfo.VersionCode, updateInfo, errorMessage)
        End Function

        Public Function GetNotifications(ByRef errorMessage As String) As List(Of NotificationItem)
            Dim api = GetBackendApi()
            If api Is Nothing Then
                errorMessage = "Agent is not running."
                Return New List(Of NotificationItem)()
            End If

            Return api.GetNotifications(errorMessage)
        End Function

        Public Function GetUnreadNotificationCount(ByRef errorMessage As String) As Integer
            Dim api = GetBackendApi()
            If api Is Nothing Then
                errorMessage = "Agent is not running."
                Return 0
            End If

            Return api.GetUnreadCount(errorMessage)
        End Function

        Public Function MarkNotificationRead(notificationId As Long, ByRef errorMessage As String) As Boolean
            Dim api = GetBackendApi()
            If api Is Nothing Then
                errorMessage = "Agent is not running."
                Return False
            End If

            Return api.MarkRead(notificationId, errorMessage)
        End Function

        Public Function MarkAllNotificationsRead(ByRef errorMessage As String) As Boolean
            Dim api = GetBackendApi()
            If api Is Nothing Then
                errorMessage = "Agent is not running."
                Return False
            End If

            Return api.MarkAllRead(errorMessage)
        End Function

        Public Function SignInToNotifications(username As String, password As String, ByRef errorMessage As String) As Boolean
            Dim api = GetBackendApi()
            If api Is Nothing Then
                errorMessage = "Agent is not running."
                Return False
            End If

            Return api.LogIn(username, password, errorMessage)
        End Function

        ''' <summary>
        ''' Does nothing when the engine is stopped.
        ''' </summary>
        Public Sub SignOutFromNotifications()
            Dim api = GetBackendApi()
            If api Is Nothing Then Return
            api.SignOut()
        End Sub

        Public ReadOnly Property NotificationsAuthenticated As Boolean
            Get
                Dim api = GetBackendApi()
                Return api IsNot Nothing AndAlso api.IsAuthenticated
            End Get
        End Property

        Public ReadOnly Property HasStoredNotificationCredentials As Boolean
            Get
                ' Reads a shared member of BackendApi, so it answers even while the engine is
                ' stopped.
                Return BackendApi.HasStoredCredentials
            End Get
        End Property

        ''' <summary>
        ''' Each getter returns a snapshot of the field under the lock; callers then use that object
        ''' without holding the lock.
        ''' </summary>
        Private Function GetBackendApi() As BackendApi
            SyncLock _sync
                Return _backendApi
            End SyncLock
        End Function

        Private Function GetQueue() As WhatsAppQueue
            SyncLock _sync
                Return _whatsAppQueue
            End SyncLock
        End Function

        Private Function GetService() As WhatsAppService
            SyncLock _sync
                Return _whatsAppService
            End SyncLock
        End Function

        ''' <summary>
        ''' Falls back to 0 when the process ID cannot be read; the value is used only in the start
        ''' log line.
        ''' </summary>
        Private Shared Function ProcessId() As Integer
            Try
                Return Process.GetCurrentProcess().Id
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class
End Namespace
