' Carries the result of an update check made through BackendApi.CheckForUpdate. The defaults mean
' no update available, not required, and all text fields empty.
Namespace Backend
    Public NotInheritable Class UpdateInfo
        Public Property UpdateAvailable As Boolean = False
        Public Property Product As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property VersionCode As Integer = 0
        Public Property PackageType As String = String.Empty
        Public Property DownloadUrl As String = String.Empty
        Public Property ReleaseNotes As String = String.Empty
        Public Property IsRequired As Boolean = False
    End Class
End Namespace
