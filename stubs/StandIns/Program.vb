' Starts the stand-in servers from the command line, for local runs of the agent:
'   StandIns.exe evolution --port P [--https-port P] --apikey K --instance NAME=open|close ... --outbox FILE
'   StandIns.exe doh --port P [--https-port P] --host NAME=ADDRESS ...
'   StandIns.exe backend --port P --https-port P --user NAME:PASSWORD ... --notifications FILE --release FILE --package-folder DIR
' Several servers can share one process: "evolution ... -- doh ... -- backend ...". It runs until
' it is killed.
Imports System.Net
Imports System.Threading

Public Module Program
    Public Sub Main(args As String())
        Dim servers As New List(Of StandInServer)()
        Dim part As New List(Of String)()
        For Each arg In args.Concat({"--"})
            If arg <> "--" Then
                part.Add(arg)
                Continue For
            End If
            If part.Count > 0 Then servers.Add(StartServer(part(0), part.Skip(1).ToList()))
            part.Clear()
        Next
        Console.WriteLine("Stand-ins ready.")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Function StartServer(kind As String, options As List(Of String)) As StandInServer
        Dim server As StandInServer
        Select Case kind
            Case "evolution"
                server = New EvolutionStandIn(Values(options, "--apikey").Single(),
                    Values(options, "--instance").ToDictionary(Function(v) v.Split("="c)(0), Function(v) v.Split("="c)(1) = "open"),
                    Values(options, "--outbox").Single())
            Case "doh"
                server = New DohStandIn(Values(options, "--host").Select(Function(v) New KeyValuePair(Of String, IPAddress)(v.Split("="c)(0), IPAddress.Parse(v.Split("="c)(1)))))
            Case "backend"
                server = New BackendStandIn(Values(options, "--user").ToDictionary(Function(v) v.Split(":"c)(0), Function(v) v.Substring(v.IndexOf(":"c) + 1)),
                    Values(options, "--notifications").Single(), Values(options, "--release").Single(), Values(options, "--package-folder").Single(),
                    "https://localhost:" & Values(options, "--https-port").Single())
            Case Else
                Throw New ArgumentException("Unknown stand-in: " & kind)
        End Select
        server.Start(CInt(Values(options, "--port").DefaultIfEmpty("0").Single()), CInt(Values(options, "--https-port").DefaultIfEmpty("0").Single()))
        Console.WriteLine("{0} listening: {1}", kind, String.Join(" ", options))
        Return server
    End Function

    Private Function Values(options As List(Of String), name As String) As IEnumerable(Of String)
        Return Enumerable.Range(0, Math.Max(0, options.Count - 1)).Where(Function(i) options(i) = name).Select(Function(i) options(i + 1))
    End Function
End Module
