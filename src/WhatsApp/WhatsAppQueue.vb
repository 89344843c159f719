Imports System.IO
Imports System.Threading
Imports System.Web.Script.Serialization
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Settings

Namespace WhatsApp
    ''' <summary>
    ''' The local FIFO queue for outbound WhatsApp messages.
    ''' 
    ''' Contract:
    ''' - Add() queues a message and returns immediately (does not send).
    ''' - A single, sequential background worker (one message at a time) sends Pending
    '''   items FIFO through WhatsAppService.SendMessage, transitioning them
    '''   Pending -> Processing -> Sent / Failed.
    ''' - Pause prevents NEW sends (items stay Pending, recoverable); Resume restores.
    ''' - Retry re-queues a Failed item. Cancel cancels a Pending/Failed item.
    ''' - Persistence is a JSON file under the agent data directory so state survives
    '''   restart; a crash that left an item stuck in Processing is recovered to Pending.
    ''' It is self-contained and knows nothing about any UI.
    ''' </summary>
    Public NotInheritable Class WhatsAppQueue
        Implements IDisposable

        ''' <summary>Sub-folder/file under the agent data directory.</summary>
        Private Const QueueFolderName As String = "whatsapp-queue"
        Private Const QueueFileName As String = "whatsapp-queue.json"

        ''' <summary>How long Stop waits for the worker thread to exit cleanly.</summary>
        Private Const WorkerStopTimeoutMs As Integer = 10000

        ''' <summary>Lock guarding <see cref="_items"/>, <see cref="_isPaused"/> and the worker state.</summary>
        Private ReadOnly _sync As New Object()

        Private ReadOnly _service As WhatsAppService
        Private ReadOnly _items As List(Of QueueItem)
        Private ReadOnly _storagePath As String

        ''' <summary>
        ''' Auto-reset: a Set with no waiter is remembered, so a wake that arrives between an empty
        ''' TryDequeue and WaitOne is not lost. One wait consumes any number of earlier Sets.
        ''' </summary>
        Private ReadOnly _wakeEvent As New AutoResetEvent(False)

        Private _workerThread As Thread
        Private _isPaused As Boolean = False
        Private _stopRequested As Boolean = False
        Private _started As Boolean = False

        Public Sub New(service As WhatsAppService)
            If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
            _service = service

            _storagePath = Path.Combine(SettingsStore.DataDirectory(), QueueFolderName, QueueFileName)
            ' Loading and recovery run before Start can create the worker, so no item is really in
            ' flight when Processing states are reset.
            _items = LoadFromDisk()
            RecoverProcessingItems()
        End Sub

#Region "Lifecycle"

        Public ReadOnly Property StoragePath As String
            Get
                Return _storagePath
            End Get
        End Property

        Public ReadOnly Property IsPaused As Boolean
            Get
                SyncLock _sync
                    Return _isPaused
                End SyncLock
            End Get
        End Property

        Public Sub Start()
            SyncLock _sync
                ' Checked and set under the lock so repeated or concurrent calls create at most
                ' one worker thread.
                If _started Then Return
                _started = True
                _stopRequested = False
            End SyncLock

            _workerThread = New Thread(AddressOf WorkerLoop)
            ' Background so a worker blocked in a send cannot keep the process alive on exit.
            _workerThread.IsBackground = True
            _workerThread.Name = "CalrelorAgent.QueueWorker"
            _workerThread.Start()

            AgentLogger.Info("WhatsApp queue started (path=" & _storagePath & ").")
        End Sub

        Public Sub StopWorker()
            SyncLock _sync
                If Not _started Then Return
                _stopRequested = True
            End SyncLock

            ' Wakes a worker idling in WaitOne so it sees the stop flag at once rather than after
            ' its 500 ms timeout.
            _wakeEvent.Set()

            Try
                If _workerThread IsNot Nothing AndAlso _workerThread.IsAlive Then
                    ' The stop flag is only read between messages, so a send in progress finishes
                    ' first. If the send outlasts the timeout, Join returns False and StopWorker
                    ' still returns.
                    _workerThread.Join(WorkerStopTimeoutMs)
                End If
            Catch ex As Exception
                AgentLogger.LogException("WhatsApp queue worker join failed.", ex)
            End Try

            ' Cleared after the join, so a later Start creates a new worker.
            SyncLock _sync
                _started = False
            End SyncLock

            AgentLogger.Info("WhatsApp queue stopped.")
        End Sub

#End Region

#Region "Enqueue / dequeue"

        ''' <summary>
        ''' Queues a message for later dispatch. Does NOT send immediately. Returns true
        ''' on success; on validation failure returns false with <paramref name="errorMessage"/> set.
        ''' </summary>
        Public Function Add(phoneNumber As String, message As String, ByRef errorMessage As String) As Boolean
            errorMessage = Nothing

            ' Validation runs outside the lock because it reads only the arguments. Gateway
            ' configuration is not checked here, so messages can be queued while it is incomplete
            ' and then fail at send time.
            Dim validationError = _service.ValidateMessage(phoneNumber, message)
            If validationError IsNot Nothing Then
                errorMessage = validationError
                Return False
            End If

            Dim item As New QueueItem With {
                .PhoneNumber = phoneNumber,
                .Message = message
            }

            SyncLock _sync
                ' Appending keeps insertion order, which TryDequeue relies on for FIFO.
                _items.Add(item)
                PersistLocked()
            End SyncLock

            ' Wake the worker so the new item is picked up immediately.
            _wakeEvent.Set()

            AgentLogger.Info("WhatsApp message queued (id=" & item.Id.ToString("N") & ").")
            Return True
        End Function

        ''' <summary>
        ''' Returns the next Pending item (FIFO) after marking it Processing, or Nothing
        ''' when paused or the queue holds no Pending items. Persists the transition.
        ''' </summary>
        Public Function TryDequeue() As QueueItem
            SyncLock _sync
                ' Pause only blocks new dequeues; an item already Processing still completes.
                If _isPaused Then Return Nothing

                ' Takes the earliest Pending item in list order. A retried item keeps its original
                ' position, so it goes ahead of Pending items added after it.
                Dim [next] = _items.FirstOrDefault(Function(i) i.State = QueueItemState.Pending)
                If [next] Is Nothing Then Return Nothing

                ' Lookup and state change happen under one lock. Cancel either sees Pending and
                ' wins, or sees Processing and refuses, so the worker never sends a cancelled
                ' item.
                [next].State = QueueItemState.Processing
                [next].LastAttemptAt = DateTime.UtcNow
                ' Persisted before the send, so a crash mid-send leaves Processing on disk. The
                ' constructor turns that back to Pending, and the message may then be sent a
                ' second time. A failed write is logged and the item is still sent.
                Try
                    PersistLocked()
                Catch ex As Exception
                    AgentLogger.LogException("WhatsApp queue file could not be written.", ex)
                End Try
                Return [next]
            End SyncLock
        End Function

#End Region

#Region "Completion transitions"

        ''' <summary>
        ''' item must be the instance returned by TryDequeue. The copies from GetItems are not in
        ''' the list, so changing one is never persisted.
        ''' </summary>
        Public Sub MarkSent(item As QueueItem)
            If item Is Nothing Then Return
            SyncLock _sync
                item.State = QueueItemState.Sent
                item.LastError = Nothing
                item.CompletedAt = DateTime.UtcNow
                PersistLocked()
            End SyncLock
            AgentLogger.Info("WhatsApp message sent (id=" & item.Id.ToString("N") & ").")
        End Sub

        Public Sub MarkFailed(item As QueueItem, errorMessage As String)
            If item Is Nothing Then Return
            SyncLock _sync
                ' Counts failures only; Retry resets it to zero.
                item.AttemptCount += 1
                item.State = QueueItemState.Failed
                ' Nothing falls back to a generic text; an empty string is stored as is.
                item.LastError = If(errorMessage, "Send failed.")
                ' CompletedAt is set for Failed too, so it marks the end of the last attempt, not
                ' only success.
                item.CompletedAt = DateTime.UtcNow
                PersistLocked()
            End SyncLock
            AgentLogger.Warn("WhatsApp message failed (id=" & item.Id.ToString("N") & ").")
        End Sub

#End Region

#Region "Retry / cancel / pause"

        ''' <summary>
        ''' Re-queues an existing Failed item. Returns false when the id is unknown or the
        ''' item is not currently Failed.
        ''' </summary>
        Public Function Retry(messageId As Guid) As Boolean
            SyncLock _sync
                ' Only Failed items match. Ids of Pending, Processing, Sent or Cancelled items
                ' return False just like unknown ids.
                Dim item = _items.FirstOrDefault(Function(i) i.Id = messageId AndAlso i.State = QueueItemState.Failed)
                If item Is Nothing Then Return False

                item.State = QueueItemState.Pending
                ' Id, CreatedAt, LastAttemptAt and list position are kept; only attempt count,
                ' error and completion time are reset.
                item.AttemptCount = 0
                item.LastError = Nothing
                item.CompletedAt = Nothing
                PersistLocked()
            End SyncLock

            _wakeEvent.Set()
            AgentLogger.Info("WhatsApp message queued for retry (id=" & messageId.ToString("N") & ").")
            Return True
        End Function

        ''' <summary>
        ''' Cancels a Pending or Failed item. Returns false when the id is unknown or the
        ''' item is Processing/Sent/already Cancelled.
        ''' </summary>
        Public Function Cancel(messageId As Guid) As Boolean
            SyncLock _sync
                ' Processing is excluded because the worker already holds that item and will
                ' overwrite its state when the send returns.
                Dim item = _items.FirstOrDefault(Function(i) i.Id = messageId AndAlso
                    (i.State = QueueItemState.Pending OrElse i.State = QueueItemState.Failed))
                If item Is Nothing Then Return False

                item.State = QueueItemState.Cancelled
                item.CompletedAt = DateTime.UtcNow
                PersistLocked()
            End SyncLock

            AgentLogger.Info("WhatsApp message cancelled (id=" & messageId.ToString("N") & ").")
            Return True
        End Function

        Public Sub Pause()
            SyncLock _sync
                _isPaused = True
            End SyncLock
            AgentLogger.Info("WhatsApp queue paused.")
        End Sub

        ''' <summary>
        ''' Removes every item left in a terminal state (Sent, Failed, Cancelled) from the
        ''' queue and persists the change. Returns the number removed. Safe to call
        ''' while the worker is running (only terminal items are removed).
        ''' </summary>
        Public Function ClearTerminalItems() As Integer
            Dim removed As Integer = 0

            SyncLock _sync
                ' Pending and Processing items are kept, so the item the worker is sending is
                ' never removed from under MarkSent or MarkFailed. Failed items are removed too
                ' and can no longer be retried.
                removed = _items.RemoveAll(Function(item) item.State = QueueItemState.Sent OrElse
                    item.State = QueueItemState.Failed OrElse
                    item.State = QueueItemState.Cancelled)
                ' No file write when nothing matched.
                If removed > 0 Then PersistLocked()
            End SyncLock

            If removed > 0 Then AgentLogger.Info("WhatsApp queue: cleared " & removed & " terminal record(s).")
            Return removed
        End Function

        Public Sub [Resume]()
            SyncLock _sync
                _isPaused = False
            End SyncLock

            ' Wake the worker so it immediately drains accumulated pending items.
            _wakeEvent.Set()
            AgentLogger.Info("WhatsApp queue resumed.")
        End Sub

