Namespace Messaging
    ''' <summary>
    ''' The button that answered a message box: Button1 is OK, Button2 Yes, Button3 No and Button4 Cancel.
    ''' </summary>
    Public Enum MessageFunctionType
        Button1 = 1
        Button2 = 2
        Button3 = 3
        Button4 = 4
    End Enum
End Namespace
