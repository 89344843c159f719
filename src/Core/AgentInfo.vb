' Fixed product identity, version code and backend address; AgentEngine sends Product and
' VersionCode when checking for updates.
Namespace Core
    Public NotInheritable Class AgentInfo
        Public Const Product As String = "CALRELOR_AGENT"
        Public Const VersionCode As Integer = 1
        Public Const BackendBaseUrl As String = "https://api.erp-vendor.example"

        Private Sub New()
        End Sub
    End Class
End Namespace
