Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization
Imports TeltaDex.Agent.Networking
Imports TeltaDex.Agent.Settings

Namespace WhatsApp
    ''' <summary>
    ''' Client of an Evolution API v2 server at the configured base URL. Every call blocks until the
    ''' answer or the time-out, and reports failures through errorMessage instead of throwing.
    ''' </summary>
    Public NotInheritable Class EvolutionApi
        Implements IDisposable

        ''' <summary>
        ''' Only the reference to settings is kept. BaseUrl, InstanceName and ApiKey are read on
        ''' every call, so later edits to the same object take effect. The timeout is fixed here in
        ''' the constructor.
        ''' </summary>
        Private ReadOnly _settings As WhatsAppSettings
        Private ReadOnly _httpClient As HttpClient

        Public Sub New(settings As WhatsAppSettings)
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
            _settings = settings
            ' HttpClient.Timeout has a floor of 1 s, so 0 gives 1 s. The handler receives the raw
            ' value. When the timeout expires, HttpClient throws TaskCanceledException, which Send
            ' reports as a time-out.
            _httpClient = New HttpClient(New DohHttpMessageHandler(settings.RequestTimeoutSeconds)) With {
                .Timeout = TimeSpan.FromSeconds(Math.Max(1, settings.RequestTimeoutSeconds))
            }
        End Sub

        ''' <summary>
        ''' Only the digits of the phone number are sent, so "+966 50-123" goes out as "96650123".
        ''' </summary>
        Public Function SendText(phoneNumber As String, message As String, ByRef errorMessage As String) As Boolean
            ' A Nothing number becomes an empty string. Char.IsDigit also accepts non-ASCII
            ' decimal digits, such as Arabic-Indic ones, and these are sent unchanged.
            Dim body As New Dictionary(Of String, Object) From {
                {"number", New String(If(phoneNumber, String.Empty).Where(Function(c) Char.IsDigit(c)).ToArray())},
                {"text", message}
            }
            ' Any 2xx status counts as sent; the answer's content is not read. The instance name
            ' comes from settings, whereas GetPairingQr and GetConnectionState take it as an
            ' argument.
            Return Send(HttpMethod.Post, "message/sendText/" & _settings.InstanceName, New JavaScriptSerializer().Serialize(body), errorMessage) IsNot Nothing
        End Function

        Public Function TestConnection(ByRef errorMessage As String) As Boolean
            ' Only a 2xx status is checked. The reported state is not read, so an existing
            ' instance whose state is "close" still returns True.
            Return Send(HttpMethod.Get, "instance/connectionState/" & _settings.InstanceName, Nothing, errorMessage) IsNot Nothing
        End Function

        ''' <summary>
        ''' base64 comes back without its "data:image/png;base64," head, ready for
        ''' Convert.FromBase64String.
        ''' </summary>
        Public Function GetPairingQr(instanceName As String, ByRef base64 As String, ByRef code As String, ByRef errorMessage As String) As Boolean
            Dim answer = Send(HttpMethod.Get, "instance/connect/" & instanceName, Nothing, errorMessage)
            ' On failure, base64 and code are left as the caller passed them.
            If answer Is Nothing Then Return False

            ' A missing key gives an empty string through Convert.ToString, and the function still
            ' returns True.
            base64 = Convert.ToString(If(answer.ContainsKey("base64"), answer("base64"), Nothing))
            ' Everything up to the first comma is removed. If the value has no comma, IndexOf
            ' gives -1, the start index becomes 0, and the whole string is kept.
            If base64.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then base64 = base64.Substring(base64.IndexOf(","c) + 1)
            code = Convert.ToString(If(answer.ContainsKey("code"), answer("code"), Nothing))
            Return True
        End Function

        ''' <summary>
        ''' Returns "open", "connecting" or "close" as the server words it, Nothing on failure.
        ''' </summary>
        Public Function GetConnectionState(instanceName As String, ByRef errorMessage As String) As String
            Dim answer = Send(HttpMethod.Get, "instance/connectionState/" & instanceName, Nothing, errorMessage)
            ' When the answer lacks "instance" or "state", Nothing is returned while errorMessage
            ' stays Nothing, because only Send sets it.
            If answer Is Nothing OrElse Not answer.ContainsKey("instance") Then Return Nothing
            Dim instance = TryCast(answer("instance"), Dictionary(Of String, Object))
            If instance Is Nothing OrElse Not instance.ContainsKey("state") Then Return Nothing
            Return Convert.ToString(instance("state"))
        End Function

        ''' <summary>
        ''' Returns the JSON object of a 2xx answer (empty when the body holds none), or Nothing with
        ''' errorMessage set.
        ''' </summary>
        Private Function Send(method As HttpMethod, relativePath As String, jsonBody As String, ByRef errorMessage As String) As Dictionary(Of String, Object)
            ' Clearing first keeps a caller's earlier message from surviving a successful call.
            errorMessage = Nothing
            Try
                ' Trailing slashes are trimmed and exactly one is added. For example,
                ' ".../api/evolution/" plus "instance/connect/x" gives
                ' ".../api/evolution/instance/connect/x". The relative path is not escaped.
                Using request As New HttpRequestMessage(method, If(_settings.BaseUrl, String.Empty).TrimEnd("/"c) & "/" & relativePath)
                    request.Headers.TryAddWithoutValidation("apikey", _settings.ApiKey)
                    If jsonBody IsNot Nothing Then request.Content = New StringContent(jsonBody, Encoding.UTF8, "application/json")
                    Using response = _httpClient.SendAsync(request).GetAwaiter().GetResult()
                        Dim statusCode = CInt(response.StatusCode)
                        Select Case statusCode
                            Case 200 To 299
                                Dim body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                                Try
                                    ' A body that is not a JSON object, or is empty or
                                    ' unparseable, yields an empty dictionary, so the call still
                                    ' counts as a success.
                                    Return If(TryCast(New JavaScriptSerializer().DeserializeObject(body), Dictionary(Of String, Object)), New Dictionary(Of String, Object)())
                                Catch ex As Exception
                                    Return New Dictionary(Of String, Object)()
                                End Try
                            ' Bodies of non-2xx answers are never read; only the status code
                            ' reaches errorMessage.
                            Case 401, 403
                                errorMessage = "Evolution API key was refused (HTTP " & statusCode & ")."
                            Case 404
                                errorMessage = "Evolution API instance not found (HTTP 404)."
                            Case Else
                                errorMessage = "Evolution API request failed (HTTP " & statusCode & ")."
                        End Select
                    End Using
                End Using
            Catch ex As TaskCanceledException
                errorMessage = "Evolution API request timed out."
            Catch ex As Exception
                ' Only the exception's type name is reported, not its message.
                errorMessage = "Evolution API request failed (" & ex.GetType().Name & ")."
            End Try
            ' Every non-2xx status and every caught exception ends here.
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' HttpClient built with a handler also disposes that handler by default.
            _httpClient.Dispose()
        End Sub
    End Class
End Namespace
