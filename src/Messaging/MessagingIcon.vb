Namespace Messaging
    ''' <summary>
    ''' The icon a message box shows.
    ''' </summary>
    Public Enum MessagingIcon
        Question
        Warning
    End Enum
End Namespace
