Imports StandIns
Imports System.Drawing
Imports System.IO
Imports TeltaDex.Agent.Settings
Imports TeltaDex.Agent.WhatsApp

''' <summary>
''' An Evolution API stand-in on a free port: "main" connected, "phone2" not.
''' </summary>
Public NotInheritable Class EvolutionFixture
    Implements IDisposable

    ''' <summary>
    ''' Temporary file path handed to the server, which records each outgoing message there as a
    ''' line; tests read the last line of this file to check what was sent.
    ''' </summary>
    Public ReadOnly Outbox As String = Path.GetTempFileName()
    Public ReadOnly BaseUrl As String
    Private ReadOnly _server As EvolutionStandIn

    Public Sub New()
        Dim port = TestSupport.FreePort()
        BaseUrl = "http://127.0.0.1:" & port & "/api/evolution"
        ' The server accepts only the key "test-key", which is why Settings defaults to that key;
        ' tests pass a different key to get a refusal.
        _server = New EvolutionStandIn("test-key", New Dictionary(Of String, Boolean) From {{"main", True}, {"phone2", False}}, Outbox)
        _server.Start(port)
    End Sub

    ''' <summary>
    ''' The defaults name the connected instance and the accepted key, so a test overrides just one
    ''' argument to cause one specific failure.
    ''' </summary>
    Public Function Settings(Optional instanceName As String = "main", Optional apiKey As String = "test-key") As WhatsAppSettings
        Return New WhatsAppSettings With {.BaseUrl = BaseUrl, .InstanceName = instanceName, .ApiKey = apiKey}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Dispose()
    End Sub
End Class

''' <summary>
''' As an xUnit class fixture, one server and one outbox file are shared by every test here, so the
''' outbox keeps growing across tests.
''' </summary>
Public Class WhatsAppTests
    Implements IClassFixture(Of EvolutionFixture)

    Private ReadOnly _evolution As EvolutionFixture

    Public Sub New(evolution As EvolutionFixture)
        _evolution = evolution
    End Sub

    <Fact>
    Public Sub SendReachesTheOutboxAndTheItemTurnsSent()
        Using agent As New RunningAgent(_evolution.Settings())
            ' The number "+966 (50) 123-4567" must arrive as the digits 966501234567, and the
            ' lines after the first are joined with a newline to form the text "Salam\nfriend".
            Assert.Equal("OK", agent.Command("SEND", "+966 (50) 123-4567" & vbLf & "Salam" & vbLf & "friend"))
            Dim item = agent.SettledItems().Single()
            Assert.Equal(QueueItemState.Sent, item.State)
            ' Last() is needed because earlier tests may already have written lines to the shared
            ' outbox.
            Assert.Contains("""instance"":""main"",""number"":""966501234567"",""text"":""Salam\nfriend""", File.ReadAllLines(_evolution.Outbox).Last())
        End Using
    End Sub

    <Fact>
    Public Sub RefusedKeyAndUnconnectedInstanceFailTheItem()
        ' With the wrong key the server answers HTTP 401, and the item fails with that reason in
        ' LastError.
        Using agent As New RunningAgent(_evolution.Settings(apiKey:="wrong-key"))
            agent.Command("SEND", "0501234567" & vbLf & "Hi")
            Dim item = agent.SettledItems().Single()
            Assert.Equal(QueueItemState.Failed, item.State)
            Assert.Equal("Evolution API key was refused (HTTP 401).", item.LastError)
        End Using
        ' "phone2" exists on the server but is not connected, so the send gets HTTP 400 and the
        ' item fails.
        Using agent As New RunningAgent(_evolution.Settings(instanceName:="phone2"))
            agent.Command("SEND", "0501234567" & vbLf & "Hi")
            Dim item = agent.SettledItems().Single()
            Assert.Equal(QueueItemState.Failed, item.State)
            Assert.Equal("Evolution API request failed (HTTP 400).", item.LastError)
        End Using
    End Sub

    <Fact>
    Public Sub TestConnFindsKnownInstancesOnly()
        Using agent As New RunningAgent(_evolution.Settings())
            Assert.Equal("OK", agent.Command("TESTCONN"))
        End Using
        Using agent As New RunningAgent(_evolution.Settings(instanceName:="nobody"))
            Assert.Equal("ERR:Evolution API instance not found (HTTP 404).", agent.Command("TESTCONN"))
        End Using
        Dim closed = _evolution.Settings()
        ' No server is started on this second free port, so the request cannot connect and the
        ' error names the exception type.
        closed.BaseUrl = "http://127.0.0.1:" & TestSupport.FreePort() & "/api/evolution"
        Using agent As New RunningAgent(closed)
            Assert.Equal("ERR:Evolution API request failed (HttpRequestException).", agent.Command("TESTCONN"))
        End Using
        ' An empty BaseUrl is reported as a configuration error, with no HTTP code in the message.
        closed.BaseUrl = String.Empty
        Using agent As New RunningAgent(closed)
            Assert.Equal("ERR:Evolution BaseUrl is not configured.", agent.Command("TESTCONN"))
        End Using
    End Sub

    <Fact>
    Public Sub PairingGivesAnImageThenOpensOnTheThirdStateQuery()
        Using api As New EvolutionApi(_evolution.Settings())
            Dim base64 As String = Nothing, code As String = Nothing, errorMessage As String = Nothing
            Assert.True(api.GetPairingQr("phone2", base64, code, errorMessage))
            Assert.NotEmpty(code)
            ' The base64 string must decode to a readable image, and the server's QR image is 250
            ' pixels wide.
            Using image = Drawing.Image.FromStream(New MemoryStream(Convert.FromBase64String(base64)))
                Assert.Equal(250, image.Width)
            End Using
            ' Three state queries are made in a row: the first two report "connecting" and the
            ' third reports "open".
            Dim states = Enumerable.Range(1, 3).Select(Function(i) api.GetConnectionState("phone2", errorMessage)).ToArray()
            Assert.Equal({"connecting", "connecting", "open"}, states)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsDialogTestsTheBaseUrlOfTheSettingsFile()
        ' Data is reset before saving, so the dialog loads only the settings saved on the next
        ' line.
        TestSupport.ResetData()
        SettingsStore.Save(_evolution.Settings())
        Using dialog As New SettingsDialog()
            dialog.Show()
            dialog._testButton.PerformClick()
            ' The test button is disabled while the check runs, so waiting for it to be enabled
            ' again waits for the result.
            TestSupport.WaitUntil(Function() dialog._testButton.Enabled)
            ' The expected status text depends on the current UI language, so it is chosen by
            ' Localization.UILanguage.Text.
            Assert.Equal(Localization.UILanguage.Text("الاتصال سليم.", "Connection OK."), dialog._statusLabel.Text)
        End Using
    End Sub
End Class
