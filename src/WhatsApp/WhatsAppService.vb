' Validates a recipient number and message text, checks that the Evolution connection settings are
' present, and then hands the send to the owned EvolutionApi. SendMessage and TestConnection
' return a Boolean and put the reason for a failure into a ByRef string. The queue calls
' ValidateMessage when an item is added and SendMessage from its worker, so a queued message is
' validated twice. Log lines carry only a masked form of the number.
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.Settings

Namespace WhatsApp
    ''' <summary>
    ''' The thin business-logic boundary the queue uses to actually dispatch a message.
    ''' It delegates to <see cref="EvolutionApi"/>.
    ''' </summary>
    Public NotInheritable Class WhatsAppService
        Implements IDisposable

        Private ReadOnly _settings As WhatsAppSettings
        Private ReadOnly _api As EvolutionApi

        Public Sub New(settings As WhatsAppSettings)
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
            _settings = settings
            ' The api object is created from the same settings and released in Dispose, so its
            ' lifetime follows this service.
            _api = New EvolutionApi(settings)
        End Sub

        ''' <summary>Sends a single text message.</summary>
        Public Function SendMessage(phoneNumber As String, message As String, ByRef errorMessage As String) As Boolean
            errorMessage = Nothing

            ' Message checks run before configuration checks, so a bad number is reported even
            ' when settings are also incomplete, and no network work starts.
            Dim validationError = ValidateMessage(phoneNumber, message)
            If validationError IsNot Nothing Then
                errorMessage = validationError
                Return False
            End If

            Dim configError = ValidateConfiguration()
            If configError IsNot Nothing Then
                errorMessage = configError
                Return False
            End If

            AgentLogger.Info("WhatsApp send started (recipient=" & MaskPhoneNumber(phoneNumber) & ").")

            Dim apiError As String = Nothing
            ' apiError is copied to errorMessage only on failure; after a successful send
            ' errorMessage stays Nothing.
            Dim result = _api.SendText(phoneNumber, message, apiError)

            If result Then
                AgentLogger.Info("WhatsApp message sent (recipient=" & MaskPhoneNumber(phoneNumber) & ").")
                Return True
            End If

            errorMessage = apiError
            AgentLogger.Warn("WhatsApp message send failed (recipient=" & MaskPhoneNumber(phoneNumber) & ").")
            Return False
        End Function

        Public Function TestConnection(ByRef errorMessage As String) As Boolean
            errorMessage = Nothing

            Dim configError = ValidateConfiguration()
            If configError IsNot Nothing Then
                errorMessage = configError
                Return False
            End If

            ' Configuration is checked first, so an unconfigured instance returns a settings
            ' message instead of calling the api.
            Return _api.TestConnection(errorMessage)
        End Function

        ''' <summary>Validates phone number and message text. Returns Nothing when valid.</summary>
        Public Function ValidateMessage(phoneNumber As String, message As String) As String
            If String.IsNullOrWhiteSpace(phoneNumber) Then
                Return "Phone number is required."
            End If

            ' Basic sanity check: must contain digits (tolerate +, spaces, dashes, brackets).
            If phoneNumber.Count(Function(c) Char.IsDigit(c)) < 8 Then
                Return "Phone number has too few digits."
            End If

            For Each c In phoneNumber
                If Not Char.IsDigit(c) AndAlso c <> "+"c AndAlso c <> " "c AndAlso
                   c <> "-"c AndAlso c <> "("c AndAlso c <> ")"c AndAlso c <> "."c AndAlso
                   c <> "/"c Then
                    Return "Phone number contains invalid characters."
                End If
            Next

            ' Nothing and "" are rejected, but text made only of spaces passes.
            If String.IsNullOrEmpty(message) Then
                Return "Message text is required."
            End If

            Return Nothing
        End Function

        Private Function ValidateConfiguration() As String
            If String.IsNullOrWhiteSpace(_settings.BaseUrl) Then
                Return "Evolution BaseUrl is not configured."
            End If
            Dim parsed As Uri = Nothing
            ' A trailing slash is trimmed before parsing; a value without a scheme is not absolute
            ' and fails here.
            If Not Uri.TryCreate(_settings.BaseUrl.TrimEnd("/"c), UriKind.Absolute, parsed) Then
                Return "Evolution BaseUrl is not a valid absolute URL."
            End If
            If String.IsNullOrWhiteSpace(_settings.InstanceName) Then
                Return "Evolution InstanceName is not configured."
            End If
            If String.IsNullOrWhiteSpace(_settings.ApiKey) Then
                Return "Evolution ApiKey is not configured."
            End If
            Return Nothing
        End Function

        ''' <summary>Masks a phone number for log output (keeps start + end, hides the middle).</summary>
        Private Shared Function MaskPhoneNumber(phoneNumber As String) As String
            If String.IsNullOrWhiteSpace(phoneNumber) Then Return "(empty)"
            Dim digits As String = New String(phoneNumber.Where(Function(c) Char.IsDigit(c)).ToArray())
            If digits.Length <= 4 Then Return "****"
            ' For digits "491701234567" (12 digits), head is 3, the last 2 are kept, and 7 stars
            ' fill the middle, giving "491*******67"; four or fewer digits return "****" above.
            Dim head As Integer = Math.Min(3, digits.Length - 2)
            Dim tail As String = digits.Substring(digits.Length - 2, 2)
            Dim middle As Integer = digits.Length - head - 2
            Return digits.Substring(0, head) & New String("*"c, middle) & tail
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _api.Dispose()
        End Sub
    End Class
End Namespace
