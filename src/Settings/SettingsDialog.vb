' Dialog for editing the stored WhatsApp connection settings and the UI language, and for starting
' WhatsApp pairing or a connection test. The constructor loads the stored settings first, so the
' stored language is active before the language list and the captions are set. Every path that
' saves, pairs or tests rebuilds a settings object from the controls with BuildSettingsFromForm.
' The base URL is kept in a field and written back unchanged, because no control edits it. Save
' and Test run ValidateForm first, while Pair and the language switch do not.
Imports TeltaDex.Agent.Forms
Imports TeltaDex.Agent.Localization
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.WhatsApp

Namespace Settings
''' <summary>
''' Configures the WhatsApp Evolution API connection.
''' </summary>
Public NotInheritable Class SettingsDialog
    Inherits Form

    ''' <summary>
    ''' Inclusive bounds checked in ValidateForm: 5 and 120 pass, 4 and 121 are rejected.
    ''' </summary>
    Private Const MinTimeoutSeconds As Integer = 5
    Private Const MaxTimeoutSeconds As Integer = 120

    ''' <summary>
    ''' Filled only by LoadCurrentSettings. If loading fails it stays empty, so ValidateForm and the
    ''' pairing check both reject it.
    ''' </summary>
    Private _baseUrl As String = String.Empty

    Public Sub New()
        InitializeComponent()
        ' Must run before ConfigureLanguage, because it sets UILanguage.Current, which decides the
        ' combo box's initial selection.
        LoadCurrentSettings()
        ConfigureLanguage()
        ApplyLanguage()
    End Sub

    Private Sub ConfigureLanguage()
        ' The order of the items matters: OnLanguageChanged maps index 1 to "en" and any other
        ' index to "ar".
        _languageComboBox.Items.Clear()
        _languageComboBox.Items.Add("العربية")
        _languageComboBox.Items.Add("English")
        ' Setting the index can raise SelectedIndexChanged. OnLanguageChanged returns early when
        ' the index already matches the current language.
        _languageComboBox.SelectedIndex = If(UILanguage.IsArabic, 0, 1)
    End Sub

    Private Sub ApplyLanguage()
        Text = UILanguage.Text("الإعدادات", "Settings")
        _instanceLabel.Text = UILanguage.Text("اسم النسخة", "Instance Name")
        _apiKeyLabel.Text = UILanguage.Text("مفتاح API", "API Key")
        _timeoutLabel.Text = UILanguage.Text("مهلة الطلب (ثواني)", "Request Timeout (seconds)")
        _languageLabel.Text = UILanguage.Text("اللغة", "Language")
        _pairButton.Text = UILanguage.Text("ربط WhatsApp", "Pair WhatsApp")
        _testButton.Text = UILanguage.Text("اختبار الاتصال", "Test Connection")
        _saveButton.Text = UILanguage.Text("حفظ", "Save")
        _cancelButton.Text = UILanguage.Text("إلغاء", "Cancel")
        ' Clears any earlier test result, so a result shown in one language does not stay after a
        ' switch.
        _statusLabel.Text = String.Empty
        ApplyUiDirection()
    End Sub

    Private Sub ApplyUiDirection()
        If UILanguage.IsArabic Then
            RightToLeft = System.Windows.Forms.RightToLeft.Yes
            ' RightToLeftLayout mirrors the form's layout, which RightToLeft alone does not do.
            RightToLeftLayout = True
        Else
            RightToLeft = System.Windows.Forms.RightToLeft.No
            RightToLeftLayout = False
        End If
    End Sub

    Private Sub OnLanguageChanged(sender As Object, e As EventArgs) Handles _languageComboBox.SelectedIndexChanged
        Dim selectedLanguage As String = If(_languageComboBox.SelectedIndex = 1, "en", "ar")
        ' Ordinal comparison with the stored code. Without this return, any selection that matches
        ' the current language would save again and show the message again.
        If String.Equals(selectedLanguage, UILanguage.Current, StringComparison.Ordinal) Then
            Return
        End If

        UILanguage.Current = selectedLanguage
        ApplyLanguage()

        Try
            ' Saves the whole form as it stands, without ValidateForm. A timeout of "abc" is
            ' therefore saved as 30, and an empty instance name is saved as empty.
            SettingsStore.Save(BuildSettingsFromForm())
        Catch ex As Exception
            AgentLogger.LogException("Failed to save the UI language.", ex)
        End Try

        MessageBox.Show(UILanguage.Text("سيتم تطبيق اللغة بعد إعادة فتح النافذة.", "The language will be applied after reopening the window."),
            UILanguage.Text("اللغة", "Language"),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub LoadCurrentSettings()
        Try
            Dim settings As WhatsAppSettings = SettingsStore.Load()
            ' Applied before the controls are filled, so the captions set later in the constructor
            ' use the stored language.
            UILanguage.Current = settings.Language
            _baseUrl = settings.BaseUrl
            _instanceTextBox.Text = settings.InstanceName
            _apiKeyTextBox.Text = settings.ApiKey
            _timeoutTextBox.Text = settings.RequestTimeoutSeconds.ToString()
        Catch ex As Exception
            AgentLogger.LogException("Failed to load settings for dialog.", ex)
        End Try
    End Sub

    Private Function BuildSettingsFromForm() As WhatsAppSettings
        Dim settings As New WhatsAppSettings()
        settings.Language = UILanguage.Current
        settings.BaseUrl = _baseUrl
        ' Only the instance name is trimmed. The API key is stored exactly as typed.
        settings.InstanceName = _instanceTextBox.Text.Trim()
        settings.ApiKey = _apiKeyTextBox.Text

        Dim timeout As Integer
        ' TryParse gives 0 on failure, so an empty or non-numeric field keeps the default of 30.
        If Not Integer.TryParse(_timeoutTextBox.Text.Trim(), timeout) Then timeout = 30
        ' No range check happens here, so "0" or "500" are stored as they are. Only ValidateForm
        ' enforces the range.
        settings.RequestTimeoutSeconds = timeout
        Return settings
    End Function

    ''' <summary>
    ''' Returns Nothing when every check passes. Otherwise it returns the message for the first
    ''' failure, in this order: base URL, URL scheme, instance name, API key, timeout.
    ''' </summary>
    Private Function ValidateForm() As String
        If String.IsNullOrWhiteSpace(_baseUrl) Then
            Return UILanguage.Text("عنوان الخادم مطلوب.", "Base URL is required.")
        End If

        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(_baseUrl, UriKind.Absolute, parsedUri) OrElse
           (parsedUri.Scheme <> Uri.UriSchemeHttp AndAlso parsedUri.Scheme <> Uri.UriSchemeHttps) Then
            Return UILanguage.Text("عنوان الخادم ليس عنوان HTTP(S) صحيحاً.", "Base URL is not a valid HTTP(S) URL.")
        End If

        If String.IsNullOrWhiteSpace(_instanceTextBox.Text.Trim()) Then
            Return UILanguage.Text("اسم النسخة مطلوب.", "Instance name is required.")
        End If

        ' Uses IsNullOrEmpty, so a key of only spaces passes here. The pairing check uses
        ' IsNullOrWhiteSpace and rejects it.
        If String.IsNullOrEmpty(_apiKeyTextBox.Text) Then
            Return UILanguage.Text("مفتاح API مطلوب.", "API key is required.")
        End If

        Dim timeout As Integer = 0
        ' The text is trimmed first, so " 30 " parses to 30 and passes. "30.5" fails to parse and
        ' returns the whole-number message.
        If Not Integer.TryParse(_timeoutTextBox.Text.Trim(), timeout) Then
            Return UILanguage.Text("يجب أن تكون المهلة عدداً صحيحاً من الثواني.", "Timeout must be a whole number of seconds.")
        ElseIf timeout < MinTimeoutSeconds OrElse timeout > MaxTimeoutSeconds Then
            Return UILanguage.Text("يجب أن تكون المهلة بين " & MinTimeoutSeconds & " و " & MaxTimeoutSeconds & " ثانية.", "Timeout must be between " & MinTimeoutSeconds & " and " & MaxTimeoutSeconds & " seconds.")
        End If

        Return Nothing
    End Function

    Private Sub SaveSettings()
        Dim validationError As String = ValidateForm()
        If validationError IsNot Nothing Then
            MessageBox.Show(validationError, UILanguage.Text("إعدادات WhatsApp", "WhatsApp Settings"),
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            SettingsStore.Save(BuildSettingsFromForm())
            AgentLogger.Info("WhatsApp settings saved.")
            MessageBox.Show(UILanguage.Text("تم حفظ الإعدادات. سيستخدم الوكيل الإعدادات الجديدة بعد إعادة التشغيل.", "Settings saved. The Agent will use the new settings after it restarts."),
                UILanguage.Text("إعدادات WhatsApp", "WhatsApp Settings"),
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Set only after a successful save. Setting DialogResult closes a form that was shown
            ' with ShowDialog, and on error the dialog stays open.
            DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As Exception
            AgentLogger.LogException("Failed to save WhatsApp settings.", ex)
            MessageBox.Show(UILanguage.Text("تعذر حفظ الإعدادات.", "Could not save settings."),
                UILanguage.Text("إعدادات WhatsApp", "WhatsApp Settings"),
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so the caller reads the settings from the form beforehand.
    ''' </summary>
    Private Function RunTestConnection(settings As WhatsAppSettings) As String
        Using service As New WhatsAppService(settings)
            Dim message As String = Nothing
            If service.TestConnection(message) Then
                Return Nothing
            Else
                ' Prefers the service's own message and falls back to a generic one only when the
                ' service gives none. The Using block disposes the service on both paths.
                Return If(message, UILanguage.Text("فشل اختبار الاتصال.", "Connection test failed."))
            End If
        End Using
    End Function

    Private Sub OnSaveClicked(sender As Object, e As EventArgs) Handles _saveButton.Click
        SaveSettings()
    End Sub

    Private Sub OnPairClicked(sender As Object, e As EventArgs) Handles _pairButton.Click
        ' The raw, untrimmed text is passed on separately, while currentSettings carries the
        ' trimmed instance name.
        Dim instanceName As String = _instanceTextBox.Text
        Dim currentSettings As WhatsAppSettings = BuildSettingsFromForm()

        ' Pairing skips ValidateForm. Only a missing or all-whitespace base URL or API key stops it
        ' here.
        If String.IsNullOrWhiteSpace(_baseUrl) OrElse String.IsNullOrWhiteSpace(currentSettings.ApiKey) Then
            MessageBox.Show(UILanguage.Text("إعدادات WhatsApp غير مكتملة (Base URL أو API Key).", "WhatsApp settings are incomplete (Base URL or API Key)."),
                UILanguage.Text("ربط WhatsApp", "Pair WhatsApp"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Using pairingDialog As New WhatsAppPairingDialog(currentSettings, instanceName)
            ' Modal, so this dialog waits until pairing closes. The pairing dialog is then
            ' disposed.
            pairingDialog.ShowDialog()
        End Using
    End Sub

    Private Sub OnCancelClicked(sender As Object, e As EventArgs) Handles _cancelButton.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Async Sub OnTestClicked(sender As Object, e As EventArgs) Handles _testButton.Click
        Dim validationError As String = ValidateForm()
        If validationError IsNot Nothing Then
            MessageBox.Show(validationError, UILanguage.Text("إعدادات WhatsApp", "WhatsApp Settings"),
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Disabled until the Finally block, so a second click cannot start a parallel test.
        _testButton.Enabled = False
        _statusLabel.Text = UILanguage.Text("جاري اختبار الاتصال...", "Testing connection...")

        Try
            ' RunTestConnection runs on a worker thread, so the form is read here on the UI
            ' thread. After the Await, the code resumes on the UI thread, so the status label can
            ' be updated here.
            Dim settings As WhatsAppSettings = BuildSettingsFromForm()
            ' A Nothing result means success. Any other result is shown as it is in the status
            ' label.
            Dim errorMessage As String = Await Task.Run(Function() RunTestConnection(settings))
            If errorMessage Is Nothing Then
                _statusLabel.Text = UILanguage.Text("الاتصال سليم.", "Connection OK.")
            Else
                _statusLabel.Text = errorMessage
            End If
        Catch ex As Exception
            ' Reached when the worker throws rather than returning a message, for example when the
            ' WhatsAppService constructor or TestConnection raises an exception.
            _statusLabel.Text = UILanguage.Text("فشل اختبار الاتصال بشكل غير متوقع.", "Connection test failed unexpectedly.")
            AgentLogger.LogException("WhatsApp connection test failed.", ex)
        Finally
            ' Runs on success, on a failure message and on an exception, so the button is always
            ' enabled again.
            _testButton.Enabled = True
        End Try
    End Sub
End Class
End Namespace
