Namespace Messaging
    ''' <summary>
    ''' How wide a message box's text may grow.
    ''' </summary>
    Public Enum MessageWidthSize
        Normal
        Wide
    End Enum
End Namespace
