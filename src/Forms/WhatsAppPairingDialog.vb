' Runs a dialog that fetches a pairing QR for one named instance on a background task when first
' shown, and shows it either as a decoded image or as a plain text code. Only after that succeeds
' does it start a UI timer whose ticks query the connection state off the UI thread and update the
' status text. Three flags coordinate the flow: _busy drops ticks while a query is outstanding,
' and _paired and _failed stop polling for good. Closing stops the timer and frees the current
' image, and the closed event then disposes the timer and the API client.
Imports TeltaDex.Agent.Localization
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Settings
Imports TeltaDex.Agent.WhatsApp

Namespace Forms
''' <summary>
''' Dialog that shows the WhatsApp pairing QR code for an Evolution API
''' instance and polls the connection state every 2000 ms until connected
''' or until the dialog is closed by the operator.
''' </summary>
Public NotInheritable Class WhatsAppPairingDialog
    Inherits Form

    Private Const PollIntervalMilliseconds As Integer = 2000

    Private ReadOnly _instanceName As String
    Private ReadOnly _api As EvolutionApi
    Private _pollTimer As Timer

    ''' <summary>
    ''' Set for the length of one state query, so a tick that fires while the previous await is
    ''' pending returns without starting a second request.
    ''' </summary>
    Private _busy As Boolean = False
    Private _paired As Boolean = False
    ''' <summary>
    ''' Set when the QR can't be fetched or decoded; once true, ticks do nothing and the Shown
    ''' handler never starts the timer.
    ''' </summary>
    Private _failed As Boolean = False
    ''' <summary>
    ''' Holds the image currently shown in the picture box so it can be disposed before being
    ''' replaced and when the dialog closes.
    ''' </summary>
    Private _qrImage As Image

    ''' <summary>
    ''' Arguments are checked before any control is built, and a blank name also throws
    ''' ArgumentNullException; the timer is created here but started only from the Shown handler.
    ''' </summary>
    Public Sub New(ByVal settings As WhatsAppSettings, ByVal instanceName As String)
        If settings Is Nothing Then Throw New ArgumentNullException("settings")
        If String.IsNullOrWhiteSpace(instanceName) Then Throw New ArgumentNullException("instanceName")
        _instanceName = instanceName

        InitializeComponent()
        ApplyLanguage()

        _api = New EvolutionApi(settings)

        ' A timer with a Tick event is a Windows Forms timer, so Tick runs on the UI thread and
        ' the flag checks in OnPollTick need no locking.
        _pollTimer = New Timer()
        _pollTimer.Interval = PollIntervalMilliseconds
        AddHandler _pollTimer.Tick, AddressOf OnPollTick
    End Sub

    Private Sub ApplyLanguage()
        Text = UILanguage.Text("ربط WhatsApp", "WhatsApp Pairing")
        _instructionLabel.Text = UILanguage.Text("قم بمسح رمز QR باستخدام هاتفك", "Scan the QR code using your phone")
        _closeButton.Text = UILanguage.Text("إغلاق", "Close")
        _statusLabel.Text = UILanguage.Text("جاري انتظار ربط WhatsApp...", "Waiting for WhatsApp connection...")

        ' RightToLeftLayout mirrors the form only together with RightToLeft.Yes, so the two are
        ' always set as a pair.
        If UILanguage.IsArabic Then
            Me.RightToLeft = RightToLeft.Yes
            Me.RightToLeftLayout = True
        Else
            Me.RightToLeft = RightToLeft.No
            Me.RightToLeftLayout = False
        End If
    End Sub

    ''' <summary>
    ''' Matches anywhere in the text, ignoring case, so "Instance Not Found" gives True, while
    ''' Nothing or an empty string gives False.
    ''' </summary>
    Private Shared Function IsInstanceNotFound(ByVal errorMessage As String) As Boolean
        Return Not String.IsNullOrEmpty(errorMessage) AndAlso errorMessage.IndexOf("not found", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Packs the result as (base64 image, text code, error); on failure both data items are empty,
    ''' which sends the Shown handler to its error branch, and a missing error becomes an empty
    ''' string.
    ''' </summary>
    Private Function FetchQr() As Tuple(Of String, String, String)
        Dim base64 As String = String.Empty
        Dim code As String = String.Empty
        Dim [error] As String = Nothing
        If Not _api.GetPairingQr(_instanceName, base64, code, [error]) Then
            Return Tuple.Create(String.Empty, String.Empty, If([error], String.Empty))
        End If
        Return Tuple.Create(base64, code, String.Empty)
    End Function

    ''' <summary>
    ''' The error text from the call is discarded; only the returned state reaches ApplyState.
    ''' </summary>
    Private Function FetchConnectionState() As String
        Dim err As String = Nothing
        Return _api.GetConnectionState(_instanceName, err)
    End Function

    ''' <summary>
    ''' Compares without case, so "OPEN" counts as paired; any other state, including Nothing, shows
    ''' the not-connected text and polling continues.
    ''' </summary>
    Private Sub ApplyState(ByVal state As String)
        If String.Equals(state, "open", StringComparison.OrdinalIgnoreCase) Then
            _paired = True
            If _pollTimer IsNot Nothing Then _pollTimer.Stop()
            DisposeCurrentQrImage()
            _qrPictureBox.Image = Nothing
            _statusLabel.Text = UILanguage.Text("تم ربط WhatsApp بنجاح", "WhatsApp connected successfully")
            AgentLogger.Info("WhatsApp instance paired successfully (instance " & _instanceName & ").")
        ElseIf String.Equals(state, "connecting", StringComparison.OrdinalIgnoreCase) Then
            _statusLabel.Text = UILanguage.Text("جاري انتظار ربط WhatsApp...", "Waiting for WhatsApp connection...")
        Else
            _statusLabel.Text = UILanguage.Text("WhatsApp غير متصل", "WhatsApp is not connected")
        End If
    End Sub

    Private Sub ShowQrImage(ByVal base64Data As String)
        Try
            ' Invalid base64 throws here and undecodable bytes throw from FromStream; both land in
            ' the Catch and mark the dialog failed.
            Dim bytes As Byte() = Convert.FromBase64String(base64Data)
            ' The image reads from its stream for as long as it lives, so the stream is left open.
            Dim img As Image = Image.FromStream(New IO.MemoryStream(bytes))
            If img Is Nothing Then Throw New InvalidOperationException("Empty QR image.")

            ' The old image is disposed only after the new one has decoded, so a failed decode
            ' leaves the previous image in place.
            DisposeCurrentQrImage()
            _qrImage = img
            _qrPictureBox.Image = img
        Catch ex As Exception
            _failed = True
            _statusLabel.Text = UILanguage.Text("تعذر الحصول على رمز QR", "Unable to retrieve the QR code")
            AgentLogger.Info("WhatsApp QR image could not be decoded (instance " & _instanceName & ").")
        End Try
    End Sub

    Private Sub ShowQrCode(ByVal code As String)
        ' A text code replaces the picture box entirely; this path assigns no image.
        _qrPictureBox.Visible = False
        _codeTextBox.Visible = True
        _codeTextBox.Text = code
    End Sub

    Private Async Sub OnPairingShown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        _statusLabel.Text = UILanguage.Text("جاري انتظار ربط WhatsApp...", "Waiting for WhatsApp connection...")
        ' Paints the label at once, before the await yields control.
        _statusLabel.Refresh()

        Dim result = Await Task.Run(Function() FetchQr())
        ' The operator may close the dialog while the fetch runs, and touching disposed controls
        ' would throw.
        If IsDisposed Then Return

        ' An image wins over a text code when both are returned.
        If Not String.IsNullOrWhiteSpace(result.Item1) Then
            ShowQrImage(result.Item1)
            ' ShowQrImage reports a decode failure only through _failed, so polling is not
            ' started.
            If _failed Then Return
        ElseIf Not String.IsNullOrWhiteSpace(result.Item2) Then
            ShowQrCode(result.Item2)
        Else
            _failed = True
            If IsInstanceNotFound(result.Item3) Then
                _statusLabel.Text = UILanguage.Text("نسخة WhatsApp غير موجودة.", "WhatsApp instance not found.")
            Else
                _statusLabel.Text = UILanguage.Text("تعذر الحصول على رمز QR", "Unable to retrieve the QR code")
            End If
            AgentLogger.Info("WhatsApp QR code could not be retrieved (instance " & _instanceName & ").")
            Return
        End If

        If _pollTimer IsNot Nothing Then _pollTimer.Start()
    End Sub

    Private Async Sub OnPollTick(ByVal sender As Object, ByVal e As EventArgs)
        If _busy OrElse _paired OrElse _failed OrElse IsDisposed Then Return
        _busy = True
        Try
            Dim state = Await Task.Run(Function() FetchConnectionState())
            ' The await resumes on the UI thread, so ApplyState can update controls directly.
            ApplyState(state)
        Finally
            ' Clears the flag even when the query throws, so later ticks are not blocked.
            _busy = False
        End Try
    End Sub

    Private Sub OnCloseClicked(ByVal sender As Object, ByVal e As EventArgs) Handles _closeButton.Click
        Me.Close()
    End Sub

    Private Sub OnDialogFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If _pollTimer IsNot Nothing Then _pollTimer.Stop()
        DisposeCurrentQrImage()
    End Sub

    ''' <summary>
    ''' Runs after FormClosing, so the timer is already stopped when it is disposed; clearing the
    ''' field makes the null checks elsewhere skip it.
    ''' </summary>
    Private Sub OnDialogFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If _pollTimer IsNot Nothing Then
            _pollTimer.Dispose()
            _pollTimer = Nothing
        End If

        If _api IsNot Nothing Then
            _api.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Dispose errors are swallowed and the field is cleared regardless, so repeated calls are
    ''' harmless.
    ''' </summary>
    Private Sub DisposeCurrentQrImage()
        If _qrImage IsNot Nothing Then
            Try
                _qrImage.Dispose()
            Catch
            End Try
            _qrImage = Nothing
        End If
    End Sub
End Class
End Namespace
