Namespace Messaging
    ''' <summary>
    ''' How tall a message box's text area is at least.
    ''' </summary>
    Public Enum MessageHeightSize
        Normal
        Tall
    End Enum
End Namespace
