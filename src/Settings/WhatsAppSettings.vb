Namespace Settings
    ''' <summary>
    ''' The agent's settings: the UI language and the Evolution API connection.
    ''' </summary>
    Public NotInheritable Class WhatsAppSettings
        Public Property Language As String = "ar"
        Public Property BaseUrl As String = "https://api.erp-vendor.example/api/evolution"
        Public Property InstanceName As String = String.Empty
        Public Property ApiKey As String = String.Empty
        Public Property RequestTimeoutSeconds As Integer = 30
    End Class
End Namespace
