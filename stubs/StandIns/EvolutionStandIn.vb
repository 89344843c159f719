' Stand-in for an Evolution API v2 server, for tests and local runs only. It keeps its instances in
' memory and appends each accepted message to an outbox file instead of reaching WhatsApp. The phone
' that scans a pairing code is not rebuilt: an instance turns "open" on the third state query after
' its code was handed out.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Public NotInheritable Class EvolutionStandIn
    Inherits StandInServer

    Private NotInheritable Class Instance
        Public State As String
        Public QueriesSinceCode As Integer = -1
    End Class

    Private ReadOnly _apiKey As String
    Private ReadOnly _outboxPath As String
    Private ReadOnly _instances As New Dictionary(Of String, Instance)(StringComparer.Ordinal)

    ''' <summary>
    ''' instances maps a name to True (connected, "open") or False ("close").
    ''' </summary>
    Public Sub New(apiKey As String, instances As Dictionary(Of String, Boolean), outboxPath As String)
        _apiKey = apiKey
        _outboxPath = outboxPath
        For Each pair In instances
            _instances(pair.Key) = New Instance With {.State = If(pair.Value, "open", "close")}
        Next
    End Sub

    Protected Overrides Function Handle(request As HttpListenerRequest, body As String, ByRef status As Integer) As Object
        ' Any path prefix is accepted, as the agent's base URL may carry one.
        Dim match = Regex.Match(request.Url.AbsolutePath, "/(message/sendText|instance/connectionState|instance/connect)/([^/]+)$")
        If Not match.Success Then
            status = 404
            Return Message("Cannot " & request.HttpMethod & " " & request.Url.AbsolutePath)
        End If
        If request.Headers("apikey") <> _apiKey Then
            status = 401
            Return Message("Unauthorized")
        End If
        Dim name = Uri.UnescapeDataString(match.Groups(2).Value)
        If Not _instances.ContainsKey(name) Then
            status = 404
            Return Message("The """ & name & """ instance does not exist")
        End If

        SyncLock _instances
            Dim instance = _instances(name)
            Select Case match.Groups(1).Value
                Case "message/sendText"
                    Return SendText(name, instance, ParseJson(body), status)
                Case "instance/connectionState"
                    If instance.QueriesSinceCode >= 0 Then
                        instance.QueriesSinceCode += 1
                        If instance.QueriesSinceCode >= 3 Then
                            instance.State = "open"
                            instance.QueriesSinceCode = -1
                        End If
                    End If
                    Return StateOf(name, instance)
                Case Else
                    If instance.State = "open" Then Return StateOf(name, instance)
                    instance.State = "connecting"
                    instance.QueriesSinceCode = 0
                    Dim code = "2@" & Convert.ToBase64String(Guid.NewGuid().ToByteArray())
                    Return New Dictionary(Of String, Object) From {
                        {"pairingCode", Nothing},
                        {"code", code},
                        {"base64", "data:image/png;base64," & Convert.ToBase64String(DrawCode(code))},
                        {"count", 1}
                    }
            End Select
        End SyncLock
    End Function

    Private Function SendText(name As String, instance As Instance, request As Dictionary(Of String, Object), ByRef status As Integer) As Object
        Dim number = Convert.ToString(If(request.ContainsKey("number"), request("number"), Nothing))
        Dim text = Convert.ToString(If(request.ContainsKey("text"), request("text"), Nothing))
        If instance.State <> "open" Then
            status = 400
            Return Message("The """ & name & """ instance is not connected")
        End If
        If number = String.Empty OrElse Not number.All(Function(c) Char.IsDigit(c)) Then
            status = 400
            Return Message("Invalid number: " & number)
        End If

        Dim record As New Dictionary(Of String, Object) From {
            {"time", DateTime.UtcNow.ToString("o")}, {"instance", name}, {"number", number}, {"text", text}
        }
        File.AppendAllText(_outboxPath, New JavaScriptSerializer().Serialize(record) & Environment.NewLine)
        status = 201
        Return New Dictionary(Of String, Object) From {
            {"key", New Dictionary(Of String, Object) From {{"remoteJid", number & "@s.whatsapp.net"}, {"fromMe", True}, {"id", Guid.NewGuid().ToString("N").ToUpperInvariant()}}},
            {"status", "PENDING"}
        }
    End Function

    Private Shared Function StateOf(name As String, instance As Instance) As Object
        Return New Dictionary(Of String, Object) From {
            {"instance", New Dictionary(Of String, Object) From {{"instanceName", name}, {"state", instance.State}}}
        }
    End Function

    ''' <summary>
    ''' A 25x25 grid of squares taken from the code's hash: it looks like a QR code but is not one.
    ''' </summary>
    Private Shared Function DrawCode(code As String) As Byte()
        Dim hash As Byte()
        Using sha As SHA256 = SHA256.Create()
            hash = sha.ComputeHash(Encoding.UTF8.GetBytes(code))
        End Using
        Using image As New Bitmap(250, 250), graphics = Drawing.Graphics.FromImage(image), output As New MemoryStream()
            graphics.Clear(Color.White)
            For cell = 0 To 624
                If (hash((cell \ 8) Mod hash.Length) >> (cell Mod 8) And 1) = 1 Then graphics.FillRectangle(Brushes.Black, (cell Mod 25) * 10, (cell \ 25) * 10, 10, 10)
            Next
            image.Save(output, ImageFormat.Png)
            Return output.ToArray()
        End Using
    End Function
End Class
