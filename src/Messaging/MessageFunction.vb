Namespace Messaging
    ''' <summary>
    ''' The buttons a message box offers.
    ''' </summary>
    Public Enum MessageFunction
        Ok
        NoYes
        NoYesCancel
    End Enum
End Namespace
