' Wraps a backend's sign-in, notification and update-check HTTP endpoints behind synchronous
' methods that report failure through a ByRef error message instead of throwing. Each public call
' passes a request factory to Execute. Execute holds the shared lock, signs in from stored
' credentials when a bearer token is needed but absent, attaches the token and sends the request.
' On a first 401 it clears the token and tries once more. The token and credential fields are
' shared state guarded by _sync, and DoLoginCore is the only place that sets a non-empty token.
' Responses are parsed loosely: an optional "data" envelope is unwrapped and fields are looked up
' under several alternative key names, with neutral defaults when a key is missing or cannot be
' converted.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Networking

Namespace Backend
''' <summary>
''' Owns one HttpClient built over DohHttpMessageHandler and reuses it for every request until
''' Dispose.
''' </summary>
Public NotInheritable Class BackendApi
    Implements IDisposable

    ''' <summary>
    ''' Per-request timeout in seconds used by the parameterless constructor.
    ''' </summary>
    Public Const DefaultRequestTimeoutSeconds As Integer = 15
    ''' <summary>
    ''' A 10-second value for callers to pass to the constructor; it is above the 5-second floor, so
    ''' it is kept as given.
    ''' </summary>
    Public Const UpdateCheckTimeoutSeconds As Integer = 10

    ''' <summary>
    ''' Guards the token and credential fields. Execute and LogIn hold it across the whole network
    ''' exchange, so concurrent calls on one instance run one at a time. Monitor locks are
    ''' re-entrant, which lets LogIn reach Execute through DoLoginCore while already holding it.
    ''' </summary>
    Private ReadOnly _sync As New Object()
    Private ReadOnly _httpClient As HttpClient
    Private ReadOnly _timeoutSeconds As Integer
    ''' <summary>
    ''' Empty means not signed in; Execute treats an empty token as the signal to sign in from
    ''' stored credentials.
    ''' </summary>
    Private _token As String = String.Empty
    Private _username As String = String.Empty
    Private _password As String = String.Empty
    Private _disposed As Boolean = False

    Public Sub New()
        Me.New(DefaultRequestTimeoutSeconds)
    End Sub

    Public Sub New(requestTimeoutSeconds As Integer)
        ' Values below five seconds are raised, so 2 becomes 5 while 15 stays 15; the same value
        ' drives both the handler and HttpClient.Timeout.
        _timeoutSeconds = Math.Max(5, requestTimeoutSeconds)
        _httpClient = New HttpClient(New DohHttpMessageHandler(_timeoutSeconds)) With {
            .Timeout = TimeSpan.FromSeconds(_timeoutSeconds)
        }
    End Sub

    ''' <summary>
    ''' Reports only whether a token is held, without asking the server, so it can stay True until a
    ''' request comes back 401.
    ''' </summary>
    Public ReadOnly Property IsAuthenticated As Boolean
        Get
            SyncLock _sync
                Return _token <> String.Empty
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Shared: it depends only on persisted credentials, not on whether this instance has signed
    ''' in.
    ''' </summary>
    Public Shared ReadOnly Property HasStoredCredentials As Boolean
        Get
            Return NotificationCredentials.Load().HasValue
        End Get
    End Property

    Public Function LogIn(
        username As String,
        password As String,
        ByRef errorMessage As String) As Boolean

        errorMessage = Nothing
        ' The username is trimmed, but the password is kept exactly as given, so spaces around a
        ' password count.
        Dim trimmedUsername As String = If(username, String.Empty).Trim()
        Dim passwordText As String = If(password, String.Empty)

        If trimmedUsername = String.Empty OrElse passwordText = String.Empty Then
            errorMessage = "Username and password are required."
            Return False
        End If

        ' The lock spans both sign-in and saving, so no other call on this instance can clear or
        ' replace the token between the two steps.
        SyncLock _sync
            If Not DoLoginCore(trimmedUsername, passwordText, errorMessage) Then
                Return False
            End If

            ' Credentials are saved only after the server accepted them, so rejected passwords are
            ' never stored.
            Try
                Dim credentials As New NotificationCredentials() With {
                    .Username = trimmedUsername,
                    .Password = passwordText
                }
                NotificationCredentials.Save(credentials)
            Catch ex As Exception
                ' A save failure does not fail the sign-in. The instance stays authenticated but
                ' has no stored fallback if its token is later rejected.
                AgentLogger.Warn("Failed to persist notification credentials.")
            End Try

            Return True
        End SyncLock
    End Function

    Public Sub SignOut()
        SyncLock _sync
            _token = String.Empty
            _username = String.Empty
            _password = String.Empty
        End SyncLock

        ' Stored credentials are removed after the in-memory state, so the next authenticated call
        ' fails with "sign-in is required" instead of signing back in.
        NotificationCredentials.Clear()
        AgentLogger.Info("Backend notifications sign-out completed.")
    End Sub

    ''' <summary>
    ''' Network, sign-in and HTTP failures set errorMessage and return an empty list. A malformed
    ''' body only logs a warning and also yields an empty list, but with errorMessage Nothing, so
    ''' callers must check errorMessage to tell "none" from "failed".
    ''' </summary>
    Public Function GetNotifications(
        ByRef errorMessage As String) As List(Of NotificationItem)

        errorMessage = Nothing
        Dim exchange As ApiExchange = Execute(
            Function()
                Return New HttpRequestMessage(HttpMethod.Get, BuildUrl("/api/notifications"))
            End Function,
            True,
            True,
            errorMessage)

        If exchange Is Nothing Then
            Return New List(Of NotificationItem)()
        End If

        If Not IsSuccess(exchange.StatusCode) Then
            ClassifyError(exchange.StatusCode, errorMessage)
            Return New List(Of NotificationItem)()
        End If

        Return ParseNotificationList(exchange.Body)
    End Function

    ''' <summary>
    ''' Returns 0 both for "no unread" and for any failure; errorMessage distinguishes them for
    ''' transport and HTTP errors.
    ''' </summary>
    Public Function GetUnreadCount(ByRef errorMessage As String) As Integer
        errorMessage = Nothing
        Dim exchange As ApiExchange = Execute(
            Function()
                Return New HttpRequestMessage(HttpMethod.Get, BuildUrl("/api/notifications/unread-count"))
            End Function,
            True,
            True,
            errorMessage)

        If exchange Is Nothing Then
            Return 0
        End If

        If Not IsSuccess(exchange.StatusCode) Then
            ClassifyError(exchange.StatusCode, errorMessage)
            Return 0
        End If

        Return ParseUnreadCount(exchange.Body)
    End Function

    Public Function MarkRead(
        notificationId As Long,
        ByRef errorMessage As String) As Boolean

        errorMessage = Nothing
        ' The id is formatted with the invariant culture, so 42 gives
        ' "/api/notifications/42/read". The URL is built once, outside the factory, so a retry
        ' reuses it.
        Dim url As String = BuildUrl(
            "/api/notifications/" &
            notificationId.ToString(CultureInfo.InvariantCulture) & "/read")

        Dim exchange As ApiExchange = Execute(
            Function()
                Dim request As HttpRequestMessage = _
                    New HttpRequestMessage(HttpMethod.Post, url)
                request.Content = New StringContent(
                    "{}", Encoding.UTF8, "application/json")
                Return request
            End Function,
            True,
            True,
            errorMessage)

        If exchange Is Nothing Then
            Return False
        End If

        If Not IsSuccess(exchange.StatusCode) Then
            ClassifyError(exchange.StatusCode, errorMessage)
            Return False
        End If

        Return True
    End Function

    Public Function MarkAllRead(ByRef errorMessage As String) As Boolean
        errorMessage = Nothing
        Dim exchange As ApiExchange = Execute(
            Function()
                Dim request As HttpRequestMessage = _
                    New HttpRequestMessage(HttpMethod.Post, BuildUrl("/api/notifications/read-all"))
                request.Content = New StringContent(
                    "{}", Encoding.UTF8, "application/json")
                Return request
            End Function,
            True,
            True,
            errorMessage)

        If exchange Is Nothing Then
            Return False
        End If

        If Not IsSuccess(exchange.StatusCode) Then
            ClassifyError(exchange.StatusCode, errorMessage)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True with updateInfo Nothing when the server answered 2xx but reports no update or
    ''' the body cannot be parsed. False means only a transport or HTTP failure.
    ''' </summary>
    Public Function CheckForUpdate(
        product As String,
        versionCode As Integer,
        ByRef updateInfo As UpdateInfo,
        ByRef errorMessage As String) As Boolean

        updateInfo = Nothing
        errorMessage = Nothing
        ' The product is percent-escaped, so "my app" with code 17 yields
        ' "?product=my%20app&versionCode=17".
        Dim url As String =
            BuildUrl("/api/updates/check") &
            "?product=" & Uri.EscapeDataString(If(product, String.Empty)) &
            "&versionCode=" & versionCode.ToString(CultureInfo.InvariantCulture)

        Dim exchange As ApiExchange = Execute(
            Function()
                Return New HttpRequestMessage(HttpMethod.Get, url)
            End Function,
            False,
            False,
            errorMessage)

        If exchange Is Nothing Then
            Return False
        End If

        If Not IsSuccess(exchange.StatusCode) Then
            ClassifyError(exchange.StatusCode, errorMessage)
            Return False
        End If

        updateInfo = ParseUpdateInfo(exchange.Body)
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose call returns at once without touching the client again.
        If _disposed Then
            Return
        End If

        _disposed = True
        _httpClient.Dispose()
    End Sub

    ''' <summary>
    ''' Callers must hold _sync, which LogIn and Execute both do, because this method writes the
    ''' shared token and credential fields.
    ''' </summary>
    Private Function DoLoginCore(
        username As String,
        password As String,
        ByRef errorMessage As String) As Boolean

        errorMessage = Nothing
        Dim bodyDictionary As New Dictionary(Of String, Object) From {
            {"username", username},
            {"password", password}
        }
        ' The serializer escapes quotes and backslashes in the credentials, so they cannot break
        ' the JSON body.
        Dim bodyJson As String = New JavaScriptSerializer().Serialize(bodyDictionary)

        Dim exchange As ApiExchange = Execute(
            Function()
                Dim request As HttpRequestMessage = _
                    New HttpRequestMessage(HttpMethod.Post, BuildUrl("/api/auth/login"))
                request.Content = New StringContent(
                    bodyJson, Encoding.UTF8, "application/json")
                Return request
            End Function,
            False,
            False,
            errorMessage)

        If exchange Is Nothing Then
            Return False
        End If

        If Not IsSuccess(exchange.StatusCode) Then
            ' On the login endpoint, 401 and 403 mean wrong credentials, so they get a specific
            ' message instead of ClassifyError's generic one.
            If exchange.StatusCode = 401 OrElse exchange.StatusCode = 403 Then
                errorMessage = "Notifications sign-in failed. Check the username and password."
            Else
                ClassifyError(exchange.StatusCode, errorMessage)
            End If
            Return False
        End If

        Dim token As String = ExtractLoginToken(exchange.Body)
        ' A 2xx response without a recognisable token counts as a failure, and the existing token
        ' field is left as it was.
        If token = String.Empty Then
            errorMessage = "Backend returned no session token."
            Return False
        End If

        _token = token
        _username = username
        _password = password
        AgentLogger.Info("Backend notifications sign-in succeeded.")
        Return True
    End Function

    ''' <summary>
    ''' Execute calls this when a token is needed but empty, which includes the retry after a 401
    ''' cleared it. The persisted credentials are reused but not saved again.
    ''' </summary>
    Private Function TryAuthenticateWithStoredCredentials(
        ByRef errorMessage As String) As Boolean

        errorMessage = Nothing
        Dim credentials As NotificationCredentials = NotificationCredentials.Load()
        If Not credentials.HasValue Then
            errorMessage = "Notifications sign-in is required."
            Return False
        End If

        Dim loginError As String = Nothing
        If Not DoLoginCore(
            credentials.Username,
            credentials.Password,
            loginError) Then

            errorMessage = loginError
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Looks for the token first inside an object-valued "data" member, then at the top level. Both
    ''' {"data":{"jwt":"x"}} and {"accessToken":"x"} yield "x". If "data" holds a non-object, such
    ''' as a string, inner is Nothing and the result is empty.
    ''' </summary>
    Private Shared Function ExtractLoginToken(json As String) As String
        Try
            Dim serializer As New JavaScriptSerializer()
            Dim root As Object = serializer.DeserializeObject(json)
            Dim dictionary As Dictionary(Of String, Object) = _
                TryCast(root, Dictionary(Of String, Object))

            If dictionary Is Nothing Then
                Return String.Empty
            End If

            Dim candidate As Object = dictionary
            If dictionary.ContainsKey("data") AndAlso dictionary("data") IsNot Nothing Then
                candidate = dictionary("data")
            End If

            Dim inner As Dictionary(Of String, Object) = _
                TryCast(candidate, Dictionary(Of String, Object))
            If inner Is Nothing Then
                Return String.Empty
            End If

            Dim value As Object = FindValue(
                inner,
                "token",
                "accessToken",
                "access_token",
                "jwt")

            ' The top-level search runs only when a nested data object was searched first, so the
            ' same dictionary is never scanned twice.
            If value Is Nothing AndAlso Not ReferenceEquals(inner, dictionary) Then
                value = FindValue(
                    dictionary,
                    "token",
                    "accessToken",
                    "access_token",
                    "jwt")
            End If

            Return AsString(value)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' After unwrapping "data", three shapes are accepted: a single notification object, an object
    ''' holding an array under one of the container keys, or a bare array. For example,
    ''' {"data":{"items":[{...},{...}]}} gives two items, and {"data":[...]} takes the bare-array
    ''' path.
    ''' </summary>
    Private Shared Function ParseNotificationList(json As String) As List(Of NotificationItem)
        Dim result As New List(Of NotificationItem)()
        If String.IsNullOrWhiteSpace(json) Then
            Return result
        End If

        Try
            Dim serializer As New JavaScriptSerializer()
            Dim root As Object = serializer.DeserializeObject(json)
            Dim envelope As Object = UnwrapEnvelope(root)
            Dim dictionary As Dictionary(Of String, Object) =
                TryCast(envelope, Dictionary(Of String, Object))

            If dictionary IsNot Nothing Then
                ' Checked before the container keys, so an object that has, say, an "id" is
                ' returned as a one-item list and its other members are not searched for arrays.
                If LooksLikeNotification(dictionary) Then
                    Dim [single] As NotificationItem = ParseNotification(dictionary)
                    If [single] IsNot Nothing Then
                        result.Add([single])
                    End If
                    Return result
                End If

                Dim candidateArrays As String() = {
                    "items",
                    "notifications",
                    "list",
                    "results",
                    "records",
                    "data"
                }

                ' Key order matters. The first key holding a non-empty array wins and later keys
                ' are ignored, while an empty "items" array falls through to the next key.
                For Each container As String In candidateArrays
                    Dim candidate As Object = FindValue(dictionary, container)
                    Dim items As List(Of Object) = JsonArrayToList(candidate)

                    If items.Count > 0 Then
                        For Each entry As Object In items
                            ' Entries that are not JSON objects are skipped without a warning.
                            Dim dict As Dictionary(Of String, Object) =
                                TryCast(entry, Dictionary(Of String, Object))

                            If dict IsNot Nothing Then
                                Dim parsed As NotificationItem = ParseNotification(dict)

                                If parsed IsNot Nothing Then
                                    result.Add(parsed)
                                End If
                            End If
                        Next

                        Exit For
                    End If
                Next

                Return result
            End If

            ' Reached only when the envelope is not an object; a scalar gives an empty list here,
            ' so a bare string yields no items.
            Dim rootItems As List(Of Object) = JsonArrayToList(envelope)

            For Each entry As Object In rootItems
                Dim dict As Dictionary(Of String, Object) =
                    TryCast(entry, Dictionary(Of String, Object))

                If dict IsNot Nothing Then
                    Dim parsed As NotificationItem = ParseNotification(dict)

                    If parsed IsNot Nothing Then
                        result.Add(parsed)
                    End If
                End If
            Next
        Catch ex As Exception
            AgentLogger.Warn("Failed to parse the notifications response.")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' True when any of these keys exists with a non-null value. A key present with JSON null stops
    ''' FindValue at that name, so later names are not tried.
    ''' </summary>
    Private Shared Function LooksLikeNotification(
        container As Dictionary(Of String, Object)) As Boolean

        If container Is Nothing Then
            Return False
        End If

        Return FindValue(
            container,
            "id",
            "notificationId",
            "title",
            "message",
            "body",
            "type") IsNot Nothing
    End Function

    ''' <summary>
    ''' Never returns Nothing for a non-null dictionary. Missing fields become 0, empty text, False
    ''' or DateTime.MinValue, so an object with none of the keys still yields an item with Id 0.
    ''' </summary>
    Private Shared Function ParseNotification(
        container As Dictionary(Of String, Object)) As NotificationItem

        If container Is Nothing Then
            Return Nothing
        End If

        Dim item As New NotificationItem()
        item.Id = AsInt64(FindValue(container, "id", "notificationId"))
        item.Title = AsString(FindValue(container, "title", "subject", "heading"))
        item.Message = AsString(FindValue(container, "message", "body", "text"))
        item.Type = AsString(FindValue(container, "type", "notificationType"))
        item.Priority = AsString(FindValue(container, "priority", "level"))
        item.IsRead = AsBoolean(
            FindValue(container, "isRead", "is_read", "read", "seen"))
        item.CreatedAt = AsDateTime(
            FindValue(container, "createdAt", "created_at", "created", "date"))
        Return item
    End Function

    ''' <summary>
    ''' Accepts a bare number or an object with a count key. {"data":5} gives 5, and
    ''' {"data":{"unread_count":"7"}} gives 7 because Convert.ToInt64 parses the string.
    ''' </summary>
    Private Shared Function ParseUnreadCount(json As String) As Integer
        If String.IsNullOrWhiteSpace(json) Then
            Return 0
        End If

        Try
            Dim serializer As New JavaScriptSerializer()
            Dim root As Object = serializer.DeserializeObject(json)
            Dim envelope As Object = UnwrapEnvelope(root)

            Dim candidate As Object = envelope

            Dim dictionary As Dictionary(Of String, Object) =
                TryCast(envelope, Dictionary(Of String, Object))

            If dictionary IsNot Nothing Then
                Dim value As Object = FindValue(
                    dictionary,
                    "unreadCount",
                    "unread_count",
                    "count",
                    "total")

                If value Is Nothing Then
                    ' "value" is tried only after every count-style key came back Nothing.
                    value = FindValue(dictionary, "value")
                End If

                candidate = value
            End If

            ' A count beyond Int32 range overflows CInt, and the catch turns that into 0.
            Return CInt(AsInt64(candidate))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing unless an availability flag is truthy. Only then are the details read, from
    ''' a nested "update" object if one is present, otherwise from the same object.
    ''' </summary>
    Private Shared Function ParseUpdateInfo(json As String) As UpdateInfo
        If String.IsNullOrWhiteSpace(json) Then
            Return Nothing
        End If

        Try
            Dim serializer As New JavaScriptSerializer()
            Dim root As Object = serializer.DeserializeObject(json)
            Dim envelope As Object = UnwrapEnvelope(root)
            Dim dictionary As Dictionary(Of String, Object) = _
                TryCast(envelope, Dictionary(Of String, Object))

            If dictionary Is Nothing Then
                Return Nothing
            End If

            ' AsBoolean treats only true, "true", "1", "yes" and "on" as available; a missing flag
            ' is False.
            Dim available As Boolean = AsBoolean(
                FindValue(dictionary, "updateAvailable", "update_available", "available", "hasUpdate"))

            If Not available Then
                Return Nothing
            End If

            Dim updateContainer As Dictionary(Of String, Object) = dictionary
            Dim nestedObject As Object = FindValue(dictionary, "update")
            Dim nested As Dictionary(Of String, Object) = _
                TryCast(nestedObject, Dictionary(Of String, Object))

            If nested IsNot Nothing Then
                updateContainer = nested
            End If

            Dim info As New UpdateInfo()
            info.UpdateAvailable = True
            info.Product = AsString(FindValue(updateContainer, "product"))
            info.Version = AsString(
                FindValue(updateContainer, "version", "versionName"))
            ' A version code beyond Int32 range makes CInt throw, so the whole result becomes
            ' Nothing with a logged warning.
            info.VersionCode = CInt(AsInt64(
                FindValue(updateContainer, "versionCode", "version_code")))
            info.PackageType = AsString(
                FindValue(updateContainer, "packageType", "package_type", "type"))
            info.DownloadUrl = AsString(
                FindValue(updateContainer,
                    "downloadUrl", "download_url", "url", "packageUrl"))
            info.ReleaseNotes = ReleaseNotesText(
                FindValue(updateContainer, "releaseNotes", "release_notes", "notes", "changelog"))
            info.IsRequired = AsBoolean(
                FindValue(updateContainer, "isRequired", "required", "forceUpdate", "forced"))
            Return info
        Catch ex As Exception
            AgentLogger.Warn("Failed to parse the update-check response.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An array of notes is joined one per line, so ["a","b"] gives "a", a line break, then "b";
    ''' any other value is converted straight to text.
    ''' </summary>
    Private Shared Function ReleaseNotesText(value As Object) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim items As List(Of Object) = JsonArrayToList(value)
        If items.Count > 0 Then
            Dim builder As New StringBuilder()
            For Each note As Object In items
                ' The separator goes before every note except the first, so the text has no
                ' trailing line break.
                If builder.Length > 0 Then
                    builder.AppendLine()
                End If
                builder.Append(AsString(note))
            Next
            Return builder.ToString()
        End If

        Return AsString(value)
    End Function

    ''' <summary>
    ''' Returns Nothing only when sign-in or transport fails, and then errorMessage is set. Any HTTP
    ''' status, including errors, comes back as an exchange for the caller to classify.
    ''' </summary>
    Private Function Execute(
        requestFactory As Func(Of HttpRequestMessage),
        requiresAuth As Boolean,
        authRetryOn401 As Boolean,
        ByRef errorMessage As String) As ApiExchange

        SyncLock _sync
            Dim attempt As Integer = 0
            ' Runs at most two attempts, and the second only follows a 401 on the first. The token
            ' is cleared before the retry, so the next pass signs in again from stored credentials
            ' or returns "sign-in is required" when none exist.
            Do
                attempt += 1
                If requiresAuth AndAlso _token = String.Empty Then
                    Dim loginError As String = Nothing
                    If Not TryAuthenticateWithStoredCredentials(loginError) Then
                        errorMessage = loginError
                        Return Nothing
                    End If
                End If

                ' A fresh message is built for each attempt, because Finally disposes it and
                ' HttpClient refuses to send the same message twice.
                Dim request As HttpRequestMessage = requestFactory()
                Try
                    If requiresAuth AndAlso _token <> String.Empty Then
                        request.Headers.Authorization =
                            New AuthenticationHeaderValue("Bearer", _token)
                    End If

                    Dim exchange As New ApiExchange()
                    ' Blocks on the async send; the status and body are copied out before the
                    ' response is disposed.
                    Using response As HttpResponseMessage =
                        _httpClient.SendAsync(
                            request,
                            CancellationToken.None).GetAwaiter().GetResult()

                        exchange.StatusCode = CInt(response.StatusCode)
                        ' If reading the body fails, the status code is kept and the body is
                        ' returned empty.
                        Try
                            exchange.Body =
                                response.Content.ReadAsStringAsync().
                                    GetAwaiter().GetResult()
                        Catch ex As Exception
                            exchange.Body = String.Empty
                        End Try
                    End Using

                    ' On the second attempt a 401 is returned as is, and the caller's
                    ' ClassifyError reports it as an authentication failure.
                    If requiresAuth AndAlso
                       authRetryOn401 AndAlso
                       exchange.StatusCode = 401 AndAlso
                       attempt < 2 Then

                        _token = String.Empty
                        Continue Do
                    End If

                    Return exchange
                Catch ex As TaskCanceledException
                    errorMessage = "Backend request timed out."
                    AgentLogger.Warn("Backend request timed out.")
                    Return Nothing
                Catch ex As Exception
                    ' Only the exception type name, for example HttpRequestException, goes into
                    ' the message and log, not the exception text.
                    errorMessage = "Backend request failed (" & ex.GetType().Name & ")."
                    AgentLogger.Warn(
                        "Backend request failed (" & ex.GetType().Name & ").")
                    Return Nothing
                Finally
                    ' Runs on every exit from the Try, including Continue Do, so each attempt's
                    ' message is disposed before the next one is built.
                    request.Dispose()
                End Try
            Loop
        End SyncLock
    End Function

    ''' <summary>
    ''' Only 200 through 299 count as success; a 304, for instance, goes to ClassifyError.
    ''' </summary>
    Private Shared Function IsSuccess(statusCode As Integer) As Boolean
        Return statusCode >= 200 AndAlso statusCode <= 299
    End Function

    ''' <summary>
    ''' Only authentication failures are logged here. For example, 400 becomes "rejected the request
    ''' (HTTP 400)" and 503 becomes "server error (HTTP 503)".
    ''' </summary>
    Private Shared Sub ClassifyError(
        statusCode As Integer,
        ByRef errorMessage As String)

        Select Case statusCode
            Case 401, 403
                errorMessage =
                    "Backend authentication failed (HTTP " & statusCode & ")."
                AgentLogger.Warn(
                    "Backend authentication failed (HTTP " & statusCode & ").")
            Case 404
                errorMessage = "Backend resource not found (HTTP 404)."
            Case 429
                errorMessage = "Backend rate limit reached (HTTP 429)."
            Case Else
                If statusCode >= 500 Then
                    errorMessage =
                        "Backend server error (HTTP " & statusCode & ")."
                Else
                    errorMessage =
                        "Backend rejected the request (HTTP " & statusCode & ")."
                End If
        End Select
    End Sub

    Private Shared Function BuildUrl(relativePath As String) As String
        ' The base URL is read from the BackendBaseUrl app setting on every call, with a built-in
        ' default when the setting is absent. Trailing slashes are trimmed.
        Dim baseUrl As String = If(System.Configuration.ConfigurationManager.AppSettings("BackendBaseUrl"), "https://api.erp-service.example").TrimEnd("/"c)
        Dim path As String = If(relativePath, String.Empty)
        ' Together with the trim, this yields exactly one slash at the join: a base ending in "/"
        ' plus "api/x" gives base + "/api/x".
        If Not path.StartsWith("/", StringComparison.Ordinal) Then
            path = "/" & path
        End If
        Return baseUrl & path
    End Function

    ''' <summary>
    ''' Unwraps one level only, so {"data":{"data":[...]}} returns the inner object. A missing or
    ''' null "data" returns the root unchanged.
    ''' </summary>
    Private Shared Function UnwrapEnvelope(root As Object) As Object
        Dim dictionary As Dictionary(Of String, Object) =
            TryCast(root, Dictionary(Of String, Object))

        If dictionary Is Nothing Then
            Return root
        End If

        If dictionary.ContainsKey("data") AndAlso dictionary("data") IsNot Nothing Then
            Return dictionary("data")
        End If

        Return root
    End Function

    ''' <summary>
    ''' Names are tried in the order given, not in dictionary order, and matched case-insensitively,
    ''' so "ID" matches "id". The first name found returns its value even if that value is JSON
    ''' null, and later names are not tried.
    ''' </summary>
    Private Shared Function FindValue(
        container As Dictionary(Of String, Object),
        ParamArray candidateNames As String()) As Object

        If container Is Nothing Then
            Return Nothing
        End If

        For Each name As String In candidateNames
            For Each pair As KeyValuePair(Of String, Object) In container
                If String.Equals(pair.Key, name, StringComparison.OrdinalIgnoreCase) Then
                    Return pair.Value
                End If
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Handles both array forms, ArrayList and Object(). Anything else, including an object or a
    ''' scalar, gives an empty list rather than Nothing, so callers can test Count directly.
    ''' </summary>
    Private Shared Function JsonArrayToList(value As Object) As List(Of Object)
        Dim result As New List(Of Object)()
        If value Is Nothing Then
            Return result
        End If

        Dim list As ArrayList = TryCast(value, ArrayList)
        If list IsNot Nothing Then
            For Each entry As Object In list
                result.Add(entry)
            Next
            Return result
        End If

        Dim array As Object() = TryCast(value, Object())
        If array IsNot Nothing Then
            result.AddRange(array)
            Return result
        End If

        Return result
    End Function

    Private Shared Function AsString(value As Object) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        ' Uses the invariant culture, so 1.5 gives "1.5" and true gives "True".
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function AsBoolean(value As Object) As Boolean
        If TypeOf value Is Boolean Then
            Return CBool(value)
        End If

        ' Nothing and unknown text give False. " Yes " gives True after trimming and lowering, and
        ' "2" gives False.
        Dim text As String = AsString(value).Trim().ToLowerInvariant()
        Return text = "true" OrElse text = "1" OrElse text = "yes" OrElse text = "on"
    End Function

    Private Shared Function AsInt64(value As Object) As Long
        If value Is Nothing Then
            Return 0
        End If
        Try
            ' Numbers are rounded by Convert, so a JSON 3.7 gives 4, but the string "3.7" cannot
            ' be parsed as an integer, so it falls through to 0.
            Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try
        Return 0
    End Function

    Private Shared Function AsDateTime(value As Object) As DateTime
        If TypeOf value Is DateTime Then
            Return CType(value, DateTime)
        End If

        Dim text As String = AsString(value)
        If String.IsNullOrWhiteSpace(text) Then
            Return DateTime.MinValue
        End If

        Dim parsed As DateTime = DateTime.MinValue
        ' RoundtripKind keeps a trailing Z as Kind Utc, converts an explicit offset to local time,
        ' and leaves a value with no zone as Unspecified; text that cannot be parsed gives
        ' MinValue, the same as a missing value.
        If DateTime.TryParse(
            text,
            CultureInfo.InvariantCulture,
            DateTimeStyles.RoundtripKind,
            parsed) Then

            Return parsed
        End If

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Carries the status as an integer and the body text copied out of the response before it was
    ''' disposed.
    ''' </summary>
    Private NotInheritable Class ApiExchange
        Public Property StatusCode As Integer = 0
        Public Property Body As String = String.Empty
    End Class
End Class
End Namespace
