' Stores a notification username and password as JSON in the agent data directory, keeping only an
' encrypted form of the password on disk. Save encrypts the plain Password into PasswordEncrypted
' through SettingsStore.Protect before serializing. Load reads the file back and decrypts
' PasswordEncrypted into Password. Load and Clear swallow errors, while Save lets them reach the
' caller.
Imports System.IO
Imports System.Web.Script.Serialization
Imports TeltaDex.Agent.Settings

Namespace Backend
    Public NotInheritable Class NotificationCredentials
        Private Const CredentialsFileName As String = "notification-credentials.json"

        Public Property Username As String = String.Empty
        Public Property PasswordEncrypted As String = String.Empty
        ''' <summary>
        ''' ScriptIgnore keeps JavaScriptSerializer from writing the plain password, so on disk it
        ''' exists only as PasswordEncrypted and Load has to restore it.
        ''' </summary>
        <ScriptIgnore()> Public Property Password As String = String.Empty

        Public ReadOnly Property HasValue As Boolean
            Get
                ' Both the username and the decrypted password must be non-blank; a username alone
                ' does not count as stored credentials.
                Return Not String.IsNullOrWhiteSpace(Username) AndAlso Not String.IsNullOrWhiteSpace(Password)
            End Get
        End Property

        Public Shared Function FilePath() As String
            Return IO.Path.Combine(SettingsStore.DataDirectory(), CredentialsFileName)
        End Function

        Public Shared Function Load() As NotificationCredentials
            ' A missing file, unreadable JSON or any exception all end in a fresh empty instance,
            ' so callers always receive a non-null object.
            Try
                If File.Exists(FilePath()) Then
                    Dim json = File.ReadAllText(FilePath())
                    Dim serializer As New JavaScriptSerializer()
                    Dim credentials = serializer.Deserialize(Of NotificationCredentials)(json)
                    If credentials IsNot Nothing Then
                        credentials.Password = SettingsStore.Unprotect(credentials.PasswordEncrypted)
                        Return credentials
                    End If
                End If
            Catch ex As Exception
            End Try

            Return New NotificationCredentials()
        End Function

        Public Shared Sub Save(credentials As NotificationCredentials)
            If credentials Is Nothing Then Throw New ArgumentNullException(NameOf(credentials))
            ' An empty Password leaves the existing PasswordEncrypted unchanged, so the stored
            ' ciphertext is kept rather than overwritten with an empty value.
            If Not String.IsNullOrEmpty(credentials.Password) Then
                credentials.PasswordEncrypted = SettingsStore.Protect(credentials.Password)
            End If

            Directory.CreateDirectory(SettingsStore.DataDirectory())
            Dim serializer As New JavaScriptSerializer()
            Dim json = serializer.Serialize(credentials)
            File.WriteAllText(FilePath(), json)
        End Sub

        Public Shared Sub Clear()
            ' Failures while deleting are ignored, so the file may still exist after Clear
            ' returns.
            Try
                If File.Exists(FilePath()) Then
                    File.Delete(FilePath())
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
