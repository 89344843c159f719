' Holds one notification as returned by the backend API, with defaults of zero, empty strings,
' unread and Date.MinValue.
Namespace Backend
    Public NotInheritable Class NotificationItem
        Public Property Id As Long = 0
        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property Type As String = String.Empty
        Public Property Priority As String = String.Empty
        Public Property IsRead As Boolean = False
        Public Property CreatedAt As Date = Date.MinValue
    End Class
End Namespace
