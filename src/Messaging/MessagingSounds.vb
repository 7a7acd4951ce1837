Namespace Messaging
    ''' <summary>
    ''' The system sound a message box plays when it opens.
    ''' </summary>
    Public Enum MessagingSounds
        Question
        Warning
    End Enum
End Namespace
