Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

Namespace Settings
    ''' <summary>
    ''' Reads and writes the settings file under the agent data directory. Secrets are protected
    ''' with DPAPI for the current user.
    ''' </summary>
    Public NotInheritable Class SettingsStore
        Private Const SettingsFileName As String = "settings.json"

        Private Sub New()
        End Sub

        Public Shared Function DataDirectory() As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TeltaDex", "Agent")
        End Function

        Private Shared Function FilePath() As String
            Return Path.Combine(DataDirectory(), SettingsFileName)
        End Function

        ''' <summary>
        ''' A missing or unreadable file gives the defaults.
        ''' </summary>
        Public Shared Function Load() As WhatsAppSettings
            Try
                If File.Exists(FilePath()) Then
                    Dim settings = New JavaScriptSerializer().Deserialize(Of WhatsAppSettings)(File.ReadAllText(FilePath()))
                    If settings IsNot Nothing Then Return settings
                End If
            Catch ex As Exception
            End Try

            Return New WhatsAppSettings()
        End Function

        ''' <summary>
        ''' IO errors reach the caller.
        ''' </summary>
        Public Shared Sub Save(settings As WhatsAppSettings)
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
            Directory.CreateDirectory(DataDirectory())
            File.WriteAllText(FilePath(), New JavaScriptSerializer().Serialize(settings))
        End Sub

        ''' <summary>
        ''' Empty input and any failure both return an empty string.
        ''' </summary>
        Public Shared Function Protect(plainText As String) As String
            If String.IsNullOrEmpty(plainText) Then Return String.Empty
            Try
                Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(plainText), Nothing, DataProtectionScope.CurrentUser))
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        Public Shared Function Unprotect(protectedBase64 As String) As String
            If String.IsNullOrEmpty(protectedBase64) Then Return String.Empty
            Try
                Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(protectedBase64), Nothing, DataProtectionScope.CurrentUser))
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function
    End Class
End Namespace
