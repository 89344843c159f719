Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Script.Serialization

Namespace Networking
    ''' <summary>
    ''' Resolves the Evolution API host through a DNS-over-HTTPS resolver in its JSON form. The
    ''' appSettings entry DohResolverUrl replaces the public resolver.
    ''' </summary>
    Public NotInheritable Class DohDnsResolver
        Private Const ScopedHost As String = "api.erp-vendor.example"
        Private Const DefaultResolverUrl As String = "https://cloudflare-dns.com/dns-query"

        ''' <summary>
        ''' A plain client: the resolver's own host is never sent through DohHttpMessageHandler.
        ''' </summary>
        Private Shared ReadOnly _httpClient As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}

        Private Sub New()
        End Sub

        Public Shared Function IsScopedHost(host As String) As Boolean
            Return String.Equals(host, ScopedHost, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Returns the addresses of the A (and, with includeIPv6, AAAA) records, empty when the
        ''' answer has none. An IP literal is returned as it is.
        ''' </summary>
        Public Shared Function Resolve(host As String, includeIPv6 As Boolean, cancellationToken As CancellationToken) As IPAddress()
            Dim literal As IPAddress = Nothing
            If IPAddress.TryParse(host, literal) Then Return {literal}

            Dim resolverUrl = If(ConfigurationManager.AppSettings("DohResolverUrl"), DefaultResolverUrl)
            Dim addresses As New List(Of IPAddress)()
            For Each recordType In If(includeIPv6, {"A", "AAAA"}, {"A"})
                Using request As New HttpRequestMessage(HttpMethod.Get, resolverUrl & "?name=" & Uri.EscapeDataString(host) & "&type=" & recordType)
                    request.Headers.Accept.ParseAdd("application/dns-json")
                    Using response = _httpClient.SendAsync(request, cancellationToken).GetAwaiter().GetResult()
                        response.EnsureSuccessStatusCode()
                        Dim answer = TryCast(New JavaScriptSerializer().DeserializeObject(response.Content.ReadAsStringAsync().GetAwaiter().GetResult()), Dictionary(Of String, Object))
                        If answer Is Nothing OrElse Not answer.ContainsKey("Answer") Then Continue For
                        ' CNAME records carry a name rather than an address, and are skipped.
                        For Each record As Dictionary(Of String, Object) In CType(answer("Answer"), Object())
                            Dim address As IPAddress = Nothing
                            If IPAddress.TryParse(Convert.ToString(record("data")), address) Then addresses.Add(address)
                        Next
                    End Using
                End Using
            Next
            Return addresses.ToArray()
        End Function
    End Class
End Namespace
