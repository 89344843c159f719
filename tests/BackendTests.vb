Imports System.IO
Imports System.Text.RegularExpressions
Imports StandIns
Imports TeltaDex.Agent.Backend
Imports TeltaDex.Agent.Forms
Imports TeltaDex.Agent.Settings

''' <summary>
''' The back-end stand-in on https://localhost:18491, the BackendBaseUrl of the tests' config.
''' </summary>
Public NotInheritable Class BackendFixture
    Implements IDisposable

    Public ReadOnly Server As BackendStandIn

    Public Sub New()
        Dim data = Path.Combine(TestSupport.RepositoryRoot(), "stubs", "data")
        Server = New BackendStandIn(New Dictionary(Of String, String) From {{"operator", "operator-pass"}}, Path.Combine(data, "notifications.json"),
                                    Path.Combine(data, "release.json"), Path.Combine(data, "package"), "https://localhost:18491")
        ' Start adds an HTTP prefix only for a port above 0, so this server answers on HTTPS port
        ' 18491 alone.
        Server.Start(0, 18491)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

''' <summary>
''' IClassFixture makes xUnit build one BackendFixture for the whole class and pass it to each
''' test's constructor, so all tests share one server.
''' </summary>
Public Class BackendTests
    Implements IClassFixture(Of BackendFixture)

    Private ReadOnly _backend As BackendFixture

    Public Sub New(backend As BackendFixture)
        _backend = backend
    End Sub

    <Fact>
    Public Sub SignInListMarkAndSignOut()
        Using agent As New RunningAgent()
            Dim engine = agent.Engine, errorMessage As String = Nothing
            Assert.False(engine.SignInToNotifications("operator", "wrong", errorMessage))
            Assert.Equal("Notifications sign-in failed. Check the username and password.", errorMessage)
            ' The spaces around the user name do not stop this sign-in, and success leaves the
            ' credentials stored for later use.
            Assert.True(engine.SignInToNotifications(" operator ", "operator-pass", errorMessage))
            Assert.True(engine.HasStoredNotificationCredentials)

            Dim items = engine.GetNotifications(errorMessage)
            Assert.Equal({"Invoice approved", "Maintenance window", "Welcome"}, items.Select(Function(n) n.Title).ToArray())
            Assert.Equal(New DateTime(2026, 12, 14, 9, 15, 0, DateTimeKind.Utc), items(0).CreatedAt)
            ' Two of the three items start unread; marking item 1 drops the count to 1, so item 1
            ' is among the unread ones.
            Assert.Equal(2, engine.GetUnreadNotificationCount(errorMessage))

            Assert.True(engine.MarkNotificationRead(1, errorMessage))
            Assert.Equal(1, engine.GetUnreadNotificationCount(errorMessage))
            Assert.False(engine.MarkNotificationRead(999, errorMessage))
            Assert.Equal("Backend resource not found (HTTP 404).", errorMessage)
            Assert.True(engine.MarkAllNotificationsRead(errorMessage))
            Assert.Equal(0, engine.GetUnreadNotificationCount(errorMessage))

            ' After sign-out GetNotifications does not sign in again; it returns an empty list
            ' with the sign-in-required text.
            engine.SignOutFromNotifications()
            Assert.False(engine.NotificationsAuthenticated)
            Assert.Empty(engine.GetNotifications(errorMessage))
            Assert.Equal("Notifications sign-in is required.", errorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub ForgottenTokenSignsInAgainFromStoredCredentials()
        Using agent As New RunningAgent()
            Dim errorMessage As String = Nothing
            Assert.True(agent.Engine.SignInToNotifications("operator", "operator-pass", errorMessage))
            ' The logs survive ResetData, so the sign-ins are counted now, and the test checks for
            ' exactly one more after the token is forgotten.
            Dim signIns = Regex.Matches(TestSupport.LogText(), "sign-in succeeded").Count
            _backend.Server.ForgetTokens()
            ' With its token refused, the engine signs in again from the stored credentials and
            ' still returns all three items without an error.
            Assert.Equal(3, agent.Engine.GetNotifications(errorMessage).Count)
            Assert.Null(errorMessage)
            Assert.Equal(signIns + 1, Regex.Matches(TestSupport.LogText(), "sign-in succeeded").Count)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCheckGivesTheNewerReleaseOnly()
        Using agent As New RunningAgent()
            Dim info As UpdateInfo = Nothing, errorMessage As String = Nothing
            Assert.True(agent.Engine.CheckForUpdates(info, errorMessage))
            Assert.Equal({"1.1.0", "Faster queue sending." & Environment.NewLine & "Arabic texts corrected.", "False", "https://localhost:18491/packages/TeltaDex.Agent-1.1.0.zip"},
                         {info.Version, info.ReleaseNotes, info.IsRequired.ToString(), info.DownloadUrl})
        End Using
        Using api As New BackendApi()
            Dim info As UpdateInfo = Nothing, errorMessage As String = Nothing
            ' Here the check succeeds yet leaves info Nothing, which is the no-newer-release
            ' outcome this test expects.
            Assert.True(api.CheckForUpdate("CALRELOR_AGENT", 2, info, errorMessage))
            Assert.Null(info)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateNowDownloadsRunsTheUpdaterAndStopsTheAgent()
        ' The updater stand-in stands in for the agent too, so its restart only logs a usage line.
        Dim agentFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim built = Path.GetDirectoryName(GetType(BackendTests).Assembly.Location)
        File.Copy(Path.Combine(built, "TeltaDex.Agent.Updater.exe"), Path.Combine(agentFolder, "TeltaDex.Agent.Updater.exe"))
        File.Copy(Path.Combine(built, "TeltaDex.Agent.Updater.exe"), Path.Combine(agentFolder, "TeltaDex.Agent.exe"))
        Dim updaterLog = Path.Combine(SettingsStore.DataDirectory(), "Logs", "updater.log")

        Using agent As New RunningAgent()
            Dim info As UpdateInfo = Nothing
            agent.Engine.CheckForUpdates(info, Nothing)
            Using dialog As New UpdateAvailableDialog(agent.Engine, info, Path.Combine(agentFolder, "TeltaDex.Agent.exe"))
                dialog.Show()
                ' PerformClick drives the button as a user would; WaitUntil pumps messages so the
                ' dialog's download and launch can finish.
                dialog._updateNowButton.PerformClick()
                TestSupport.WaitUntil(Function() dialog.DialogResult = DialogResult.OK)
                Assert.Equal(DialogResult.OK, dialog.DialogResult)
            End Using
            ' WaitOne(0) does not wait, so the dialog must already have stopped the agent when its
            ' result became OK.
            Assert.True(agent.ExitEvent.WaitOne(0))
        End Using

        Dim extracted = Path.Combine(agentFolder, "update-1.1.0.txt")
        ' The usage line comes from the restarted copy, and the updater starts it only after
        ' extracting, so both steps have run once it appears.
        TestSupport.WaitUntil(Function() File.Exists(updaterLog) AndAlso File.ReadAllText(updaterLog).Contains("Usage:"))
        Assert.StartsWith("Update 1.1.0", File.ReadAllText(extracted))
        Assert.Contains("Agent started again.", File.ReadAllText(updaterLog))
    End Sub
End Class
