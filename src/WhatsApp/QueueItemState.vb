Namespace WhatsApp
    ''' <summary>Lifecycle state of a queued WhatsApp message.</summary>
    Public Enum QueueItemState
        ''' <summary>Queued and waiting to be sent (FIFO).</summary>
        Pending = 0
        ''' <summary>Currently being dispatched by the worker.</summary>
        Processing = 1
        ''' <summary>Sent successfully.</summary>
        Sent = 2
        ''' <summary>Last attempt failed (can be retried).</summary>
        Failed = 3
        ''' <summary>Cancelled by the user before being sent.</summary>
        Cancelled = 4
    End Enum
End Namespace
