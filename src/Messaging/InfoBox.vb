Namespace Messaging
    ''' <summary>
    ''' Shows simple informational boxes.
    ''' </summary>
    Public NotInheritable Class InfoBox
        ''' <summary>
        ''' Shows a modal error box with an OK button over the owner window.
        ''' </summary>
        Public Shared Sub ErrorBox(ByVal Title As String, ByVal Message As String, ByVal Owner As IWin32Window)
            MessageForm.ShowBox(Owner, Title, Message, MessageFunction.Ok, SystemIcons.Error, Media.SystemSounds.Hand, _
                                MessageWidthSize.Normal, MessageHeightSize.Normal, 0)
        End Sub
    End Class
End Namespace
