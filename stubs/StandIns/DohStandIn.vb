' Stand-in for a DNS-over-HTTPS resolver in its JSON form, for tests and local runs only. It
' answers from the name=address pairs it was given instead of asking DNS.
Imports System.Net
Imports System.Net.Sockets

Public NotInheritable Class DohStandIn
    Inherits StandInServer

    Private ReadOnly _records As List(Of KeyValuePair(Of String, IPAddress))

    Public Sub New(records As IEnumerable(Of KeyValuePair(Of String, IPAddress)))
        _records = records.ToList()
    End Sub

    Protected Overrides ReadOnly Property JsonContentType As String = "application/dns-json"

    Protected Overrides Function Handle(request As HttpListenerRequest, body As String, ByRef status As Integer) As Object
        If request.Url.AbsolutePath <> "/dns-query" Then
            status = 404
            Return Message("Not found")
        End If
        Dim name = If(request.QueryString("name"), String.Empty).TrimEnd("."c)
        Dim ipv6 = String.Equals(request.QueryString("type"), "AAAA", StringComparison.OrdinalIgnoreCase)
        Dim known = _records.Where(Function(r) String.Equals(r.Key, name, StringComparison.OrdinalIgnoreCase)).ToList()

        ' Status 3 is NXDOMAIN: the name does not exist.
        Dim reply As New Dictionary(Of String, Object) From {
            {"Status", If(known.Count = 0, 3, 0)},
            {"Question", {New Dictionary(Of String, Object) From {{"name", name}, {"type", If(ipv6, 28, 1)}}}}
        }
        Dim answers = known.Where(Function(r) (r.Value.AddressFamily = AddressFamily.InterNetworkV6) = ipv6).
            Select(Function(r) New Dictionary(Of String, Object) From {{"name", name}, {"type", If(ipv6, 28, 1)}, {"TTL", 300}, {"data", r.Value.ToString()}}).ToArray()
        If answers.Length > 0 Then reply("Answer") = answers
        Return reply
    End Function
End Class