#End Region

#Region "Status / inspection"

        ''' <summary>Returns a short one-line summary of counts per state plus the paused flag.</summary>
        Public Function GetStatusText() As String
            Dim pending As Integer = 0
            Dim processing As Integer = 0
            Dim sent As Integer = 0
            Dim failed As Integer = 0
            Dim cancelled As Integer = 0
            Dim paused As Boolean = False

            SyncLock _sync
                paused = _isPaused
                For Each item In _items
                    Select Case item.State
                        Case QueueItemState.Pending : pending += 1
                        Case QueueItemState.Processing : processing += 1
                        Case QueueItemState.Sent : sent += 1
                        Case QueueItemState.Failed : failed += 1
                        Case QueueItemState.Cancelled : cancelled += 1
                    End Select
                Next
            End SyncLock

            Return String.Format("Pending={0} Processing={1} Sent={2} Failed={3} Cancelled={4} Paused={5}",
                pending, processing, sent, failed, cancelled, paused)
        End Function

        ''' <summary>
        ''' Returns a detached snapshot of every queue item (in FIFO insertion order) so
        ''' callers can render and inspect them without holding the queue lock.
        ''' </summary>
        Public Function GetItems() As List(Of QueueItem)
            SyncLock _sync
                Dim snapshot As New List(Of QueueItem)()
                For Each item In _items
                    ' Field-by-field copy so callers cannot change queue state through the
                    ' returned items.
                    snapshot.Add(New QueueItem With {
                        .Id = item.Id,
                        .PhoneNumber = item.PhoneNumber,
                        .Message = item.Message,
                        .State = item.State,
                        .CreatedAt = item.CreatedAt,
                        .AttemptCount = item.AttemptCount,
                        .LastAttemptAt = item.LastAttemptAt,
                        .LastError = item.LastError,
                        .CompletedAt = item.CompletedAt
                    })
                Next
                Return snapshot
            End SyncLock
        End Function

#End Region

#Region "Background worker"

        ''' <summary>
        ''' Single, sequential consumer: pulls one Pending item at a time (FIFO), sends it,
        ''' and records the result. While paused nothing is dequeued (loop idles on the
        ''' wake signal). Sleeps on the event when the queue is empty.
        ''' </summary>
        Private Sub WorkerLoop()
            Do
                ' Honor a requested stop.
                Dim [stop] As Boolean = False
                SyncLock _sync
                    [stop] = _stopRequested
                End SyncLock
                If [stop] Then Return

                ' TryDequeue takes the lock itself, and the lock is not held across the send. A
                ' slow gateway therefore does not block Add, Cancel or status calls.
                Dim item = TryDequeue()
                If item Is Nothing Then
                    ' Paused or nothing pending - wait for a wake signal
                    ' (or a periodic timeout so a stuck wait can always be interrupted).
                    _wakeEvent.WaitOne(500)
                    Continue Do
                End If

                AgentLogger.Info("WhatsApp message processing (id=" & item.Id.ToString("N") & ").")

                Dim sendError As String = Nothing
                Dim success As Boolean = False
                Try
                    ' Any exception becomes an ordinary failure, so the item leaves Processing and
                    ' the loop keeps running.
                    success = _service.SendMessage(item.PhoneNumber, item.Message, sendError)
                Catch ex As Exception
                    sendError = "Unexpected send error."
                    AgentLogger.LogException("WhatsApp queue worker send threw an exception.", ex)
                End Try

                ' sendError may be Nothing here; MarkFailed then stores its default text. A queue
                ' file that cannot be written is logged, so the worker thread keeps running.
                Try
                    If success Then
                        MarkSent(item)
                    Else
                        MarkFailed(item, sendError)
                    End If
                Catch ex As Exception
                    AgentLogger.LogException("WhatsApp queue file could not be written.", ex)
                End Try
            Loop
        End Sub

        ''' <summary>
        ''' Recovers items left in <see cref="QueueItemState.Processing"/> (e.g. the process
        ''' crashed mid-send) back to <see cref="QueueItemState.Pending"/>.
        ''' </summary>
        Private Sub RecoverProcessingItems()
            Dim recovered As Integer = 0
            SyncLock _sync
                For Each item In _items
                    If item.State = QueueItemState.Processing Then
                        ' AttemptCount and LastAttemptAt are left as they were.
                        item.State = QueueItemState.Pending
                        recovered += 1
                    End If
                Next
                If recovered > 0 Then PersistLocked()
            End SyncLock

            If recovered > 0 Then
                AgentLogger.Info("WhatsApp queue: " & recovered & " interrupted item(s) recovered (Processing -> Pending).")
            End If
        End Sub

#End Region

#Region "Persistence"

        Private Function LoadFromDisk() As List(Of QueueItem)
            Try
                If File.Exists(_storagePath) Then
                    Dim json = File.ReadAllText(_storagePath)
                    Dim serializer As New JavaScriptSerializer()
                    ' A Nothing result is treated like a missing file.
                    Dim loaded = serializer.Deserialize(Of List(Of QueueItem))(json)
                    If loaded IsNot Nothing Then Return loaded
                End If
            Catch ex As Exception
                ' A corrupt file should not block startup; fall back to an empty queue.
                AgentLogger.Warn("WhatsApp queue file could not be read; starting with an empty queue.")
            End Try
            ' Also reached when the file does not exist, as on first run.
            Return New List(Of QueueItem)()
        End Function

        ''' <summary>Persists the whole queue. MUST be called holding <see cref="_sync"/>.</summary>
        Private Sub PersistLocked()
            ' No-op when the folder already exists.
            Directory.CreateDirectory(Path.GetDirectoryName(_storagePath))

            Dim serializer As New JavaScriptSerializer()
            Dim json = serializer.Serialize(_items)

            ' Write to a temp file then replace, so the main file is never half-written.
            Dim tempPath = _storagePath & ".tmp"
            ' A leftover .tmp from an interrupted write is overwritten here.
            File.WriteAllText(tempPath, json)
            If File.Exists(_storagePath) Then
                ' Nothing as the backup path: the previous file is replaced without keeping a
                ' copy.
                File.Replace(tempPath, _storagePath, Nothing)
            Else
                ' File.Replace needs an existing destination, so the first write moves the temp
                ' file instead.
                File.Move(tempPath, _storagePath)
            End If
        End Sub

#End Region

#Region "IDisposable"

        Public Sub Dispose() Implements IDisposable.Dispose
            StopWorker()
            _wakeEvent.Dispose()
        End Sub

#End Region

    End Class
End Namespace
