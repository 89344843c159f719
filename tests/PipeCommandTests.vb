Imports System.IO
Imports System.Web.Script.Serialization
Imports TeltaDex.Agent.Forms
Imports TeltaDex.Agent.Settings
Imports TeltaDex.Agent.WhatsApp

''' <summary>
''' The pipe commands of AgentPipeServer.Dispatch, through a started engine and AgentPipeClient.
''' </summary>
Public Class PipeCommandTests
    ''' <summary>
    ''' An empty ApiKey makes every send fail at once with the not-configured error, so the queue
    ''' tests need no gateway and settle quickly.
    ''' </summary>
    Private Shared ReadOnly Unconfigured As New WhatsAppSettings With {.InstanceName = "main", .ApiKey = String.Empty}

    <Fact>
    Public Sub StatusAndVersionAnswer()
        Using agent As New RunningAgent(Unconfigured)
            Assert.Equal("OK:Running", agent.Command("STATUS"))
            Assert.Equal("OK:" & agent.Engine.Version, agent.Command("VERSION"))
        End Using
    End Sub

    <Fact>
    Public Sub PauseAndResumeShowInQueueStatus()
        Using agent As New RunningAgent(Unconfigured)
            ' A fresh data folder gives zero in every state; QSTATUS lists the counts in this
            ' fixed order, then the pause flag.
            Assert.Equal("OK:Pending=0 Processing=0 Sent=0 Failed=0 Cancelled=0 Paused=False", agent.Command("QSTATUS"))
            Assert.Equal("OK", agent.Command("PAUSE"))
            Assert.EndsWith("Paused=True", agent.Command("QSTATUS"))
            Assert.Equal("OK", agent.Command("RESUME"))
            Assert.EndsWith("Paused=False", agent.Command("QSTATUS"))
        End Using
    End Sub

    <Fact>
    Public Sub SendQueuesAndRefusesTooFewDigits()
        Using agent As New RunningAgent(Unconfigured)
            ' While paused, the worker leaves the item Pending, so the test can read it before it
            ' would fail.
            agent.Command("PAUSE")
            ' The payload's first line is the number; the rest, line breaks included, becomes the
            ' message, as the assertions below show.
            Assert.Equal("OK", agent.Command("SEND", "+966 50 123 4567" & vbLf & "Hello" & vbLf & "there"))
            Assert.Equal("ERR:Phone number has too few digits.", agent.Command("SEND", "12345" & vbLf & "Hi"))
            Dim item = agent.Engine.GetWhatsAppQueueItems().Single()
            Assert.Equal("+966 50 123 4567", item.PhoneNumber)
            Assert.Equal("Hello" & vbLf & "there", item.Message)
            Assert.Equal(QueueItemState.Pending, item.State)
            Using dialog As New WhatsAppQueueDialog(agent.Engine)
                ' The grid masks the number from its digits: 966501234567 has twelve, of which the
                ' first three and the last two show and the seven between become stars.
                Assert.Equal("966*******67", dialog._grid.Rows(0).Cells(1).Value)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SendManyCountsTheEntriesNotQueued()
        Using agent As New RunningAgent(Unconfigured)
            agent.Command("PAUSE")
            ' Entries split on ';' and each at its first '|': the first gives message a|b, the
            ' empty entry is skipped and not counted, and 222 has no '|', so one of two fails
            ' while the valid one is still queued.
            Assert.Equal("ERR:1 of 2 message(s) were not queued. Invalid phone|message entry.", agent.Command("SENDMANY", "0501234567|a|b;;222"))
            Assert.Equal("a|b", agent.Engine.GetWhatsAppQueueItems().Single().Message)
            Assert.Equal("OK", agent.Command("SENDMANY", "0501234567|one;0507654321|two"))
            Assert.Equal(3, agent.Engine.GetWhatsAppQueueItems().Count)
        End Using
    End Sub

    <Fact>
    Public Sub CancelRetryAndClearFollowTheItemStates()
        Using agent As New RunningAgent(Unconfigured)
            agent.Command("PAUSE")
            agent.Command("SENDMANY", "0501234567|one;0507654321|two")
            Dim items = agent.Engine.GetWhatsAppQueueItems()
            ' A Pending item can be cancelled, and a Cancelled one cannot then be retried.
            Assert.True(agent.Engine.CancelWhatsAppMessage(items(0).Id))
            Assert.False(agent.Engine.RetryWhatsAppMessage(items(0).Id))
            agent.Command("RESUME")
            ' On resume the cancelled item is left alone and the other is sent and fails; the
            ' items keep their order.
            Assert.Equal({QueueItemState.Cancelled, QueueItemState.Failed}, agent.SettledItems().Select(Function(i) i.State).ToArray())
            agent.Command("PAUSE")
            ' Paused again so the retried item stays Pending; a second cancel of the cancelled
            ' item is refused.
            Assert.True(agent.Engine.RetryWhatsAppMessage(items(1).Id))
            Assert.False(agent.Engine.CancelWhatsAppMessage(items(0).Id))
            ' Clearing history removes only the Cancelled item, because the retried one is Pending
            ' again.
            Assert.Equal(1, agent.Engine.ClearWhatsAppQueueHistory())
            Dim left = agent.Engine.GetWhatsAppQueueItems().Single()
            ' Retry keeps the item's Id and sets AttemptCount back to 0.
            Assert.Equal({items(1).Id.ToString(), "Pending", "0"}, {left.Id.ToString(), left.State.ToString(), left.AttemptCount.ToString()})
        End Using
    End Sub

    <Fact>
    Public Sub UnknownCommandIsRefused()
        Using agent As New RunningAgent(Unconfigured)
            Assert.Equal("ERR:Unknown command.", agent.Command("FLY"))
            Assert.Equal("ERR:Unknown command.", agent.Command(""))
        End Using
    End Sub

    <Fact>
    Public Sub StopAnswersThenSignalsTheExitEvent()
        Using agent As New RunningAgent(Unconfigured)
            Assert.Equal("OK", agent.Command("STOP"))
            ' STOP is answered first and the exit event is set afterwards, so the reply arrives
            ' and the wait then succeeds within five seconds.
            Assert.True(agent.ExitEvent.WaitOne(5000))
        End Using
    End Sub

    <Fact>
    Public Sub SetSecretReplacesTheSecret()
        Using agent As New RunningAgent(Unconfigured)
            Assert.Equal("OK", agent.Command("SETSECRET", "s3cret"))
            Assert.Equal("s3cret", TeltaDex.Agent.Core.LicenseValidator._secret)
        End Using
    End Sub

    <Fact>
    Public Sub UnconfiguredGatewayFailsTheItemAndTestConn()
        Using agent As New RunningAgent(Unconfigured)
            ' TESTCONN reports the missing key as an ERR reply, and a queued send fails with the
            ' same text as its LastError.
            Assert.Equal("ERR:Evolution ApiKey is not configured.", agent.Command("TESTCONN"))
            agent.Command("SEND", "0501234567" & vbLf & "Hi")
            Dim item = agent.SettledItems().Single()
            Assert.Equal(QueueItemState.Failed, item.State)
            Assert.Equal("Evolution ApiKey is not configured.", item.LastError)
        End Using
    End Sub

    <Fact>
    Public Sub QueueSurvivesRestartWithProcessingBackToPending()
        Using agent As New RunningAgent(Unconfigured)
            agent.Command("PAUSE")
            agent.Command("SEND", "0501234567" & vbLf & "Hi")
        End Using
        ' A crash during a send leaves the item Processing in the file.
        Dim queueFile = Path.Combine(SettingsStore.DataDirectory(), "whatsapp-queue", "whatsapp-queue.json")
        Dim serializer As New JavaScriptSerializer()
        ' The queue file is JavaScriptSerializer JSON of QueueItem objects, so the test can load,
        ' change and save it with the same serializer.
        Dim stored = serializer.Deserialize(Of List(Of QueueItem))(File.ReadAllText(queueFile))
        stored(0).State = QueueItemState.Processing
        File.WriteAllText(queueFile, serializer.Serialize(stored))

        ' Only a Pending item is sent again: an item left Processing would stay so.
        Using agent As New RunningAgent(keepData:=True)
            ' keepData keeps the edited file and the saved Unconfigured settings, so the loaded
            ' item is set back to Pending, sent once and fails with the same Id and one attempt.
            Dim item = agent.SettledItems().Single()
            Assert.Equal(stored(0).Id, item.Id)
            Assert.Equal(QueueItemState.Failed, item.State)
            Assert.Equal(1, item.AttemptCount)
            Assert.Equal("Evolution ApiKey is not configured.", item.LastError)
        End Using
    End Sub

    <Fact>
    Public Sub QueueWorkerRunsAgainAfterStopAndStart()
        TestSupport.ResetData()
        Using queue As New WhatsAppQueue(New WhatsAppService(Unconfigured))
            queue.Start()
            ' Stopping and starting again must leave a working worker: the item added afterwards
            ' is still processed and fails for the missing key.
            queue.StopWorker()
            queue.Start()
            queue.Add("0501234567", "Hi", Nothing)
            TestSupport.WaitUntil(Function() queue.GetItems().Single().State = QueueItemState.Failed)
            Assert.Equal(QueueItemState.Failed, queue.GetItems().Single().State)
        End Using
    End Sub

    <Fact>
    Public Sub UnwritableQueueFileDoesNotStopTheWorker()
        ' A listener that never answers holds the first send until its one-second time-out.
        Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        silent.Start()
        ' The base URL points at that listener and the key is not empty, so the sends pass the
        ' configuration check and reach the network.
        Dim settings As New WhatsAppSettings With {.BaseUrl = "http://" & silent.LocalEndpoint.ToString(), .InstanceName = "main", .ApiKey = "k", .RequestTimeoutSeconds = 1}
        Using agent As New RunningAgent(settings)
            agent.Command("PAUSE")
            agent.Command("SENDMANY", "0501234567|one;0507654321|two")
            agent.Command("RESUME")
            ' The folder is broken only once the first send is under way, so the state writes that
            ' follow it fail.
            TestSupport.WaitUntil(Function() agent.Engine.GetWhatsAppQueueItems()(0).State = QueueItemState.Processing)
            ' A file where the queue folder was makes every later write of the queue file fail.
            Dim folder = Path.Combine(SettingsStore.DataDirectory(), "whatsapp-queue")
            Directory.Delete(folder, True)
            File.WriteAllText(folder, String.Empty)
            Dim items = agent.SettledItems()
            ' Both items still end Failed: the worker goes on after the failed writes, and the
            ' second item times out like the first.
            Assert.Equal({"Failed", "Failed"}, items.Select(Function(i) i.State.ToString()).ToArray())
            Assert.Equal("Evolution API request timed out.", items(1).LastError)
        End Using
        silent.Stop()
    End Sub

    <Fact>
    Public Sub SettingsSavedLoadBack()
        TestSupport.ResetData()
        Assert.Equal("ar", SettingsStore.Load().Language)
        SettingsStore.Save(New WhatsAppSettings With {.Language = "en", .BaseUrl = "http://127.0.0.1:1/x", .InstanceName = "main", .ApiKey = "k", .RequestTimeoutSeconds = 12})
        Dim loaded = SettingsStore.Load()
        Assert.Equal({"en", "http://127.0.0.1:1/x", "main", "k", "12"}, {loaded.Language, loaded.BaseUrl, loaded.InstanceName, loaded.ApiKey, loaded.RequestTimeoutSeconds.ToString()})
        Assert.Equal("secret", SettingsStore.Unprotect(SettingsStore.Protect("secret")))
    End Sub
End Class
