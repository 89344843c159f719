' Shows a signed-in user's notifications in a grid and lets them sign in, sign out, refresh and
' mark items read, all through the shared AgentEngine. Each slow engine call runs in a worker
' method on the thread pool via Task.Run. The worker writes into a small private result object,
' and the UI thread reads that object after the Await. Two flags, _loading and _busyAction, stop
' overlapping requests. After each operation, UpdateAuthUi and UpdateButtonStates recompute which
' controls are visible and enabled from the engine's sign-in state and the current list.
Imports TeltaDex.Agent.Backend
Imports TeltaDex.Agent.Core
Imports TeltaDex.Agent.Localization
Imports TeltaDex.Agent.Logging

Namespace Forms
Public NotInheritable Class NotificationsDialog
    Inherits Form

    ''' <summary>
    ''' Worker-to-UI hand-off: the worker fills it off the UI thread and the handler reads it after
    ''' the Await. A non-null Exception means the engine call itself threw; otherwise Success and
    ''' ErrorMessage carry the engine's own answer.
    ''' </summary>
    Private NotInheritable Class SignInResult
        Public Success As Boolean = False
        Public ErrorMessage As String = Nothing
        Public Exception As System.Exception = Nothing
    End Class

    Private NotInheritable Class NotificationsLoadResult
        Public Notifications As List(Of NotificationItem) = Nothing
        ''' <summary>
        ''' -1 means "server count unknown", which makes LoadNotificationsAsync fall back to
        ''' counting unread items locally.
        ''' </summary>
        Public UnreadCount As Integer = -1
        Public ErrorMessage As String = Nothing
        Public Exception As System.Exception = Nothing
    End Class

    Private NotInheritable Class MarkActionResult
        Public Success As Boolean = False
        Public ErrorMessage As String = Nothing
        Public Exception As System.Exception = Nothing
    End Class

    Private ReadOnly _engine As AgentEngine
    ''' <summary>
    ''' Replaced wholesale by each successful load, but mark actions flip IsRead on these same
    ''' objects, which the grid rows also reference through their Tag.
    ''' </summary>
    Private _notifications As New List(Of NotificationItem)
    ''' <summary>
    ''' True for the whole of LoadNotificationsAsync, including its awaited fetch. It blocks a
    ''' second load from starting and keeps Refresh and both mark buttons disabled.
    ''' </summary>
    Private _loading As Boolean = False
    ''' <summary>
    ''' Set only around the awaited mark-read and mark-all calls, so a second mark request cannot
    ''' start while one is in flight.
    ''' </summary>
    Private _busyAction As Boolean = False

    Public Sub New(ByVal engine As AgentEngine)
        ' Every other method dereferences _engine without checking, so a null engine is rejected
        ' here.
        If engine Is Nothing Then
            Throw New ArgumentNullException("engine")
        End If
        _engine = engine
        InitializeComponent()
        ' Must follow InitializeComponent, because it writes to column headers and buttons that
        ' only exist afterwards.
        ApplyLanguage()
        UpdateAuthUi()
        ' Only shows the loading text. The actual fetch starts in the Shown handler, once the
        ' window is on screen.
        SetStatus(UILanguage.Text("جارٍ تحميل الإشعارات...", "Loading notifications..."))
    End Sub

    Private Sub ApplyLanguage()
        Me.Text = UILanguage.Text("الإشعارات", "Notifications")
        _unreadColumn.HeaderText = UILanguage.Text("جديد", "Unread")
        _titleColumn.HeaderText = UILanguage.Text("العنوان", "Title")
        _messageColumn.HeaderText = UILanguage.Text("الرسالة", "Message")
        _typeColumn.HeaderText = UILanguage.Text("النوع", "Type")
        _priorityColumn.HeaderText = UILanguage.Text("الأولوية", "Priority")
        _dateColumn.HeaderText = UILanguage.Text("التاريخ", "Date")
        _refreshButton.Text = UILanguage.Text("تحديث", "Refresh")
        _markReadButton.Text = UILanguage.Text("تحديد كمقروء", "Mark as Read")
        _markAllReadButton.Text = UILanguage.Text("تحديد الكل كمقروء", "Mark All as Read")
        _signOutButton.Text = UILanguage.Text("تسجيل الخروج", "Sign Out")
        _closeButton.Text = UILanguage.Text("إغلاق", "Close")
        _signInHintLabel.Text = UILanguage.Text("سجل الدخول بحساب تطبيق زيلكس لعرض الإشعارات",
                                                "Sign in with your Calrelor Mobile account to view notifications.")
        _usernameLabel.Text = UILanguage.Text("اسم المستخدم", "Username")
        _passwordLabel.Text = UILanguage.Text("كلمة المرور", "Password")
        _signInButton.Text = UILanguage.Text("تسجيل الدخول", "Sign In")
        ' Called last so the direction switch applies to the texts just set. The sign-in panel
        ' gets its own RightToLeft value alongside the form's.
        ApplyUiDirection()
    End Sub

    Private Sub ApplyUiDirection()
        If UILanguage.IsArabic Then
            Me.RightToLeft = RightToLeft.Yes
            Me.RightToLeftLayout = True
            _signInPanel.RightToLeft = RightToLeft.Yes
        Else
            Me.RightToLeft = RightToLeft.No
            Me.RightToLeftLayout = False
            _signInPanel.RightToLeft = RightToLeft.No
        End If
    End Sub

    Private Sub UpdateAuthUi()
        ' The sign-in panel and the grid are mutually exclusive: exactly one is visible, depending
        ' on the engine's flag.
        Dim signedIn As Boolean = _engine.NotificationsAuthenticated
        _signInPanel.Visible = Not signedIn
        _grid.Visible = signedIn
        _signOutButton.Enabled = signedIn
        ' When signed in, mark buttons are left unchanged here; UpdateButtonStates decides them
        ' from the selection.
        _refreshButton.Enabled = signedIn AndAlso Not _loading
        If Not signedIn Then
            _markReadButton.Enabled = False
            _markAllReadButton.Enabled = False
        End If
    End Sub

    Private Sub SetStatus(ByVal message As String)
        If _statusLabel IsNot Nothing Then
            ' A null message blanks the label rather than failing.
            _statusLabel.Text = If(message, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables every action button at once, regardless of sign-in state or selection.
    ''' Callers therefore follow SetBusy(False) with UpdateAuthUi and UpdateButtonStates to switch
    ''' off whatever should stay off.
    ''' </summary>
    Private Sub SetBusy(ByVal busy As Boolean)
        _refreshButton.Enabled = Not busy
        _markReadButton.Enabled = Not busy
        _markAllReadButton.Enabled = Not busy
        _signInButton.Enabled = Not busy
        _signOutButton.Enabled = Not busy
    End Sub

    ''' <summary>
    ''' Runs on the thread pool and must not touch controls. An error text from GetNotifications
    ''' skips the unread-count call entirely. A failed unread-count call only leaves the count at
    ''' -1, without turning the load into an error.
    ''' </summary>
    Private Sub FetchNotificationsWorker(ByVal result As NotificationsLoadResult)
        Try
            Dim err As String = Nothing
            Dim items As List(Of NotificationItem) = _engine.GetNotifications(err)
            result.Notifications = items
            If String.IsNullOrEmpty(err) Then
                Dim unreadErr As String = Nothing
                result.UnreadCount = _engine.GetUnreadNotificationCount(unreadErr)
                If Not String.IsNullOrEmpty(unreadErr) Then
                    result.UnreadCount = -1
                End If
            Else
                result.ErrorMessage = err
                result.UnreadCount = -1
            End If
        Catch ex As System.Exception
            result.Exception = ex
        End Try
    End Sub

    ''' <summary>
    ''' unreadOverride, when 0 or more, replaces the local count in the status text. For example, 5
    ''' loaded items with 2 unread locally and an override of 7 shows "5 notification(s), 7 unread".
    ''' With -1 it would show 2.
    ''' </summary>
    Private Sub RebuildGrid(Optional ByVal unreadOverride As Integer = -1)
        _grid.SuspendLayout()
        _grid.Rows.Clear()
        For Each n As NotificationItem In _notifications
            ' DateTime.MinValue is treated as "no date" and left blank. Other values are converted
            ' to local time before formatting.
            Dim dateText As String = If(n.CreatedAt <> DateTime.MinValue, _
                                        n.CreatedAt.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss"), _
                                        String.Empty)
            Dim unread As String = If(n.IsRead, String.Empty, "●")
            ' Value order must match the grid's column order: id, unread mark, title, message,
            ' type, priority, date.
            Dim values As String() = New String() {n.Id.ToString(), unread, n.Title, n.Message, _
                                                   LocalizeType(n.Type), LocalizePriority(n.Priority), _
                                                   dateText}
            Dim row As DataGridViewRow = _grid.Rows(_grid.Rows.Add(values))
            ' The row keeps the item itself, which is how GetSelectedNotification recovers it
            ' later.
            row.Tag = n
        Next
        _grid.ResumeLayout()

        ' An empty list shows the "No notifications." text whatever the override is.
        If _notifications.Count = 0 Then
            _statusLabel.Text = UILanguage.Text("لا توجد إشعارات.", "No notifications.")
        ElseIf unreadOverride >= 0 Then
            _statusLabel.Text = String.Format(UILanguage.Text("{0} إشعارات، منها {1} غير مقروء",
                                                              "{0} notification(s), {1} unread"),
                                              _notifications.Count, unreadOverride)
        Else
            _statusLabel.Text = String.Format(UILanguage.Text("{0} إشعارات، منها {1} غير مقروء",
                                                              "{0} notification(s), {1} unread"),
                                              _notifications.Count, CountUnread())
        End If

        ' Runs after rows are rebuilt, because clearing rows changes the selection and with it the
        ' Mark as Read state.
        UpdateButtonStates()
    End Sub

    Private Function CountUnread() As Integer
        Dim c As Integer = 0
        For Each n As NotificationItem In _notifications
            If Not n.IsRead Then c += 1
        Next
        Return c
    End Function

    Private Shared Function LocalizeType(ByVal raw As String) As String
        ' Null becomes empty, and surrounding spaces are trimmed before a case-insensitive match.
        ' For example, " info " maps to the Info label, while an unknown "ALERT" is shown
        ' unchanged.
        Dim value As String = If(raw, String.Empty).Trim()
        Select Case value.ToUpperInvariant()
            Case "INFO" : Return UILanguage.Text("معلومة", "Info")
            Case "TRANSACTION" : Return UILanguage.Text("معاملة", "Transaction")
            Case "SYSTEM" : Return UILanguage.Text("النظام", "System")
            Case Else : Return value
        End Select
    End Function

    Private Shared Function LocalizePriority(ByVal raw As String) As String
        ' Same pattern as LocalizeType: known priorities get a localized label and anything else
        ' is shown trimmed but otherwise as received.
        Dim value As String = If(raw, String.Empty).Trim()
        Select Case value.ToUpperInvariant()
            Case "LOW" : Return UILanguage.Text("منخفضة", "Low")
            Case "NORMAL" : Return UILanguage.Text("عادية", "Normal")
            Case "HIGH" : Return UILanguage.Text("عالية", "High")
            Case Else : Return value
        End Select
    End Function

    Private Function GetSelectedNotification() As NotificationItem
        ' Only the first selected row counts. No selection, or a row whose Tag is not a
        ' NotificationItem, yields Nothing, which disables Mark as Read.
        If _grid.SelectedRows.Count = 0 Then Return Nothing
        Dim tag As Object = _grid.SelectedRows(0).Tag
        If tag Is Nothing OrElse Not (TypeOf tag Is NotificationItem) Then Return Nothing
        Return CType(tag, NotificationItem)
    End Function

    Private Sub UpdateButtonStates()
        ' Checks run in priority order: loading or signed out first, then an in-flight mark
        ' action, and only then the selection.
        If _loading OrElse Not _engine.NotificationsAuthenticated Then
            _markReadButton.Enabled = False
            _markAllReadButton.Enabled = False
            Return
        End If
        If _busyAction Then
            _markReadButton.Enabled = False
            _markAllReadButton.Enabled = False
            Return
        End If
        Dim selected As NotificationItem = GetSelectedNotification()
        _markReadButton.Enabled = (selected IsNot Nothing AndAlso Not selected.IsRead)
        ' Enabled whenever the list is non-empty, even if every item is already read.
        _markAllReadButton.Enabled = (_notifications.Count > 0)
    End Sub

    ' ---- Sign-in / sign-out ------------------------------------------------

    Private Sub SignInWorker(ByVal username As String, ByVal password As String, ByVal result As SignInResult)
        ' Credentials are passed straight to the engine. Any thrown exception is stored so that
        ' the awaiting handler sees it, instead of having it escape from Task.Run.
        Try
            Dim err As String = Nothing
            result.Success = _engine.SignInToNotifications(username, password, err)
            result.ErrorMessage = err
        Catch ex As System.Exception
            result.Exception = ex
        End Try
    End Sub

    Private Sub OnSignOutClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _signOutButton.Click
        ' A failing engine sign-out is only logged. The local list and grid are cleared either
        ' way, so no notifications stay on screen.
        Try
            _engine.SignOutFromNotifications()
        Catch ex As System.Exception
            AgentLogger.LogException("Notifications sign-out failed.", ex)
        End Try
        _notifications.Clear()
        If _grid IsNot Nothing Then _grid.Rows.Clear()
        ' The panel and buttons follow whatever NotificationsAuthenticated reports after the
        ' sign-out attempt.
        UpdateAuthUi()
        UpdateButtonStates()
        SetStatus(UILanguage.Text("تم تسجيل الخروج.", "Signed out."))
    End Sub

    Private Sub MarkReadWorker(ByVal notificationId As Long, ByVal result As MarkActionResult)
        Try
            Dim err As String = Nothing
            result.Success = _engine.MarkNotificationRead(notificationId, err)
            result.ErrorMessage = err
        Catch ex As System.Exception
            result.Exception = ex
        End Try
    End Sub

    Private Sub MarkAllWorker(ByVal result As MarkActionResult)
        Try
            Dim err As String = Nothing
            result.Success = _engine.MarkAllNotificationsRead(err)
            result.ErrorMessage = err
        Catch ex As System.Exception
            result.Exception = ex
        End Try
    End Sub

    Private Sub OnCloseClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _closeButton.Click
        Me.Close()
    End Sub

    Private Sub OnGridSelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _grid.SelectionChanged
        UpdateButtonStates()
    End Sub

    ''' <summary>
    ''' An Async Sub handler is not awaited by the event, so any load exception is caught and logged
    ''' here rather than left to escape.
    ''' </summary>
    Private Async Sub OnNotificationsDialogShown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        Try
            Await LoadNotificationsAsync()
        Catch ex As System.Exception
            AgentLogger.LogException("Notifications dialog load failed.", ex)
        End Try
    End Sub

    Private Async Sub OnSignInClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _signInButton.Click
        ' The username is trimmed, but the password is used exactly as typed. Either one empty
        ' stops here with a message and no engine call.
        Dim username As String = _usernameTextBox.Text.Trim()
        Dim password As String = _passwordTextBox.Text
        If username = String.Empty OrElse password = String.Empty Then
            MessageBox.Show(Me, _
                            UILanguage.Text("أدخل اسم المستخدم وكلمة المرور.", _
                                            "Enter the username and password."), _
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' SetBusy(True) disables Sign In while the request runs, which prevents a second
        ' concurrent sign-in.
        SetBusy(True)
        SetStatus(UILanguage.Text("جارٍ تسجيل الدخول...", "Signing in..."))

        Dim result As New SignInResult()
        Try
            Await Task.Run(Sub() Me.SignInWorker(username, password, result))
        Catch ex As System.Exception
            result.Exception = ex
        End Try

        ' Re-enables everything, then lets UpdateAuthUi and UpdateButtonStates narrow it down to
        ' what the new sign-in state allows. This happens before the result is inspected.
        SetBusy(False)
        UpdateAuthUi()
        UpdateButtonStates()

        If result.Exception IsNot Nothing Then
            SetStatus(UILanguage.Text("تعذر تسجيل الدخول.", "Sign-in failed."))
            AgentLogger.LogException("Notifications sign-in failed unexpectedly.", result.Exception)
            Return
        End If

        ' On success the typed credentials are cleared and notifications load straight away. A
        ' load failure there is logged without undoing the sign-in.
        If result.Success Then
            _usernameTextBox.Clear()
            _passwordTextBox.Clear()
            SetStatus(UILanguage.Text("تم تسجيل الدخول بنجاح.", "Signed in successfully."))
            UpdateAuthUi()
            Try
                Await LoadNotificationsAsync()
            Catch ex As System.Exception
                AgentLogger.LogException("Notifications load after sign-in failed.", ex)
            End Try
        Else
            ' A sign-in the engine refused shows and logs its error text. This branch is kept
            ' separate from the exception path above.
            SetStatus(UILanguage.Text("تعذر تسجيل الدخول: ", "Sign-in failed: ") & _
                      If(result.ErrorMessage, String.Empty))
            AgentLogger.Warn("Notifications sign-in failed: " & If(result.ErrorMessage, String.Empty))
        End If
    End Sub

    Private Async Sub OnRefreshClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _refreshButton.Click
        ' Ignores clicks while a load is running. LoadNotificationsAsync also checks _loading
        ' itself.
        If _loading Then Return
        Try
            Await LoadNotificationsAsync()
        Catch ex As System.Exception
            AgentLogger.LogException("Notifications refresh failed.", ex)
        End Try
    End Sub

    Private Async Sub OnMarkReadClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _markReadButton.Click
        If _busyAction Then Return
        Dim item As NotificationItem = GetSelectedNotification()
        ' Re-checks the selection, because the button state may be stale. Nothing happens for a
        ' missing or already-read item.
        If item Is Nothing OrElse item.IsRead Then Return

        _busyAction = True
        UpdateButtonStates()
        SetStatus(UILanguage.Text("جارٍ التحديث...", "Updating..."))

        Dim result As New MarkActionResult()
        Try
            ' The item was captured before the Await, so the result applies to that item even if
            ' the selection changes meanwhile.
            Await Task.Run(Sub() Me.MarkReadWorker(item.Id, result))
        Catch ex As System.Exception
            result.Exception = ex
        End Try

        ' Cleared before the result is examined, so the UpdateButtonStates call at the end can
        ' enable the buttons again.
        _busyAction = False

        If result.Exception IsNot Nothing Then
            AgentLogger.LogException("Mark notification read failed.", result.Exception)
            SetStatus(UILanguage.Text("تعذر تحديث الإشعار.", "Could not update the notification."))
        ElseIf result.Success Then
            ' Only the local copy is updated and the grid is redrawn from memory; there is no
            ' refetch. The unread count then comes from CountUnread.
            item.IsRead = True
            RebuildGrid()
            SetStatus(UILanguage.Text("تم تحديد الإشعار كمقروء.", "Notification marked as read."))
        Else
            SetStatus(UILanguage.Text("تعذر تحديث الإشعار: ", "Could not update the notification: ") & _
                      If(result.ErrorMessage, String.Empty))
            AgentLogger.Warn("Mark notification read failed: " & If(result.ErrorMessage, String.Empty))
        End If

        UpdateButtonStates()
    End Sub

    Private Async Sub OnMarkAllReadClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _markAllReadButton.Click
        If _busyAction Then Return
        _busyAction = True
        UpdateButtonStates()
        SetStatus(UILanguage.Text("جارٍ التحديث...", "Updating..."))

        Dim result As New MarkActionResult()
        Try
            Await Task.Run(Sub() Me.MarkAllWorker(result))
        Catch ex As System.Exception
            result.Exception = ex
        End Try

        _busyAction = False

        If result.Exception IsNot Nothing Then
            AgentLogger.LogException("Mark all notifications read failed.", result.Exception)
            SetStatus(UILanguage.Text("تعذر تحديث الإشعارات.", "Could not update the notifications."))
        ElseIf result.Success Then
            ' After a successful mark-all, every loaded item is marked read locally instead of
            ' being fetched again.
            For Each n As NotificationItem In _notifications
                n.IsRead = True
            Next
            RebuildGrid()
            SetStatus(UILanguage.Text("تم تحديد جميع الإشعارات كمقروءة.", "All notifications marked as read."))
        Else
            SetStatus(UILanguage.Text("تعذر تحديث الإشعارات: ", "Could not update the notifications: ") & _
                      If(result.ErrorMessage, String.Empty))
            AgentLogger.Warn("Mark all notifications read failed: " & If(result.ErrorMessage, String.Empty))
        End If

        UpdateButtonStates()
    End Sub

    Private Async Function LoadNotificationsAsync() As Task
        ' A call arriving while a load is in progress returns at once, having done nothing.
        If _loading Then Return
        _loading = True
        SetBusy(True)
        SetStatus(UILanguage.Text("جارٍ تحميل الإشعارات...", "Loading notifications..."))

        Try
            Dim result As New NotificationsLoadResult()
            ' Awaiting resumes on the UI thread, so the code below may safely touch controls and
            ' _notifications.
            Await Task.Run(Sub() Me.FetchNotificationsWorker(result))

            If result.Exception IsNot Nothing Then
                SetStatus(UILanguage.Text("تعذر تحميل الإشعارات.", "Could not load notifications."))
                AgentLogger.LogException("Notifications load failed.", result.Exception)
                ' The Return still passes through Finally, which clears _loading and restores the
                ' buttons. The previous list is kept.
                UpdateAuthUi()
                Return
            End If

            If result.Notifications IsNot Nothing Then
                _notifications = result.Notifications
            Else
                _notifications = New List(Of NotificationItem)()
            End If
            If String.IsNullOrEmpty(result.ErrorMessage) Then
                Dim unread As Integer = result.UnreadCount
                ' Uses the server's unread count when it was obtained, otherwise counts locally.
                If unread < 0 Then unread = CountUnread()
                RebuildGrid(unread)
            Else
                _grid.Rows.Clear()
                ' These exact engine messages, compared case-insensitively, are reported as "sign
                ' in required" without a warning log. Any other error text is shown and logged.
                If String.Equals(result.ErrorMessage, "Notifications sign-in is required.", StringComparison.OrdinalIgnoreCase) _
                   OrElse String.Equals(result.ErrorMessage, "Backend authentication failed (HTTP 401).", StringComparison.OrdinalIgnoreCase) _
                   OrElse String.Equals(result.ErrorMessage, "Backend authentication failed (HTTP 403).", StringComparison.OrdinalIgnoreCase) Then
                    SetStatus(UILanguage.Text("يرجى تسجيل الدخول لعرض الإشعارات.", "Sign in to view notifications."))
                Else
                    SetStatus(UILanguage.Text("تعذر تحميل الإشعارات: ", "Could not load notifications: ") & result.ErrorMessage)
                    AgentLogger.Warn("Notifications load failed: " & result.ErrorMessage)
                End If
            End If
        Catch ex As System.Exception
            SetStatus(UILanguage.Text("تعذر تحميل الإشعارات.", "Could not load notifications."))
            AgentLogger.LogException("Notifications load failed unexpectedly.", ex)
        Finally
            ' _loading is cleared before UpdateAuthUi and UpdateButtonStates run. Otherwise both
            ' would keep Refresh and the mark buttons disabled.
            _loading = False
            SetBusy(False)
            UpdateAuthUi()
            UpdateButtonStates()
        End Try
    End Function

End Class
End Namespace
