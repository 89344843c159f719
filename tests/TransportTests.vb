Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Text
Imports System.Threading
Imports StandIns
Imports TeltaDex.Agent.Networking
Imports TeltaDex.Agent.Settings
Imports TeltaDex.Agent.WhatsApp

''' <summary>
''' HTTPS stand-ins: a DoH resolver that knows the Evolution host as 127.0.0.1, the Evolution API on
''' port 443, and the back end, whose package comes chunked.
''' </summary>
Public NotInheritable Class TransportFixture
    Implements IDisposable

    Public ReadOnly Outbox As String = Path.GetTempFileName()
    ''' <summary>
    ''' A port free when picked, used both for the back end and for the package links it builds.
    ''' </summary>
    Public ReadOnly BackendPort As Integer = TestSupport.FreePort()
    Private ReadOnly _servers As New List(Of StandInServer)()

    Public Sub New()
        Dim doh As New DohStandIn({New KeyValuePair(Of String, IPAddress)("api.erp-vendor.example", IPAddress.Loopback)})
        doh.Start(0, 18453)
        ' One open instance named main and the key the tests send; port 443 lets a default base
        ' URL without a port reach it.
        Dim evolution As New EvolutionStandIn("test-key", New Dictionary(Of String, Boolean) From {{"main", True}}, Outbox)
        evolution.Start(0, 443)
        Dim data = Path.Combine(TestSupport.RepositoryRoot(), "stubs", "data")
        ' No users, since these tests never sign in; its package is what
        ' ChunkedGetAndJsonPostComeBackWhole downloads.
        Dim backend As New BackendStandIn(New Dictionary(Of String, String)(), Path.Combine(data, "notifications.json"), Path.Combine(data, "release.json"), Path.Combine(data, "package"), "https://localhost:" & BackendPort)
        backend.Start(0, BackendPort)
        _servers.AddRange({doh, evolution, backend})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _servers.ForEach(Sub(s) s.Dispose())
    End Sub
End Class

Public Class TransportTests
    Implements IClassFixture(Of TransportFixture)

    Private ReadOnly _stubs As TransportFixture

    Public Sub New(stubs As TransportFixture)
        _stubs = stubs
    End Sub

    <Fact>
    Public Sub ResolverAnswersKnownNamesOnly()
        ' The upper-case name still matches, and an unknown name gives an empty result rather than
        ' an exception.
        Assert.Equal({IPAddress.Loopback}, DohDnsResolver.Resolve("API.erp-vendor.example", False, CancellationToken.None))
        Assert.Empty(DohDnsResolver.Resolve("missing.erp-vendor.example", True, CancellationToken.None))
    End Sub

    <Fact>
    Public Sub ChunkedGetAndJsonPostComeBackWhole()
        ' The TLS host name and the address are passed apart, so the certificate is checked
        ' against localhost while the socket goes to loopback.
        Dim package = DirectTlsHttp.Send("localhost", {IPAddress.Loopback}, _stubs.BackendPort, "GET", "/packages/TeltaDex.Agent-1.1.0.zip",
                                         New List(Of KeyValuePair(Of String, String))(), Nothing, 5000, CancellationToken.None)
        Assert.Equal(200, package.StatusCode)
        Assert.Equal("chunked", package.FindHeader("Transfer-Encoding"))
        Using archive As New Compression.ZipArchive(New MemoryStream(package.Body))
            Assert.Equal("update-1.1.0.txt", archive.Entries.Single().FullName)
        End Using

        Dim headers As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("apikey", "test-key"), New KeyValuePair(Of String, String)("Content-Type", "application/json")}
        Dim sent = DirectTlsHttp.Send("api.erp-vendor.example", {IPAddress.Loopback}, 443, "POST", "/message/sendText/main", headers,
                                      Encoding.UTF8.GetBytes("{""number"":""966501234567"",""text"":""over TLS""}"), 5000, CancellationToken.None)
        Assert.Equal(201, sent.StatusCode)
        Assert.Equal("application/json", sent.FindHeader("Content-Type"))
        Assert.Contains("""status"":""PENDING""", Encoding.UTF8.GetString(sent.Body))
    End Sub

    <Fact>
    Public Sub HostNameOutsideTheCertificateFails()
        ' ThrowsAny accepts any exception type; IsType then requires exactly
        ' AuthenticationException for a name the certificate does not cover.
        Dim failure = Assert.ThrowsAny(Of Exception)(Function() DirectTlsHttp.Send("wrong.example", {IPAddress.Loopback}, 443, "GET", "/", Nothing, Nothing, 5000, CancellationToken.None))
        Assert.IsType(Of AuthenticationException)(failure)
    End Sub

    <Fact>
    Public Sub SilentListenerTimesOut()
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim started = DateTime.UtcNow
            Assert.Throws(Of TimeoutException)(Function() DirectTlsHttp.Send("localhost", {IPAddress.Loopback}, CType(silent.LocalEndpoint, IPEndPoint).Port, "GET", "/", Nothing, Nothing, 1000, CancellationToken.None))
            ' A 1000 ms time-out must take at least 900 ms and at most 4000 ms, leaving slack for
            ' a slow machine.
            Assert.InRange((DateTime.UtcNow - started).TotalMilliseconds, 900, 4000)
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DefaultBaseUrlGoesThroughDohAndTls()
        ' No BaseUrl is set, so the default one is used; the log line asserted below shows it went
        ' through the resolver and TLS transport.
        Using api As New EvolutionApi(New WhatsAppSettings With {.InstanceName = "main", .ApiKey = "test-key"})
            Dim errorMessage As String = Nothing
            Assert.True(api.TestConnection(errorMessage), errorMessage)
            Assert.True(api.SendText("+966 50 765 4321", "via DoH", errorMessage), errorMessage)
        End Using
        ' The number reached the gateway as digits only: +966 50 765 4321 became 966507654321.
        Assert.Contains("""number"":""966507654321"",""text"":""via DoH""", File.ReadAllText(_stubs.Outbox))
        Assert.Contains("Evolution API request routed through the DoH/TLS transport (api.erp-vendor.example/api/evolution/message/sendText/main).", TestSupport.LogText())
    End Sub
End Class
