' Keeps a license secret in one shared field and encrypts or decrypts it with Windows DPAPI,
' storing the ciphertext as Base64. LoadSecretFromRegistry reads the stored ciphertext from the
' current user's registry hive and decrypts it. SetSecret replaces the value in memory only and
' writes nothing to the registry. Every failure path yields an empty string rather than an
' exception.
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace Core
    Public NotInheritable Class LicenseValidator
        Private Const RegistryPath As String = "Software\VB and VBA Program Settings\TeltaDex\Agent"
        Private Const SecretValueName As String = "secret"

        Public Shared _secret As String = String.Empty

        Private Sub New()
        End Sub

        Public Shared Sub SetSecret(value As String)
            _secret = If(value, String.Empty)
        End Sub

        Public Shared Sub LoadSecretFromRegistry()
            Try
                ' Opened read-only. A missing key or an empty stored value leaves the current
                ' secret unchanged.
                Using key = Registry.CurrentUser.OpenSubKey(RegistryPath, False)
                    If key IsNot Nothing Then
                        Dim stored = Convert.ToString(key.GetValue(SecretValueName, String.Empty))
                        If Not String.IsNullOrEmpty(stored) Then _secret = UnprotectSecret(stored)
                    End If
                End Using
            Catch ex As Exception
                ' Any error while reading or decrypting clears the secret instead of keeping the
                ' previous value.
                _secret = String.Empty
            End Try
        End Sub

        Public Shared Function ProtectSecret(plainText As String) As String
            If String.IsNullOrEmpty(plainText) Then Return String.Empty
            Try
                Dim plainBytes = Encoding.UTF8.GetBytes(plainText)
                ' LocalMachine scope lets any account on this machine decrypt the value, but the
                ' ciphertext cannot be decrypted on a different machine.
                Dim protectedBytes = ProtectedData.Protect(plainBytes, Nothing, DataProtectionScope.LocalMachine)
                Return Convert.ToBase64String(protectedBytes)
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        Public Shared Function UnprotectSecret(protectedBase64 As String) As String
            ' Bad Base64 or a failed decryption also returns an empty string, so callers cannot
            ' tell a bad value apart from no value.
            If String.IsNullOrWhiteSpace(protectedBase64) Then Return String.Empty
            Try
                Dim protectedBytes = Convert.FromBase64String(protectedBase64)
                Dim plainBytes = ProtectedData.Unprotect(protectedBytes, Nothing, DataProtectionScope.LocalMachine)
                Return Encoding.UTF8.GetString(plainBytes)
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function
    End Class
End Namespace
