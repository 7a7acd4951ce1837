Namespace Messaging
    ''' <summary>
    ''' A message for MessageForm.ShowMessage, with its title, buttons, icon, sound and size.
    ''' </summary>
    Public Class MessageItem
        ''' <summary>Gets or sets the title of the box.</summary>
        Public Property Title As String = String.Empty
        ''' <summary>Gets or sets the message text.</summary>
        Public Property Text As String = String.Empty
        ''' <summary>Gets or sets the icon.</summary>
        Public Property MessageIcon As MessagingIcon
        ''' <summary>Gets or sets the buttons.</summary>
        Public Property MessageFunctionality As MessageFunction
        ''' <summary>Gets or sets how wide the text may grow.</summary>
        Public Property MessageWidth As MessageWidthSize
        ''' <summary>Gets or sets how tall the text area is at least.</summary>
        Public Property MessageHeight As MessageHeightSize
        ''' <summary>Gets or sets the sound played when the box opens.</summary>
        Public Property MessageSound As MessagingSounds
    End Class
End Namespace
