Imports System.Threading
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Messaging
Imports VelmeNex.StrataFrame.Security
Imports VelmeNex.StrataFrame.UI
Imports VelmeNex.StrataFrame.Win32

Public Class SecurityTests

    <Fact>
    Public Sub UserIsRefusedWhatItIsNotGrantedAndDefaultUserGetsEverything()
        ' A CheckSecurityEventArgs made from nothing but a key is expected to report Grant before
        ' anything changes its PermissionInfo.
        Assert.Equal(PermissionAction.Grant, New CheckSecurityEventArgs("Orders.Delete").PermissionInfo.Action)

        ' Clerk holds exactly one permission entry, stored with the Allow action, and no other
        ' keys.
        Dim Clerk As New SecurityUser With {.Permissions = New Dictionary(Of String, PermissionInfo) From {
            {"Orders.View", New PermissionInfo With {.Action = PermissionAction.Allow}}}}
        ' The entry is stored as Allow but is expected to be read back as Grant, so GetPermission
        ' reports its own action rather than the stored one.
        Assert.Equal(PermissionAction.Grant, Clerk.GetPermission("Orders.View").Action)
        ' A key missing from Permissions is refused. The result pairs DeniedFull with a Message
        ' deny action rather than coming back empty.
        Dim Refused As PermissionInfo = Clerk.GetPermission("Orders.Delete")
        Assert.Equal(PermissionAction.DeniedFull, Refused.Action)
        Assert.Equal(DeniedActions.Message, Refused.DenyAction)
        ' No key (a form or business object with no security key set) secures nothing.
        Assert.Equal(PermissionAction.Grant, Clerk.GetPermission(Nothing).Action)
    End Sub

End Class

''' <summary>
''' Windows Forms under Mono is not safe to start from several threads at once, so the tests that
''' make forms share one collection and run one after another.
''' </summary>
<Collection("Windows Forms")>
Public Class LocalizationTests

    ''' <summary>
    ''' Adds nothing to Form except the ILocalizable marker, so the test has a form that implements
    ''' it to hand to SetLocalizationOnControl.
    ''' </summary>
    Private Class LocalizedForm
        Inherits Form
        Implements ILocalizable
    End Class

    <Fact>
    Public Sub KeyGivesItsStoredTextAndUnknownOrEmptyKeyTheDefault()
        ' Localization.Texts is shared by every test, so the key gets a test-specific name and the
        ' Finally removes it even when an assertion fails.
        Localization.Texts("LocalizationTests_Title") = "Kundenliste"
        Try
            Assert.Equal("Kundenliste", Localization.RetrieveTextValue("LocalizationTests_Title", "Customers"))
            ' An unknown key, an empty key and Nothing all fall back to the default text given as
            ' the second argument.
            Assert.Equal("Customers", Localization.RetrieveTextValue("LocalizationTests_Unknown", "Customers"))
            Assert.Equal("Customers", Localization.RetrieveTextValue("", "Customers"))
            Assert.Equal("Customers", Localization.RetrieveTextValue(Nothing, "Customers"))
            ' With no default given, an unknown key comes back as the key itself.
            Assert.Equal("LocalizationTests_Unknown", Localization.RetrieveTextValue("LocalizationTests_Unknown"))

            ' The form's Text holds a key rather than a caption. After SetLocalizationOnControl it
            ' should read the stored text, while the label's "Name", which no entry set here
            ' matches, stays as it was.
            Using Target As New LocalizedForm With {.Text = "LocalizationTests_Title"}
                Dim Caption As New Label With {.Text = "Name"}
                Target.Controls.Add(Caption)
                Localization.SetLocalizationOnControl(Target)
                Assert.Equal("Kundenliste", Target.Text)
                Assert.Equal("Name", Caption.Text)
            End Using
        Finally
            Localization.Texts.Remove("LocalizationTests_Title")
        End Try
    End Sub

End Class

