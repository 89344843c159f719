' Routes outbound HttpClient requests either to the inner handler or through a custom path. The
' custom path is taken only for HTTPS on port 443 to hosts that DohDnsResolver reports as scoped.
' SendAsync decides with ShouldUseDoh, then ExecuteDohRequest runs on a thread-pool task: it
' resolves addresses with DohDnsResolver.Resolve, flattens request and content headers minus
' connection-level ones, buffers the body, and hands everything to DirectTlsHttp.Send.
' BuildResponseMessage rebuilds the returned RawHttpResponse into an HttpResponseMessage. Failures
' inside the send are mapped so that timeouts and cancellation surface as TaskCanceledException,
' as HttpClient itself reports timeouts, and other errors surface as HttpRequestException.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports TeltaDex.Agent.Logging

Namespace Networking
    ''' <summary>
    ''' DelegatingHandler for outbound HttpClient traffic. It intercepts only
    ''' HTTPS calls to scoped Evolution API hosts, resolves the host name with DoH,
    ''' and sends the HTTP request over TLS to the resolved addresses.
    ''' All other traffic is delegated to the inner handler.
    ''' </summary>
    Public NotInheritable Class DohHttpMessageHandler
        Inherits DelegatingHandler

        ''' <summary>
        ''' Whole-request budget in milliseconds, covering resolution, header and body preparation
        ''' and the TLS exchange; ExecuteDohRequest turns it into an absolute deadline per request.
        ''' </summary>
        Private ReadOnly _timeoutMilliseconds As Integer

        Public Sub New()
            ' Defaults to a 30-second budget.
            Me.New(30)
        End Sub

        Public Sub New(ByVal requestTimeoutSeconds As Integer)
            ' A new HttpClientHandler becomes the inner handler that carries all traffic not taken
            ' by the custom path.
            Me.New(requestTimeoutSeconds, New HttpClientHandler())
        End Sub

        Public Sub New(ByVal requestTimeoutSeconds As Integer, ByVal innerHandler As HttpMessageHandler)
            If innerHandler Is Nothing Then
                Throw New ArgumentNullException(NameOf(innerHandler))
            End If

            ' MyBase.SendAsync delegates to InnerHandler, and DelegatingHandler throws if it is
            ' unset when a request is delegated, so it is assigned here.
            Me.InnerHandler = innerHandler
            ' Seconds are clamped to at least 1, so 0 or -5 both give a budget of 1000 ms.
            _timeoutMilliseconds = Math.Max(1, requestTimeoutSeconds) * 1000
        End Sub

        Public Shared Function ShouldUseDoh(ByVal uri As Uri) As Boolean
            Return uri IsNot Nothing _
                AndAlso String.Equals(uri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) _
                AndAlso DohDnsResolver.IsScopedHost(uri.Host) _
                AndAlso uri.Port = 443
        End Function

        Protected Overrides Function SendAsync(ByVal request As HttpRequestMessage,
                                               ByVal cancellationToken As CancellationToken) _
                                              As Task(Of HttpResponseMessage)
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            If ShouldUseDoh(request.RequestUri) Then
                AgentLogger.Info("Evolution API request routed through the DoH/TLS transport (" &
                  request.RequestUri.Host & request.RequestUri.AbsolutePath & ").")
                ' The custom path blocks, so it is moved to the thread pool; the token given to
                ' Task.Run only prevents the start if it is already cancelled, and
                ' ExecuteDohRequest checks it again itself.
                Return Task.Run(Function() Me.ExecuteDohRequest(request, cancellationToken), cancellationToken)
            End If

            Return MyBase.SendAsync(request, cancellationToken)
        End Function

        Private Function ExecuteDohRequest(ByVal request As HttpRequestMessage,
                                           ByVal cancellationToken As CancellationToken) As HttpResponseMessage
            ' The deadline is taken before resolution, so time spent on DNS and on reading the
            ' body is deducted from what DirectTlsHttp.Send receives.
            Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(_timeoutMilliseconds)
            cancellationToken.ThrowIfCancellationRequested()

            Dim uri As Uri = request.RequestUri
            Dim host As String = uri.Host
            Dim addresses As IPAddress() = DohDnsResolver.Resolve(host, False, cancellationToken)
            ' A Nothing or empty address list counts as a failed lookup; this exception and any
            ' from reading the body are raised outside the Try below, so they are not remapped.
            If addresses Is Nothing OrElse addresses.Length = 0 Then
                Throw New HttpRequestException("Could not resolve the Evolution API host name (" & host & ").")
            End If

            ' Headers are flattened to one pair per value, so a header with two values appears
            ' twice, request headers first and content headers after.
            Dim headers As New List(Of KeyValuePair(Of String, String))()
            AddRequestHeaders(request.Headers, headers)

            Dim requestBody As Byte() = Nothing
            If request.Content IsNot Nothing Then
                AddRequestHeaders(request.Content.Headers, headers)
                ' The content is read fully into memory, blocking this pool thread; its headers
                ' were copied first.
                requestBody = request.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
            End If

            ' Checked again because the body read above may have taken a noticeable time.
            cancellationToken.ThrowIfCancellationRequested()
            ' The remaining budget is floored at 1 ms, so an expired deadline still gives a
            ' positive timeout; if resolution took 31 s of a 30 s budget, the negative difference
            ' becomes 1.
            Dim remainingMilliseconds As Integer = CInt(Math.Max(1.0R, (deadline - DateTime.UtcNow).TotalMilliseconds))

            Try
                Dim raw As RawHttpResponse = DirectTlsHttp.Send(host, addresses, uri.Port, request.Method.Method,
                                                                uri.PathAndQuery, headers, requestBody,
                                                                remainingMilliseconds, cancellationToken)
                Return BuildResponseMessage(request, raw)
            Catch ex As OperationCanceledException
                If cancellationToken.IsCancellationRequested Then
                    Throw New TaskCanceledException("Evolution API request timed out.", ex)
                End If
                Throw
            Catch ex As TimeoutException
                Throw New TaskCanceledException("Evolution API request timed out.", ex)
            Catch ex As HttpRequestException
                ' An HttpRequestException is kept as it is unless the token fired or a timeout
                ' appears somewhere in its inner-exception chain.
                If cancellationToken.IsCancellationRequested OrElse IsTimeoutException(ex) Then
                    Throw New TaskCanceledException("Evolution API request timed out.", ex)
                End If
                Throw
            Catch ex As Exception
                If cancellationToken.IsCancellationRequested OrElse IsTimeoutException(ex) Then
                    Throw New TaskCanceledException("Evolution API request timed out.", ex)
                End If
                ' Any other failure is wrapped, so apart from rethrown cancellations, callers see
                ' only HttpRequestException or TaskCanceledException from the send.
                Throw New HttpRequestException("Evolution API is not reachable.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Walks the exception and its InnerException chain and returns True at the first
        ''' TimeoutException, SocketException with TimedOut, or message containing "timed out" or
        ''' "timed-out" in any letter case.
        ''' </summary>
        Private Shared Function IsTimeoutException(ByVal ex As Exception) As Boolean
            Dim current As Exception = ex
            Do While current IsNot Nothing
                If TypeOf current Is TimeoutException Then
                    Return True
                End If

                Dim socketException As System.Net.Sockets.SocketException = TryCast(current, System.Net.Sockets.SocketException)
                If socketException IsNot Nothing AndAlso socketException.SocketErrorCode = System.Net.Sockets.SocketError.TimedOut Then
                    Return True
                End If

                If current.Message IsNot Nothing AndAlso
                   (current.Message.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    current.Message.IndexOf("timed-out", StringComparison.OrdinalIgnoreCase) >= 0) Then
                    Return True
                End If

                current = current.InnerException
            Loop
            Return False
        End Function

        ''' <summary>
        ''' A Nothing source or target does nothing; pairs are appended, so the order of calls sets
        ''' the order of headers.
        ''' </summary>
        Private Shared Sub AddRequestHeaders(ByVal source As HttpHeaders,
                                             ByVal target As List(Of KeyValuePair(Of String, String)))
            If source Is Nothing OrElse target Is Nothing Then
                Return
            End If

            For Each header As KeyValuePair(Of String, IEnumerable(Of String)) In source
                If IsSkippedRequestHeader(header.Key) Then
                    Continue For
                End If

                For Each value As String In header.Value
                    target.Add(New KeyValuePair(Of String, String)(header.Key, value))
                Next
            Next
        End Sub

        ''' <summary>
        ''' Empty names, Host and connection or framing headers are never copied into the forwarded
        ''' request; matching is case-insensitive through lower-casing.
        ''' </summary>
        Private Shared Function IsSkippedRequestHeader(ByVal name As String) As Boolean
            If String.IsNullOrEmpty(name) Then
                Return True
            End If

            Select Case name.ToLowerInvariant()
                Case "host", "connection", "expect",
                     "content-length", "transfer-encoding",
                     "proxy-connection", "proxy-authorization",
                     "upgrade", "te", "trailer"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Private Shared Function BuildResponseMessage(ByVal request As HttpRequestMessage,
                                                     ByVal raw As RawHttpResponse) As HttpResponseMessage
            Dim response As New HttpResponseMessage()
            ' The version is always reported as 1.1, whatever the server sent.
            response.Version = New Version(1, 1)
            response.RequestMessage = request
            ' Enum.ToObject accepts any integer, so a nonstandard status such as 599 still becomes
            ' an HttpStatusCode value, just without a named member.
            response.StatusCode = CType([Enum].ToObject(GetType(HttpStatusCode), raw.StatusCode), HttpStatusCode)
            response.ReasonPhrase = If(raw.ReasonPhrase, String.Empty)

            Dim body As Byte() = raw.Body
            If body Is Nothing Then
                body = New Byte() {}
            End If

            Dim content As New ByteArrayContent(body)
            ' With no Content-Type, a non-empty body gets application/json with charset utf-8 and
            ' an empty body gets none; a parsable type without a charset gains utf-8, so
            ' "text/plain" becomes "text/plain; charset=utf-8"; an unparsable type is added
            ' without validation.
            Dim contentType As String = raw.FindHeader("Content-Type")
            If String.IsNullOrWhiteSpace(contentType) Then
                If body.Length > 0 Then
                    content.Headers.ContentType = New MediaTypeHeaderValue("application/json") With {
                        .CharSet = "utf-8"
                    }
                End If
            Else
                Dim parsedContentType As MediaTypeHeaderValue = Nothing
                If MediaTypeHeaderValue.TryParse(contentType, parsedContentType) Then
                    If String.IsNullOrEmpty(parsedContentType.CharSet) Then
                        parsedContentType.CharSet = "utf-8"
                    End If
                    content.Headers.ContentType = parsedContentType
                Else
                    content.Headers.TryAddWithoutValidation("Content-Type", contentType)
                End If
            End If

            ' Content-Type is already set, and ByteArrayContent computes its own length, so both
            ' are skipped with hop-by-hop headers. Content-* names go to content headers and the
            ' rest to response headers, and a header that fails to add is ignored so the response
            ' is still returned.
            For Each header As KeyValuePair(Of String, String) In raw.Headers
                Dim name As String = header.Key
                If String.IsNullOrEmpty(name) OrElse
                   String.Equals(name, "Content-Type", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(name, "Content-Length", StringComparison.OrdinalIgnoreCase) OrElse
                   IsHopByHopHeader(name) Then
                    Continue For
                End If

                If IsContentHeader(name) Then
                    Try
                        content.Headers.TryAddWithoutValidation(name, header.Value)
                    Catch ex As Exception
                    End Try
                Else
                    Try
                        response.Headers.TryAddWithoutValidation(name, header.Value)
                    Catch ex As Exception
                    End Try
                End If
            Next

            response.Content = content
            Return response
        End Function

        Private Shared Function IsContentHeader(ByVal name As String) As Boolean
            ' A prefix test, so Content-Encoding or Content-Disposition counts as a content header
            ' too.
            Return name.StartsWith("Content-", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsHopByHopHeader(ByVal name As String) As Boolean
            ' Connection-specific headers that are dropped from the rebuilt response.
            Select Case name.ToLowerInvariant()
                Case "connection", "keep-alive", "proxy-authenticate",
                     "proxy-authorization", "te", "trailer",
                     "transfer-encoding", "upgrade"
                    Return True
                Case Else
                    Return False
            End Select
        End Function
    End Class
End Namespace
