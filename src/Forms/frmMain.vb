' The agent's main window shows its status and stays alive in the system tray after being closed.
' The constructor needs a live engine, sets the captions, shows the status, sets up the tray icon
' and starts one silent update check. Update checks run on a pool thread, and their results are
' passed back to the UI thread with BeginInvoke. There, flags stop checks from overlapping and
' stop a second update dialog from opening. The Exit button and Exit tray item only ask the engine
' to stop; Shutdown sets the flag that lets the window really close, then ends the message loop.
Imports TeltaDex.Agent.Core
Imports TeltaDex.Agent.Localization
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Settings

Namespace Forms
Public NotInheritable Class frmMain

    ''' <summary>
    ''' Source of the state text, version, queue status, update checks and stop requests; the
    ''' constructor rejects Nothing, so every later use can skip a null check.
    ''' </summary>
    Private ReadOnly _engine As AgentEngine
    ''' <summary>
    ''' Set only by Shutdown; it lets FormClosing really close the window and makes late update
    ''' results be dropped.
    ''' </summary>
    Private _shuttingDown As Boolean
    Private _startupUpdateCheckStarted As Boolean
    ''' <summary>
    ''' Set on the UI thread before the background check starts and cleared inside the callback run
    ''' through BeginInvoke, so it only changes on the UI thread.
    ''' </summary>
    Private _updateCheckInProgress As Boolean
    ''' <summary>
    ''' Stops a second update dialog from opening while one is still modal.
    ''' </summary>
    Private _updateDialogOpen As Boolean

    Public Sub New(engine As AgentEngine)
        If engine Is Nothing Then
            Throw New ArgumentNullException(NameOf(engine))
        End If

        ' The engine must be stored before RefreshStatus runs, and InitializeComponent must create
        ' the controls before ApplyLanguage sets their captions.
        _engine = engine
        InitializeComponent()
        ApplyLanguage()
        RefreshStatus()
        ConfigureTray()
        Icon = CreateApplicationIcon()
        BeginStartupUpdateCheck()
    End Sub

    Private Sub ApplyLanguage()
        ' Each caption passes both its Arabic and its English form to UILanguage.Text.
        Text = UILanguage.Text("وكيل الألريد", "TeltaDex Agent")
        _refreshButton.Text = UILanguage.Text("تحديث", "Refresh")
        _settingsButton.Text = UILanguage.Text("الإعدادات", "Settings")
        _queueButton.Text = UILanguage.Text("قائمة انتظار واتساب", "WhatsApp Queue")
        _exitButton.Text = UILanguage.Text("خروج", "Exit")
        _trayOpenItem.Text = UILanguage.Text("فتح", "Open")
        _trayQueueItem.Text = UILanguage.Text("قائمة انتظار واتساب", "WhatsApp Queue")
        _traySettingsItem.Text = UILanguage.Text("الإعدادات", "Settings")
        _trayExitItem.Text = UILanguage.Text("خروج", "Exit")
        _trayNotificationsItem.Text = UILanguage.Text("الإشعارات", "Notifications")
        _trayUpdatesItem.Text = UILanguage.Text("التحقق من التحديثات", "Check for Updates")
        ' Direction is applied after the text; the tray menu has its direction set separately from
        ' the form.
        ApplyUiDirection()
    End Sub

    Private Sub ApplyUiDirection()
        If UILanguage.IsArabic Then
            ' RightToLeftLayout only mirrors the form when RightToLeft is Yes, so the two are
            ' always set together.
            RightToLeft = RightToLeft.Yes
            RightToLeftLayout = True
            _trayMenu.RightToLeft = RightToLeft.Yes
        Else
            RightToLeft = RightToLeft.No
            RightToLeftLayout = False
            _trayMenu.RightToLeft = RightToLeft.No
        End If
    End Sub

    Private Sub ConfigureTray()
        ' A failure here is only logged, so the window still works without a tray icon.
        Try
            _trayIcon.Icon = CreateApplicationIcon()
            _trayIcon.Text = "TeltaDex Agent"
            _trayIcon.Visible = True
        Catch ex As Exception
            AgentLogger.LogException("Failed to initialize the system tray icon.", ex)
        End Try
    End Sub

    Private Shared Function CreateApplicationIcon() As Icon
        Try
            ' Uses the icon tied to the running executable; if extraction throws, a generic 16x16
            ' application icon is used instead.
            Return Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch ex As Exception
            Return New Icon(SystemIcons.Application, New Size(16, 16))
        End Try
    End Function

    ''' <summary>
    ''' Builds three lines: agent state, version and queue status. A null or empty queue status is
    ''' shown as "not running" rather than passed to QueueStatusText.
    ''' </summary>
    Public Sub RefreshStatus()
        Try
            Dim lines = New List(Of String)()
            lines.Add(UILanguage.Text("حالة الوكيل: ", "Agent state: ") & _engine.StateText)
            lines.Add(UILanguage.Text("الإصدار: ", "Version: ") & _engine.Version)
            Dim queueStatus = _engine.GetWhatsAppQueueStatus()
            lines.Add(UILanguage.Text("قائمة واتساب: ", "WhatsApp queue: ") & If(String.IsNullOrEmpty(queueStatus), UILanguage.Text("غير قيد التشغيل", "not running"), UILanguage.QueueStatusText(queueStatus)))
            _statusTextBox.Text = String.Join(Environment.NewLine, lines)
        Catch ex As Exception
            ' Any failure replaces the whole text with one "unavailable" message, so no half-built
            ' status is shown.
            AgentLogger.LogException("Failed to refresh main window status.", ex)
            _statusTextBox.Text = UILanguage.Text("الحالة غير متوفرة.", "Status unavailable.")
        End Try
    End Sub

    ''' <summary>
    ''' Captions and status are reapplied before showing, so changes made while the window was
    ''' hidden appear. A minimized window is restored before it is activated.
    ''' </summary>
    Public Sub ShowMain()
        ApplyLanguage()
        RefreshStatus()
        Show()
        If WindowState = FormWindowState.Minimized Then
            WindowState = FormWindowState.Normal
        End If

        Activate()
        BringToFront()
    End Sub

    Public Sub Shutdown()
        ' The flag is set first so that the FormClosing caused by Application.Exit is not
        ' cancelled and turned into a Hide.
        _shuttingDown = True

        Try
            _trayIcon.Visible = False
            _trayIcon.Dispose()
        Catch ex As Exception
            AgentLogger.LogException("Failed to dispose the tray icon during shutdown.", ex)
        End Try

        Application.Exit()
        ' Mono ends only the innermost message loop, so with a modal dialog open the exit is queued
        ' again for the main loop.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then BeginInvoke(New MethodInvoker(AddressOf Application.Exit))
    End Sub

    ''' <summary>
    ''' The dialog is modal; the status is refreshed after it closes to reflect any change made in
    ''' it.
    ''' </summary>
    Private Sub ShowSettings()
        Using dialog = New SettingsDialog()
            dialog.ShowDialog()
        End Using

        RefreshStatus()
    End Sub

    Private Sub ShowWhatsAppQueue()
        Using dialog = New WhatsAppQueueDialog(_engine)
            dialog.ShowDialog()
        End Using

        RefreshStatus()
    End Sub

    Private Sub ShowNotifications()
        Try
            Using dialog = New NotificationsDialog(_engine)
                dialog.ShowDialog()
            End Using
        Catch ex As Exception
            AgentLogger.LogException("Failed to open the notifications window.", ex)
        End Try
    End Sub

    Private Sub ShowUpdateAvailable(updateInfo As Backend.UpdateInfo)
        ' A re-entrancy guard; the Finally block clears the flag even when opening the dialog
        ' throws.
        If _updateDialogOpen OrElse updateInfo Is Nothing Then
            Return
        End If

        _updateDialogOpen = True
        Try
            Using dialog = New UpdateAvailableDialog(_engine, updateInfo, Application.ExecutablePath)
                dialog.ShowDialog()
            End Using
        Catch ex As Exception
            AgentLogger.LogException("Failed to open the update-available window.", ex)
        Finally
            _updateDialogOpen = False
        End Try
    End Sub

    ''' <summary>
    ''' showErrors is True only for a check the user starts from the tray; the startup check passes
    ''' False and stays silent unless an update is found.
    ''' </summary>
    Private Sub RunUpdateCheckAsync(showErrors As Boolean)
        If _updateCheckInProgress Then
            If showErrors Then
                MessageBox.Show(Me,
                                UILanguage.Text("جاري التحقق من التحديثات حالياً...", "An update check is already in progress."),
                                UILanguage.Text("التحقق من التحديثات", "Check for Updates"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            End If

            Return
        End If

        _updateCheckInProgress = True
        ' CheckForUpdates blocks, so it runs off the UI thread and fills updateInfo through its
        ' ByRef argument.
        Task.Run(Sub()
                     Dim updateInfo As Backend.UpdateInfo = Nothing
                     Dim errorMessage As String = Nothing
                     Dim updateAvailable = False
                     Dim checkFailed = False

                     Try
                         updateAvailable = _engine.CheckForUpdates(updateInfo, errorMessage)
                     Catch ex As Exception
                         checkFailed = True
                         AgentLogger.LogException("Update check failed unexpectedly.", ex)
                     End Try

                     Try
                         ' Everything below runs on the UI thread, where the flags and dialogs may
                         ' be touched safely.
                         BeginInvoke(CType(Sub()
                                               _updateCheckInProgress = False
                                               ' A result that arrives after Shutdown has started
                                               ' is dropped.
                                               If _shuttingDown Then
                                                   Return
                                               End If

                                               If updateAvailable AndAlso updateInfo IsNot Nothing Then
                                                   ShowUpdateAvailable(updateInfo)
                                                   Return
                                               End If

                                               ' For a user-started check, a message is shown when
                                               ' CheckForUpdates returned False or threw; if it
                                               ' returned True but gave no info, nothing is shown.
                                               If showErrors AndAlso (Not updateAvailable OrElse checkFailed) Then
                                                   MessageBox.Show(Me,
                                                                   UILanguage.Text("تعذر التحقق من التحديثات. تحقق من اتصال الإنترنت وحاول مرة أخرى.", "Could not check for updates. Check the Internet connection and try again."),
                                                                   UILanguage.Text("التحقق من التحديثات", "Check for Updates"),
                                                                   MessageBoxButtons.OK,
                                                                   MessageBoxIcon.Information)
                                               End If
                                           End Sub, MethodInvoker))
                     Catch ex As Exception
                         AgentLogger.LogException("Failed to marshal the update check result to the UI thread.", ex)
                     End Try
                 End Sub)
    End Sub

    Private Sub BeginStartupUpdateCheck()
        ' Makes sure only one startup check is ever started.
        If _startupUpdateCheckStarted Then
            Return
        End If

        _startupUpdateCheckStarted = True
        RunUpdateCheckAsync(showErrors:=False)
    End Sub

    Private Sub RequestExit()
        ' Exit only asks the engine to stop; the window stays open until Shutdown runs.
        _engine.RequestStop()
    End Sub

    Private Sub OnRefreshClicked(sender As Object, e As EventArgs) Handles _refreshButton.Click
        RefreshStatus()
    End Sub

    Private Sub OnSettingsClicked(sender As Object, e As EventArgs) Handles _settingsButton.Click
        ShowSettings()
    End Sub

    Private Sub OnQueueClicked(sender As Object, e As EventArgs) Handles _queueButton.Click
        ShowWhatsAppQueue()
    End Sub

    Private Sub OnExitClicked(sender As Object, e As EventArgs) Handles _exitButton.Click
        RequestExit()
    End Sub

    Private Sub OnTrayOpenClicked(sender As Object, e As EventArgs) Handles _trayOpenItem.Click
        ShowMain()
    End Sub

    Private Sub OnTrayQueueClicked(sender As Object, e As EventArgs) Handles _trayQueueItem.Click
        ShowWhatsAppQueue()
    End Sub

    Private Sub OnTrayNotificationsClicked(sender As Object, e As EventArgs) Handles _trayNotificationsItem.Click
        ShowNotifications()
    End Sub

    Private Sub OnTrayUpdatesClicked(sender As Object, e As EventArgs) Handles _trayUpdatesItem.Click
        RunUpdateCheckAsync(showErrors:=True)
    End Sub

    Private Sub OnTraySettingsClicked(sender As Object, e As EventArgs) Handles _traySettingsItem.Click
        ShowSettings()
    End Sub

    Private Sub OnTrayExitClicked(sender As Object, e As EventArgs) Handles _trayExitItem.Click
        RequestExit()
    End Sub

    Private Sub OnMainFormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _shuttingDown Then
            Return
        End If

        ' Without Shutdown, closing is cancelled and the window just hides, so the tray icon and
        ' engine keep running.
        e.Cancel = True
        Hide()
    End Sub
End Class
End Namespace