''' <summary>
''' Sharing the Windows Forms collection makes these box tests run one after another with the
''' localization test.
''' </summary>
<Collection("Windows Forms")>
Public Class MessageBoxTests

    ''' <summary>
    ''' Shows a box on its own STA thread and answers it as a user does: a timer finds the open box
    ''' and presses the button with the caption given, or closes the box when the caption is Nothing.
    ''' Returns the answer; Shown receives the box's title and texts.
    ''' </summary>
    Private Shared Function Answer(ByVal ShowBox As Func(Of MessageFunctionType), ByVal Press As String,
                                   Optional ByRef Shown As String = Nothing) As MessageFunctionType
        ' Result and Seen are locals because a ByRef parameter such as Shown cannot be used inside
        ' a lambda in Visual Basic. They are copied out only after the thread finishes.
        Dim Result As MessageFunctionType
        Dim Seen As String = Nothing
        RunOnStaThread(
            Sub()
                ' A Windows Forms timer ticks only while the thread that made it pumps messages,
                ' as a box shown modally does, so it fires while ShowBox is still waiting.
                Dim Clicker As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler Clicker.Tick,
                    Sub()
                        Dim Box As MessageForm = Application.OpenForms.OfType(Of MessageForm)().FirstOrDefault()
                        ' Ticks that come before the box is open or visible just return, so the
                        ' timer keeps polling every 50 ms.
                        If Box Is Nothing OrElse Not Box.Visible Then Return
                        Dim All As List(Of Control) = Descendants(Box)
                        ' Seen is the title followed by each label's text, all joined by "|". An
                        ' untitled box saying "Saved." gives "|Saved.".
                        Seen = Box.Text & "|" & String.Join("|", All.OfType(Of Label)().Select(Function(l) l.Text))
                        If Press Is Nothing Then
                            Box.Close()
                        Else
                            ' Single throws unless exactly one button carries the caption, which
                            ' makes a wrong caption fail the test.
                            All.OfType(Of Button)().Single(Function(b) b.Text = Press).PerformClick()
                        End If
                    End Sub
                Clicker.Start()
                Try
                    Result = ShowBox()
                Finally
                    ' Disposing in Finally stops the ticks even when ShowBox throws.
                    Clicker.Dispose()
                End Try
            End Sub, TimeSpan.FromSeconds(30), "The message box was not answered.")
        Shown = Seen
        Return Result
    End Function

    ''' <summary>
    ''' Walks the tree depth first, putting each child before its own descendants. The parent itself
    ''' is left out.
    ''' </summary>
    Friend Shared Function Descendants(ByVal Parent As Control) As List(Of Control)
        Dim All As New List(Of Control)
        For Each Child As Control In Parent.Controls
            All.Add(Child)
            All.AddRange(Descendants(Child))
        Next
        Return All
    End Function

    <Fact>
    Public Sub OkBoxesAnswerButton1WhetherPressedOrClosed()
        Dim Shown As String = Nothing
        Assert.Equal(MessageFunctionType.Button1, Answer(Function() MessageForm.ShowMessage("Saved."), "OK", Shown))
        Assert.Equal("|Saved.", Shown)
        Assert.Equal(MessageFunctionType.Button1, Answer(Function() MessageForm.ShowMessage("Saved."), Nothing))

        Dim Item As New MessageItem With {.Title = "Error Saving", .Text = "Disk full", .MessageIcon = MessagingIcon.Warning,
            .MessageFunctionality = MessageFunction.Ok, .MessageWidth = MessageWidthSize.Wide,
            .MessageHeight = MessageHeightSize.Tall, .MessageSound = MessagingSounds.Warning}
        Assert.Equal(MessageFunctionType.Button1, Answer(Function() MessageForm.ShowMessage(Item), "OK", Shown))
        Assert.Equal("Error Saving|Disk full", Shown)

        ' ErrorBox's result is not used here; the lambda returns Button1 itself, and only the
        ' shown texts are checked.
        Answer(Function()
                   InfoBox.ErrorBox("Broken Rules Exist", "There are 2 broken rules.", Nothing)
                   Return MessageFunctionType.Button1
               End Function, "OK", Shown)
        Assert.Equal("Broken Rules Exist|There are 2 broken rules.", Shown)
    End Sub

    <Theory>
    <InlineData(MessageFunction.NoYes, "Yes", MessageFunctionType.Button2)>
    <InlineData(MessageFunction.NoYes, "No", MessageFunctionType.Button3)>
    <InlineData(MessageFunction.NoYes, Nothing, MessageFunctionType.Button3)>
    <InlineData(MessageFunction.NoYesCancel, "Yes", MessageFunctionType.Button2)>
    <InlineData(MessageFunction.NoYesCancel, "No", MessageFunctionType.Button3)>
    <InlineData(MessageFunction.NoYesCancel, "Cancel", MessageFunctionType.Button4)>
    <InlineData(MessageFunction.NoYesCancel, Nothing, MessageFunctionType.Button4)>
    Public Sub QuestionBoxAnswersThePressedButtonOrNoOrCancelWhenClosed(ByVal Functionality As MessageFunction, ByVal Press As String,
                                                                      ByVal Expected As MessageFunctionType)
        ' Yes always maps to Button2. Closing the box counts as No (Button3) for NoYes and as
        ' Cancel (Button4) for NoYesCancel.
        Assert.Equal(Expected, Answer(Function() MessageForm.ShowMessage("Save Changes?", "Do you want to save changes?", "",
                                                                         Functionality, MessagingIcon.Question, MessagingSounds.Question, 0), Press))
    End Sub

    <Fact>
    Public Sub MessageByKeyShowsTheKeysTextWithTheValuesFilledIn()
        Dim Shown As String = Nothing
        Assert.Equal(MessageFunctionType.Button1,
                     Answer(Function() MessageForm.ShowMessageByKey("BaseForm_RegistryAccessDenied", "Software\Shop"), "OK", Shown))
        ' Only the part with the filled-in value is checked, not the key's whole message.
        Assert.Contains("'Software\Shop' was denied", Shown)
    End Sub

End Class

Public Class LayoutStoreTests

    <Fact>
    Public Sub WrittenValueIsReadBackAndMissingOrUnreadableOneGivesTheDefault()
        ' A fresh GUID subkey under the current user keeps runs from seeing each other's values.
        Dim Path As String = "Software\VelmeNexStrataFrameTests\" & Guid.NewGuid().ToString("N")
        Dim Store As New RegistryRepository With {.RegistryKey = Path}
        Try
            Assert.Equal(480, Store.ReadInt32("SF_FormHeight", 480))
            Store.WriteValue("SF_FormHeight", 321)
            Assert.Equal(321, Store.ReadInt32("SF_FormHeight", 480))
            Assert.Equal(640, Store.ReadInt32("SF_FormWidth", 640))
            ' A repository with no RegistryKey set still returns the default instead of failing.
            Assert.Equal(5, New RegistryRepository().ReadInt32("SF_FormHeight", 5))

            ' A string is written straight into the registry, and ReadInt32 is expected to give
            ' the default when the value is not an integer.
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\" & Path, "SF_FormX", "left")
            Assert.Equal(10, Store.ReadInt32("SF_FormX", 10))
        Finally
            ' Passing False means no exception is raised if the subkey was never created.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Path, False)
        End Try
    End Sub

End Class
