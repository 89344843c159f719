Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports TeltaDex.Agent.Backend
Imports TeltaDex.Agent.Core
Imports TeltaDex.Agent.Localization
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Networking

Namespace Forms
Partial Public NotInheritable Class UpdateAvailableDialog
    Inherits Form

    ' Total window (read + connect + transfer) for installer-sized payloads.
    Private Const DownloadTimeoutSeconds As Integer = 600
    ' How often we hop back to the UI thread while streaming the body.
    Private Const ProgressReportIntervalBytes As Long = 256L * 1024L
    Private Const UpdaterExeName As String = "TeltaDex.Agent.Updater.exe"

    ''' <summary>
    ''' Carries the worker's outcome back to the UI thread: Success on a completed launch,
    ''' ErrorMessage for expected failures shown to the user as written, and Exception for
    ''' unexpected failures, which are logged before a generic message is shown.
    ''' </summary>
    Private NotInheritable Class DownloadResult
        Public Success As Boolean = False
        Public ErrorMessage As String = Nothing
        Public Exception As Exception = Nothing
    End Class

    Private ReadOnly _engine As AgentEngine
    Private ReadOnly _update As UpdateInfo
    Private ReadOnly _agentExePath As String
    ''' <summary>
    ''' True from the Update Now click until the worker finishes. While it is set, OnFormClosing
    ''' cancels every close and repeat clicks are ignored.
    ''' </summary>
    Private _downloading As Boolean = False
    ''' <summary>
    ''' Byte count at the last progress report. The worker compares against it to throttle UI
    ''' updates, and each click resets it to zero.
    ''' </summary>
    Private _lastReportedBytes As Long = 0

    Public Sub New(ByVal engine As AgentEngine, ByVal updateInfo As UpdateInfo, ByVal agentExePath As String)
        If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))
        If updateInfo Is Nothing Then Throw New ArgumentNullException(NameOf(updateInfo))
        _engine = engine
        _update = updateInfo
        ' The path is not checked here; DownloadAndLaunchUpdate fails with a message if no
        ' directory can be taken from it.
        _agentExePath = agentExePath
        InitializeComponent()
        ApplyLanguage()
        PopulateInfo()
    End Sub

    Private Sub PopulateInfo()
        _currentVersionLabel.Text = UILanguage.Text("الإصدار الحالي: ", "Current version: ") & _engine.Version
        ' A missing version shows only the prefix rather than failing.
        _newVersionLabel.Text = UILanguage.Text("الإصدار الجديد: ", "New version: ") & If(_update.Version, String.Empty)
        _requiredLabel.Text = UILanguage.Text("هذا التحديث مطلوب.", "This update is required.")
        _requiredLabel.Visible = _update.IsRequired

        If String.IsNullOrWhiteSpace(_update.ReleaseNotes) Then
            _releaseNotesTextBox.Text = UILanguage.Text("لا توجد تفاصيل إضافية.", "No additional details.")
        Else
            _releaseNotesTextBox.Text = _update.ReleaseNotes
        End If
    End Sub

    Private Sub ApplyLanguage()
        Text = UILanguage.Text("تحديث متاح", "Update Available")
        _releaseNotesLabel.Text = UILanguage.Text("ملاحظات الإصدار", "Release Notes")
        _updateNowButton.Text = UILanguage.Text("تحديث الآن", "Update Now")
        _laterButton.Text = UILanguage.Text("لاحقاً", "Later")
        ApplyUiDirection()
    End Sub

    Private Sub ApplyUiDirection()
        If UILanguage.IsArabic Then
            Me.RightToLeft = RightToLeft.Yes
            Me.RightToLeftLayout = True
        Else
            Me.RightToLeft = RightToLeft.No
            Me.RightToLeftLayout = False
        End If
    End Sub

    Private Sub SetStatus(ByVal message As String)
        ' Lets status updates be called safely before the controls exist.
        If _statusLabel Is Nothing Then Return
        _statusLabel.Text = If(message, String.Empty)
    End Sub

    Private Async Sub OnUpdateNowClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _updateNowButton.Click
        ' Guards against a second click starting a parallel download.
        If _downloading Then Return

        _downloading = True
        _updateNowButton.Enabled = False
        _laterButton.Enabled = False
        _progressBar.Visible = True
        _progressBar.Style = ProgressBarStyle.Continuous
        _progressBar.Value = _progressBar.Minimum
        _lastReportedBytes = 0
        SetStatus(UILanguage.Text("جارٍ تنزيل التحديث...", "Downloading update..."))

        Dim result As New DownloadResult()

        Try
            ' Runs the blocking download and launch on a worker thread so the dialog keeps
            ' painting. The worker fills result, which is read here after the await resumes on the
            ' UI thread.
            Await Task.Run(Sub() DownloadAndLaunchUpdate(result))
        Catch ex As Exception
            result.Exception = ex
        End Try

        ' _downloading is cleared before DialogResult is set because setting it closes the dialog,
        ' and OnFormClosing would cancel that close while the flag is still true.
        If result.Success Then
            _downloading = False
            DialogResult = DialogResult.OK
            Return
        End If

        _downloading = False
        _progressBar.Visible = False
        _updateNowButton.Enabled = True
        _laterButton.Enabled = True

        If result.Exception IsNot Nothing Then
            AgentLogger.LogException("Update download failed unexpectedly.", result.Exception)
        End If

        ' Exceptions leave ErrorMessage empty, so they fall back to the generic retry message.
        Dim message As String = result.ErrorMessage
        If String.IsNullOrWhiteSpace(message) Then
            message = UILanguage.Text("تعذر تنزيل التحديث. أعد المحاولة لاحقاً.", "Could not download the update. Try again later.")
        End If

        SetStatus(message)
        MessageBox.Show(Me, message, UILanguage.Text("تحديث متاح", "Update Available"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub DownloadAndLaunchUpdate(ByVal result As DownloadResult)
        Dim downloadPath As String = Nothing

        Try
            Dim rawDownloadUrl As String = If(_update.DownloadUrl, String.Empty).Trim()

            Dim downloadUri As Uri = Nothing
            ' Blank or relative URLs fail here. A missing DownloadUrl becomes an empty string
            ' first.
            If Not Uri.TryCreate(rawDownloadUrl, UriKind.Absolute, downloadUri) Then
                result.ErrorMessage = UILanguage.Text("رابط التحميل غير صالح.", "The download URL is not valid.")
                Return
            End If

            ' Any absolute URI without the https scheme is refused before a connection is made.
            If Not String.Equals(downloadUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                result.ErrorMessage = UILanguage.Text("يُسمح بالتنزيل عبر HTTPS فقط.", "Only HTTPS downloads are allowed.")
                Return
            End If

            Dim agentDir As String = Path.GetDirectoryName(_agentExePath)
            If String.IsNullOrWhiteSpace(agentDir) Then
                result.ErrorMessage = UILanguage.Text("تعذر تحديد مسار الوكيل.", "Could not determine the Agent path.")
                Return
            End If

            Dim updaterExePath As String = Path.Combine(agentDir, UpdaterExeName)
            ' Checked before downloading, so a missing updater costs no network transfer.
            If Not File.Exists(updaterExePath) Then
                result.ErrorMessage = UILanguage.Text("مكوّن التحديث غير موجود بجانب الوكيل.", "The updater component is missing next to the Agent.")
                Return
            End If

            Dim updateTempDir As String = Path.Combine(Path.GetTempPath(), "TeltaDex", "Agent", "Update")
            Directory.CreateDirectory(updateTempDir)
            ' The "N" format gives 32 hex digits with no dashes, so each attempt writes to its own
            ' file name.
            downloadPath = Path.Combine(updateTempDir, "TeltaDex.Agent." & Guid.NewGuid().ToString("N") & ".zip")

            DownloadPackage(downloadUri, downloadPath)

            ' An empty file counts as a failed download, even if the server returned success.
            If Not File.Exists(downloadPath) OrElse New FileInfo(downloadPath).Length = 0 Then
                result.ErrorMessage = UILanguage.Text("فشل تنزيل حزمة التحديث.", "The update package download failed.")
                Return
            End If

            ' Launch comes before RequestStop, so the updater is already running when the agent
            ' begins shutting down.
            LaunchUpdater(updaterExePath, downloadPath, _agentExePath, agentDir)

            ' The download is over, so the agent's shutdown may close this dialog with the others.
            _downloading = False
            ' A failed stop request is only logged, and the update still counts as a success
            ' because the updater has already started.
            Try
                _engine.RequestStop()
            Catch stopEx As Exception
                AgentLogger.LogException("Failed to request Agent shutdown after update launch.", stopEx)
            End Try

            result.Success = True
        Catch ex As Exception
            Try
                ' Removes a partial package when any step throws. Errors during deletion are
                ' ignored so the original exception is the one recorded.
                If Not String.IsNullOrEmpty(downloadPath) AndAlso File.Exists(downloadPath) Then File.Delete(downloadPath)
            Catch
            End Try
            result.Exception = ex
            AgentLogger.LogException("Update download/launch failed.", ex)
        End Try
    End Sub

    Private Sub DownloadPackage(ByVal url As Uri, ByVal downloadPath As String)
        ' The handler and HttpClient.Timeout share the same 600-second budget. Both are disposed
        ' after each download.
        Using httpClient = New HttpClient(New DohHttpMessageHandler(DownloadTimeoutSeconds))
            httpClient.Timeout = TimeSpan.FromSeconds(DownloadTimeoutSeconds)
            ' ResponseHeadersRead returns once the headers arrive, so the body is streamed to disk
            ' instead of buffered in memory. Blocking on GetResult is acceptable because this runs
            ' on the worker thread.
            Using response = httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None).GetAwaiter().GetResult()
                If Not response.IsSuccessStatusCode Then
                    ' Any non-2xx status throws; the caller catches it and deletes the file.
                    Throw New InvalidOperationException("Download failed with HTTP " & CInt(response.StatusCode) & ".")
                End If

                Dim totalBytes As Long = -1
                If response.Content.Headers.ContentLength.HasValue Then
                    totalBytes = response.Content.Headers.ContentLength.Value
                End If

                Using stream = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                    Using fileStream = File.Create(downloadPath)
                        ' An 80 KB buffer (81920 bytes).
                        Dim buffer(81919) As Byte
                        Dim bytesDone As Long = 0
                        Dim bytesRead As Integer

                        Do
                            bytesRead = stream.Read(buffer, 0, buffer.Length)
                            If bytesRead = 0 Then Exit Do
                            fileStream.Write(buffer, 0, bytesRead)
                            bytesDone += bytesRead

                            ' Without a positive Content-Length, no progress is reported and the
                            ' bar stays at its minimum. Otherwise reports are spaced at least 256
                            ' KB apart: with full 80 KB reads, the first report comes at 327,680
                            ' bytes, after four reads, because three reads give only 245,760.
                            If totalBytes <= 0 OrElse (bytesDone - _lastReportedBytes) < ProgressReportIntervalBytes Then Continue Do

                            _lastReportedBytes = bytesDone
                            ReportDownloadProgress(bytesDone, totalBytes)
                        Loop

                        fileStream.Flush()
                    End Using
                End Using

                ' Forces the bar to 100% at the end, since the last chunk may fall below the
                ' reporting interval.
                If totalBytes > 0 Then ReportDownloadProgress(totalBytes, totalBytes)
            End Using
        End Using
    End Sub

    Private Shared Sub LaunchUpdater(ByVal updaterPath As String, ByVal packagePath As String, ByVal agentExePath As String, ByVal workingDirectory As String)
        Dim psi As New ProcessStartInfo()
        psi.FileName = updaterPath
        ' Produces --package "<package>" --agent-exe "<agent>", with each switch and path wrapped
        ' in double quotes.
        psi.Arguments = """--package"" """ & packagePath & """ ""--agent-exe"" """ & agentExePath & """"
        psi.WorkingDirectory = workingDirectory
        ' UseShellExecute is False, so the updater is started directly as an executable with
        ' WorkingDirectory set to the agent's folder.
        psi.UseShellExecute = False

        Process.Start(psi)
    End Sub

    Private Sub ReportDownloadProgress(ByVal bytesDone As Long, ByVal totalBytes As Long)
        Try
            If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
                ' BeginInvoke posts the update without waiting, so the worker never blocks on the
                ' UI thread. Posting is skipped once the handle is gone, and any exception is
                ' swallowed so progress display can never abort the download.
                Me.BeginInvoke(New MethodInvoker(Sub() UpdateProgressUi(bytesDone, totalBytes)))
            End If
        Catch
        End Try
    End Sub

    Private Sub UpdateProgressUi(ByVal bytesDone As Long, ByVal totalBytes As Long)
        Try
            If totalBytes > 0 Then
                _progressBar.Style = ProgressBarStyle.Continuous
                ' The "/" operator yields a Double, which CInt rounds. For example, 5,242,880 of
                ' 10,485,760 bytes gives 50.
                Dim percent As Integer = CInt(Math.Min(100.0, (bytesDone * 100L) / totalBytes))
                ' Clamped to the bar's range in case the byte count passes the declared length.
                _progressBar.Value = Math.Max(_progressBar.Minimum, Math.Min(_progressBar.Maximum, percent))
                _statusLabel.Text = String.Format(UILanguage.Text("تم تنزيل {0} من {1}", "Downloaded {0} of {1}"),
                                                  FormatBytes(bytesDone), FormatBytes(totalBytes))
            Else
                _progressBar.Style = ProgressBarStyle.Marquee
                _statusLabel.Text = UILanguage.Text("جارٍ التنزيل...", "Downloading...")
            End If
        Catch
        End Try
    End Sub

    Private Shared Function FormatBytes(ByVal value As Long) As String
        ' The thresholds are 1,048,576 and 1,024. For example, 1,572,864 gives "1.5 MB", 2,048
        ' gives "2 KB" and 512 gives "512 B".
        If value >= 1024.0 * 1024.0 Then
            Return (value / (1024.0 * 1024.0)).ToString("0.0") & " MB"
        ElseIf value >= 1024.0 Then
            Return (value / 1024.0).ToString("0") & " KB"
        Else
            Return value.ToString() & " B"
        End If
    End Function

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' This blocks the title-bar close during a download as well as the disabled Later button,
        ' so the worker never outlives the form.
        If _downloading Then
            e.Cancel = True
            Return
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
End Namespace
