Namespace WhatsApp
    ''' <summary>
    ''' One queued outbound WhatsApp message, as kept in the queue file.
    ''' </summary>
    Public NotInheritable Class QueueItem
        Public Property Id As Guid = Guid.NewGuid()
        Public Property PhoneNumber As String
        Public Property Message As String
        Public Property State As QueueItemState = QueueItemState.Pending
        Public Property CreatedAt As Date = DateTime.UtcNow
        Public Property AttemptCount As Integer = 0
        Public Property LastAttemptAt As Date?
        Public Property LastError As String
        Public Property CompletedAt As Date?
    End Class
End Namespace
