Namespace Business
    ''' <summary>
    ''' Whether a concurrency collision raises the ConcurrencyException event or fails the save.
    ''' </summary>
    Public Enum CollisionNotificationOptions
        [Event] = 0
        [RaiseEvent] = [Event]
        ThrowException = 1
    End Enum
End Namespace
