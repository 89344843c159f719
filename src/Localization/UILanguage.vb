' Holds one process-wide language choice, Arabic by default. Text uses it to choose between two
' supplied strings, and QueueStatusText uses it to relabel the keys of a space-separated key=value
' status line.
Imports System.Text

Namespace Localization
    ''' <summary>
    ''' Central place deciding whether the operator UI surfaces Arabic or English text.
    ''' </summary>
    Public NotInheritable Class UILanguage
        Private Const ArabicCode As String = "ar"
        Private Const EnglishCode As String = "en"

        Private Shared _current As String = ArabicCode

        Private Sub New()
        End Sub

        Public Shared Property Current As String
            Get
                Return _current
            End Get
            Set(value As String)
                ' Only "en", in any case, selects English. Any other value, including Nothing,
                ' falls back to Arabic, so Current always holds one of the two codes.
                If String.Equals(value, EnglishCode, StringComparison.OrdinalIgnoreCase) Then
                    _current = EnglishCode
                Else
                    _current = ArabicCode
                End If
            End Set
        End Property

        Public Shared ReadOnly Property IsArabic As Boolean
            Get
                Return String.Equals(_current, ArabicCode, StringComparison.Ordinal)
            End Get
        End Property

        Public Shared Function Text(arabic As String, english As String) As String
            Return If(IsArabic, arabic, english)
        End Function

        ''' <summary>
        ''' Renders a raw queue-status summary (<c>Pending=3 Processing=0 Sent=12 Failed=1 Cancelled=0 Paused=False</c>)
        ''' into a human-friendly line using the current UI language.
        ''' </summary>
        Public Shared Function QueueStatusText(raw As String) As String
            ' Tokens are split on single spaces, and empty tokens are skipped. A token with no "="
            ' or a leading "=" is copied unchanged. For any other token, a known key is
            ' relabelled, an unknown key is kept, and the value is copied. For example, "Pending=3
            ' Paused=False" in English gives "Pending=3  Paused=False", with tokens joined by two
            ' spaces.
            If String.IsNullOrWhiteSpace(raw) Then Return String.Empty

            Dim sb As New StringBuilder
            Dim parts As String() = raw.Split(" "c)
            For Each part As String In parts
                Dim token As String = part.Trim()
                If token.Length = 0 Then Continue For
                Dim equalsIndex As Integer = token.IndexOf("="c)
                If equalsIndex <= 0 Then
                    If sb.Length > 0 Then sb.Append("  ")
                    sb.Append(token)
                    Continue For
                End If
                Dim key As String = token.Substring(0, equalsIndex)
                Dim value As String = token.Substring(equalsIndex + 1)
                Dim localised As String = key
                Select Case key
                    Case "Pending" : localised = Text("قيد الانتظار", "Pending")
                    Case "Processing" : localised = Text("قيد الإرسال", "Processing")
                    Case "Sent" : localised = Text("تم الإرسال", "Sent")
                    Case "Failed" : localised = Text("فشل", "Failed")
                    Case "Cancelled" : localised = Text("ملغي", "Cancelled")
                    Case "Paused" : localised = Text("مؤقت", "Paused")
                End Select
                If sb.Length > 0 Then sb.Append("  ")
                sb.Append(localised).Append("=").Append(value)
            Next

            Return sb.ToString()
        End Function
    End Class
End Namespace
