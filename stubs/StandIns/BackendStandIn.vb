' Stand-in for the vendor's back end, for tests and local runs only: sign-in, notifications, the
' update check and the update package. Its state lives in memory and is lost when it stops.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Public NotInheritable Class BackendStandIn
    Inherits StandInServer

    Private ReadOnly _users As Dictionary(Of String, String)
    Private ReadOnly _notifications As List(Of Dictionary(Of String, Object))
    Private ReadOnly _release As Dictionary(Of String, Object)
    Private ReadOnly _packageFolder As String
    Private ReadOnly _packageUrlBase As String
    Private ReadOnly _tokens As New HashSet(Of String)()

    ''' <summary>
    ''' notificationsFile holds a JSON array of notifications; releaseFile a JSON object with
    ''' product, version, versionCode, releaseNotes, isRequired and package, the name under which
    ''' the zip of packageFolder is served at packageUrlBase.
    ''' </summary>
    Public Sub New(users As Dictionary(Of String, String), notificationsFile As String, releaseFile As String, packageFolder As String, packageUrlBase As String)
        Dim serializer As New JavaScriptSerializer()
        _users = users
        _notifications = serializer.Deserialize(Of List(Of Dictionary(Of String, Object)))(File.ReadAllText(notificationsFile))
        _release = serializer.Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(releaseFile))
        _packageFolder = packageFolder
        _packageUrlBase = packageUrlBase.TrimEnd("/"c)
    End Sub

    ''' <summary>
    ''' Drops every token it issued, as a restart of the real server would.
    ''' </summary>
    Public Sub ForgetTokens()
        SyncLock _tokens
            _tokens.Clear()
        End SyncLock
    End Sub

    Protected Overrides Function Handle(request As HttpListenerRequest, body As String, ByRef status As Integer) As Object
        Dim route = request.HttpMethod & " " & request.Url.AbsolutePath
        If route = "POST /api/auth/login" Then Return LogIn(ParseJson(body), status)
        If route = "GET /api/updates/check" Then Return CheckUpdate(request)
        If route = "GET /packages/" & Convert.ToString(_release("package")) Then Return MakePackage()

        If Not route.StartsWith(request.HttpMethod & " /api/notifications", StringComparison.Ordinal) Then
            status = 404
            Return Message("Not found")
        End If
        Dim token = If(request.Headers("Authorization"), String.Empty).Replace("Bearer ", String.Empty)
        SyncLock _tokens
            If Not _tokens.Contains(token) Then
                status = 401
                Return Message("Unauthorized")
            End If
        End SyncLock

        SyncLock _notifications
            Dim markRead = Regex.Match(route, "^POST /api/notifications/(\d+)/read$")
            If route = "GET /api/notifications" Then
                Return New Dictionary(Of String, Object) From {{"data", _notifications}}
            ElseIf route = "GET /api/notifications/unread-count" Then
                Return New Dictionary(Of String, Object) From {{"data", New Dictionary(Of String, Object) From {{"unreadCount", _notifications.Where(Function(n) Not CBool(n("isRead"))).Count()}}}}
            ElseIf route = "POST /api/notifications/read-all" Then
                _notifications.ForEach(Sub(n) n("isRead") = True)
                Return New Dictionary(Of String, Object) From {{"success", True}}
            ElseIf markRead.Success Then
                Dim item = _notifications.FirstOrDefault(Function(n) Convert.ToString(n("id")) = markRead.Groups(1).Value)
                If item Is Nothing Then
                    status = 404
                    Return Message("Notification not found")
                End If
                item("isRead") = True
                Return New Dictionary(Of String, Object) From {{"success", True}, {"data", item}}
            End If
        End SyncLock
        status = 404
        Return Message("Not found")
    End Function

    Private Function LogIn(request As Dictionary(Of String, Object), ByRef status As Integer) As Object
        Dim username = Convert.ToString(If(request.ContainsKey("username"), request("username"), Nothing))
        Dim password = Convert.ToString(If(request.ContainsKey("password"), request("password"), Nothing))
        If Not _users.ContainsKey(username) OrElse _users(username) <> password Then
            status = 401
            Return Message("Invalid username or password")
        End If
        Dim token = Guid.NewGuid().ToString("N")
        SyncLock _tokens
            _tokens.Add(token)
        End SyncLock
        Return New Dictionary(Of String, Object) From {{"token", token}}
    End Function

    Private Function CheckUpdate(request As HttpListenerRequest) As Object
        Dim versionCode As Integer
        Integer.TryParse(request.QueryString("versionCode"), versionCode)
        Dim check As New Dictionary(Of String, Object) From {{"updateAvailable", False}}
        If request.QueryString("product") = Convert.ToString(_release("product")) AndAlso CInt(_release("versionCode")) > versionCode Then
            check("updateAvailable") = True
            check("update") = New Dictionary(Of String, Object) From {
                {"version", _release("version")},
                {"versionCode", _release("versionCode")},
                {"releaseNotes", _release("releaseNotes")},
                {"isRequired", _release("isRequired")},
                {"downloadUrl", _packageUrlBase & "/packages/" & Convert.ToString(_release("package"))}
            }
        End If
        Return New Dictionary(Of String, Object) From {{"data", check}}
    End Function

    Private Function MakePackage() As Byte()
        Dim zipPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        Try
            ZipFile.CreateFromDirectory(_packageFolder, zipPath)
            Return File.ReadAllBytes(zipPath)
        Finally
            File.Delete(zipPath)
        End Try
    End Function
End Class
