Namespace Messaging
    ''' <summary>
    ''' A modal message box; its Shared methods show one and return the button pressed. Closing the
    ''' box without a button answers OK for Ok, No for NoYes and Cancel for NoYesCancel.
    ''' </summary>
    Public Class MessageForm
        Inherits Form

        ''' <summary>
        ''' Indexed by the numeric value of MessageFunctionType, so Button1 (1) reads "OK" and
        ''' Button4 (4) reads "Cancel"; index 0 is unused because the enum starts at 1.
        ''' </summary>
        Private Shared ReadOnly ButtonTexts() As String = {"", "OK", "Yes", "No", "Cancel"}
        ''' <summary>
        ''' Starts as the answer for closing the box without a button and is overwritten only when a
        ''' button is clicked.
        ''' </summary>
        Private _Result As MessageFunctionType

        ''' <summary>
        ''' DefaultButton indexes the buttons in the order they are added, so it must lie from 0 to
        ''' one less than the button count; for NoYes that is 0 for No or 1 for Yes, and a larger
        ''' index fails on the ControlCollection lookup.
        ''' </summary>
        Private Sub New(ByVal Title As String, ByVal Message As String, ByVal Functionality As MessageFunction, ByVal BoxIcon As Icon, _
                        ByVal TextWidth As MessageWidthSize, ByVal TextHeight As MessageHeightSize, ByVal DefaultButton As Integer)
            Dim Answers() As MessageFunctionType
            ' The order of Answers is the left-to-right order of the buttons, and _Result is set
            ' to the answer that closing the box returns: No for NoYes, Cancel for NoYesCancel, OK
            ' otherwise.
            Select Case Functionality
                Case MessageFunction.NoYes
                    Answers = {MessageFunctionType.Button3, MessageFunctionType.Button2}
                    _Result = MessageFunctionType.Button3
                Case MessageFunction.NoYesCancel
                    Answers = {MessageFunctionType.Button3, MessageFunctionType.Button2, MessageFunctionType.Button4}
                    _Result = MessageFunctionType.Button4
                Case Else
                    Answers = {MessageFunctionType.Button1}
                    _Result = MessageFunctionType.Button1
            End Select

            Text = Title
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ' GrowAndShrink lets the form take exactly the size the layout needs, so the message
            ' length decides the box size.
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink

            ' The icon takes column 0, row 0, the message column 1, row 0, and the buttons column
            ' 1, row 1 under the message.
            Dim Layout As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .RowCount = 2, .Padding = New Padding(10)}
            Layout.Controls.Add(New PictureBox With {.Image = BoxIcon.ToBitmap(), .SizeMode = PictureBoxSizeMode.AutoSize}, 0, 0)
            ' A maximum height of 0 leaves the height unlimited, so the text wraps at 360, or 640
            ' when Wide, and grows downward; Tall only sets a minimum height of 240.
            Layout.Controls.Add(New Label With {.Text = Message, .AutoSize = True, _
                .MaximumSize = New Size(If(TextWidth = MessageWidthSize.Wide, 640, 360), 0), _
                .MinimumSize = New Size(0, If(TextHeight = MessageHeightSize.Tall, 240, 0))}, 1, 0)
            Dim ButtonPanel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Anchor = AnchorStyles.Right}
            For Each Answer As MessageFunctionType In Answers
                ' The Tag carries the button's answer so one click handler serves every button.
                Dim AnswerButton As New Button With {.Text = ButtonTexts(Answer), .Tag = Answer}
                AddHandler AnswerButton.Click, AddressOf AnswerButton_Click
                ButtonPanel.Controls.Add(AnswerButton)
                ' The button matching the close answer becomes the CancelButton, so pressing Esc
                ' returns the same answer as closing the box, for example Cancel for NoYesCancel.
                If Answer = _Result Then
                    CancelButton = AnswerButton
                End If
            Next
            Layout.Controls.Add(ButtonPanel, 1, 1)
            Controls.Add(Layout)
            ' Only sets the focus, so for NoYes with DefaultButton 1, Enter presses Yes.
            ActiveControl = ButtonPanel.Controls(DefaultButton)
        End Sub

        Private Sub AnswerButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' Closing the form ends ShowDialog in ShowBox, which then reads this _Result.
            _Result = CType(DirectCast(sender, Button).Tag, MessageFunctionType)
            Close()
        End Sub

        ''' <summary>
        ''' Plays the sound, shows the box modally over the owner (or the active window) and returns
        ''' the answer.
        ''' </summary>
        Friend Shared Function ShowBox(ByVal Owner As IWin32Window, ByVal Title As String, ByVal Message As String, _
                                       ByVal Functionality As MessageFunction, ByVal BoxIcon As Icon, ByVal Sound As Media.SystemSound, _
                                       ByVal TextWidth As MessageWidthSize, ByVal TextHeight As MessageHeightSize, ByVal DefaultButton As Integer) As MessageFunctionType
            Try
                ' A sound that fails to play does not stop the box from being shown.
                Sound.Play()
            Catch ex As Exception
                ' A machine without sound still shows the box.
            End Try
            Using Box As New MessageForm(Title, Message, Functionality, BoxIcon, TextWidth, TextHeight, DefaultButton)
                ' An Owner of Nothing makes ShowDialog use the active window; _Result is read
                ' before Using disposes the form.
                Box.ShowDialog(Owner)
                Return Box._Result
            End Using
        End Function

        ''' <summary>
        ''' Shows a message with an OK button.
        ''' </summary>
        Public Shared Function ShowMessage(ByVal Message As String) As MessageFunctionType
            ' Shown with no title, the information icon and the asterisk sound.
            Return ShowBox(Nothing, String.Empty, Message, MessageFunction.Ok, SystemIcons.Information, Media.SystemSounds.Asterisk, _
                           MessageWidthSize.Normal, MessageHeightSize.Normal, 0)
        End Function

        ''' <summary>
        ''' Shows a message with the given buttons, icon and sound. Detail, when not empty, is shown
        ''' below the message; DefaultButton is the index of the button that has the focus.
        ''' </summary>
        Public Shared Function ShowMessage(ByVal Title As String, ByVal Message As String, ByVal Detail As String, _
                                           ByVal Functionality As MessageFunction, ByVal MessageIcon As MessagingIcon, ByVal MessageSound As MessagingSounds, _
                                           Optional ByVal DefaultButton As Integer = 0) As MessageFunctionType
            If Not String.IsNullOrEmpty(Detail) Then
                ' The detail follows the message after one blank line.
                Message &= ControlChars.NewLine & ControlChars.NewLine & Detail
            End If
            Return ShowBox(Nothing, Title, Message, Functionality, ToIcon(MessageIcon), ToSound(MessageSound), _
                           MessageWidthSize.Normal, MessageHeightSize.Normal, DefaultButton)
        End Function

        ''' <summary>
        ''' Shows the message an item describes.
        ''' </summary>
        Public Shared Function ShowMessage(ByVal Item As MessageItem) As MessageFunctionType
            Return ShowBox(Nothing, Item.Title, Item.Text, Item.MessageFunctionality, ToIcon(Item.MessageIcon), ToSound(Item.MessageSound), _
                           Item.MessageWidth, Item.MessageHeight, 0)
        End Function

        ''' <summary>
        ''' Shows the localized text of a key, with {0}, {1}... replaced by the values given.
        ''' </summary>
        Public Shared Function ShowMessageByKey(ByVal MessageKey As String, ByVal ParamArray ReplacementValues() As Object) As MessageFunctionType
            ' A key with no localized text shows the key itself.
            Dim Message As String = UI.Localization.RetrieveTextValue(MessageKey)
            ' Without values the text is shown unformatted, so braces in it are not treated as
            ' placeholders.
            If ReplacementValues.Length > 0 Then
                Message = String.Format(Message, ReplacementValues)
            End If
            Return ShowMessage(Message)
        End Function

        Private Shared Function ToIcon(ByVal MessageIcon As MessagingIcon) As Icon
            ' Every icon other than Warning shows the question icon.
            If MessageIcon = MessagingIcon.Warning Then
                Return SystemIcons.Warning
            End If
            Return SystemIcons.Question
        End Function

        Private Shared Function ToSound(ByVal MessageSound As MessagingSounds) As Media.SystemSound
            ' Every sound other than Warning plays the question sound.
            If MessageSound = MessagingSounds.Warning Then
                Return Media.SystemSounds.Exclamation
            End If
            Return Media.SystemSounds.Question
        End Function
    End Class
End Namespace
