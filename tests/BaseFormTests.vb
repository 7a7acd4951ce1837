Imports System.Threading
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.Messaging
Imports VelmeNex.StrataFrame.Security
Imports VelmeNex.StrataFrame.UI
Imports VelmeNex.StrataFrame.UI.Windows.Forms

''' <summary>
''' A form derived from BaseForm with CustomersBO and OrdersBO on the stand-in, used as a user uses
''' it; the boxes it shows are answered by pressing their buttons.
''' </summary>
<Collection("Windows Forms")>
Public Class BaseFormTests

    ''' <summary>
    ''' A form as an application writes it: its designer code registers both business objects
    ''' through ParentContainer, and they load their rows in ParentFormLoading (the orders first).
    ''' </summary>
    Private Class CustomerForm
        Inherits BaseForm

        ''' <summary>
        ''' Registered first in the constructor, so the tests expect Customers to come first in
        ''' BusinessObjects and to be the form's PrimaryBusinessObject.
        ''' </summary>
        Friend WithEvents Customers As New CustomersBO()
        ''' <summary>
        ''' InitializationPriority -1 is what the first test relies on to have the orders'
        ''' ParentFormLoading run before the customers', although Orders registers second.
        ''' </summary>
        Friend WithEvents Orders As New OrdersBO() With {.InitializationPriority = -1}
        Friend ReadOnly NameBox As New TextBox()
        ''' <summary>
        ''' Records the order in which the loading handlers and the Load event run; the first test
        ''' compares it, and the security test expects it to stay empty when viewing is denied.
        ''' </summary>
        Friend ReadOnly Log As New List(Of String)

        Public Sub New(ByVal ChildForm As Boolean)
            IsChildForm = ChildForm
            Controls.Add(NameBox)
            ' Assigning ParentContainer registers the object with the form through
            ' IContainerControl, as designer code would; without these lines the form would have
            ' no business objects to load, save or navigate.
            Customers.ParentContainer = Me
            Orders.ParentContainer = Me
        End Sub

        Private Sub Customers_ParentFormLoading() Handles Customers.ParentFormLoading
            Log.Add("Customers loading")
            ' Loads the three customers with keys 1 to 3; the tests build on this count: Add makes
            ' it 4, the new row is saved with key 4, and a delete brings it to 2.
            Customers.FillByPrimaryKey(1, 2, 3)
        End Sub

        Private Sub Orders_ParentFormLoading() Handles Orders.ParentFormLoading
            Log.Add("Orders loading")
            ' Fills orders by the same three keys; the edit test expects this count to stay 3 when
            ' Add reaches the customers only.
            Orders.FillByPrimaryKey(1, 2, 3)
        End Sub

        Private Sub CustomerForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            ' Expected last in the first test, after both loading handlers, so the business
            ' objects are initialized before the form's own Load handlers run.
            Log.Add("Load")
        End Sub
    End Class

    ''' <summary>
    ''' Holds each form Open makes, so Run can dispose them on the UI thread when the body ends,
    ''' whether shown or closed; xUnit builds a new instance per test, so the list starts empty each
    ''' time.
    ''' </summary>
    Private ReadOnly Forms As New List(Of CustomerForm)

    Public Sub New()
        ' Runs before each test, since each gets its own instance, so every test starts by
        ' building the tables again.
        Fixtures.CreateTables()
    End Sub

    ''' <summary>
    ''' Makes a form, lets Setup set it up as its designer would, and shows it.
    ''' </summary>
    Private Function Open(Optional ByVal Setup As Action(Of CustomerForm) = Nothing, Optional ByVal ChildForm As Boolean = False) As CustomerForm
        Dim Form As New CustomerForm(ChildForm)
        ' Added before Setup runs, so the form is disposed at the end of Run even if Setup or Show
        ' throws.
        Forms.Add(Form)
        ' The tests use Setup for what must already be in place when the form shows and loads: the
        ' view security key and its handlers, and the registry key from which size and location
        ' are restored.
        If Setup IsNot Nothing Then Setup(Form)
        Form.Show()
        Return Form
    End Function

    ''' <summary>
    ''' The program's UI thread: one STA thread with a message loop that all the forms live on, as a
    ''' program's do; a control made on it takes the work.
    ''' </summary>
    Private Shared ReadOnly UiThread As New Lazy(Of Control)(
        Function()
            ' Ready holds the caller back until the worker has created Host's handle; BeginInvoke
            ' on a control without a handle throws, so returning earlier would break the first
            ' Run.
            Dim Ready As New ManualResetEventSlim()
            Dim Host As Control = Nothing
            Dim Worker As New Thread(Sub()
                                         ' Made on the worker, so its handle belongs to that
                                         ' thread and BeginInvoke on it runs the work there.
                                         Host = New Control()
                                         Host.CreateControl()
                                         Ready.Set()
                                         ' With no form, Application.Run pumps messages on this
                                         ' thread until the process ends; the forms, the message
                                         ' boxes and the timer in Run all depend on this loop.
                                         Application.Run()
                                     End Sub)
            ' Windows Forms needs a single-threaded apartment for its UI thread.
            Worker.SetApartmentState(ApartmentState.STA)
            ' A background thread, so this never-ending loop does not keep the test process alive.
            Worker.IsBackground = True
            Worker.Start()
            Ready.Wait()
            ' Lazy runs this factory once, on the first Run, so later runs post to the same
            ' thread.
            Return Host
        End Function)

    ''' <summary>
    ''' Runs Body on the UI thread. A timer answers the boxes shown meanwhile by pressing the buttons
    ''' named in Answers, in turn (a box with no answer left is closed). Returns each box's title and
    ''' texts. The forms opened are disposed at the end.
    ''' </summary>
    Private Function Run(ByVal Body As Action, ByVal ParamArray Answers() As String) As List(Of String)
        ' Filled on the UI thread and read by the caller only after Done is set, so the caller
        ' sees the complete list.
        Dim Shown As New List(Of String)
        ' Answers go out in the order the boxes appear: with "Cancel", "No", "Yes" the first box
        ' gets Cancel, the second No, the third Yes, and any later box is closed unanswered.
        Dim Pending As New Queue(Of String)(Answers)
        Dim Failure As Exception = Nothing
        Dim Done As New ManualResetEventSlim()
        ' BeginInvoke only queues the work; the calling thread waits on Done below and never
        ' touches the forms itself.
        UiThread.Value.BeginInvoke(New MethodInvoker(
            Sub()
                ' The box last acted on; ticks come every 50 ms and a pressed box can still be
                ' visible at the next one, and without this check it would be recorded and
                ' answered twice.
                Dim Answered As Form = Nothing
                ' A Windows Forms timer ticks on the UI thread only while that thread pumps
                ' messages; while Body waits on a box, the box's message loop lets the tick fire
                ' and press its button.
                Dim Clicker As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler Clicker.Tick,
                    Sub()
                        Dim Box As MessageForm = Application.OpenForms.OfType(Of MessageForm)().FirstOrDefault(Function(f) f.Visible)
                        If Box Is Nothing OrElse Box Is Answered Then Return
                        Answered = Box
                        Dim All As List(Of Control) = MessageBoxTests.Descendants(Box)
                        ' Each entry is the box's title, then its label texts, joined by "|"; a
                        ' box with an empty title starts with "|", as the security test expects.
                        Shown.Add(Box.Text & "|" & String.Join("|", All.OfType(Of Label)().Select(Function(l) l.Text)))
                        If Pending.Count = 0 Then
                            Box.Close()
                        Else
                            Dim Press As String = Pending.Dequeue()
                            ' Single demands exactly one button with that text, so a wrong answer
                            ' throws rather than pressing another button.
                            All.OfType(Of Button)().Single(Function(b) b.Text = Press).PerformClick()
                        End If
                    End Sub
                Clicker.Start()
                Try
                    ' Exceptions from Body, failed assertions included, are kept in Failure and
                    ' rethrown on the test thread, where xUnit reports them.
                    Body()
                Catch ex As Exception
                    Failure = ex
                Finally
                    ' Disposing the timer stops further ticks; the forms are disposed here, on the
                    ' thread that made their handles.
                    Clicker.Dispose()
                    Forms.ForEach(Sub(f) f.Dispose())
                    Done.Set()
                End Try
            End Sub))
        ' Bounds the wait at 60 seconds, so an unanswered box or a form that never returns fails
        ' the test instead of hanging it.
        Assert.True(Done.Wait(TimeSpan.FromSeconds(60)), "The form's work did not end.")
        ' Wrapped, so the inner exception keeps the assertion's own message and stack.
        If Failure IsNot Nothing Then Throw New Exception("The form's work failed.", Failure)
        Return Shown
    End Function

    Private Shared Function CustomerName(ByVal Key As Integer) As String
        ' Reads straight from the table rather than through the business objects, so the tests
        ' check what a save actually wrote.
        Return CStr(StandIn.Run("SELECT cust_Name FROM Customers WHERE cust_pk = " & Key))
    End Function

    <Fact>
    Public Sub RegistersItsBusinessObjectsAndLoadsThemByPriorityBeforeTheLoadHandlers()
        Run(Sub()
                Dim Form As CustomerForm = Open()
                ' Registration order, Customers then Orders, while the log below shows Orders
                ' loading first: priority changes the load order, not the order of
                ' BusinessObjects.
                Assert.Equal(New BusinessLayer() {Form.Customers, Form.Orders}, Form.BusinessObjects.Cast(Of BusinessLayer)().ToArray())
                Assert.Same(Form.Customers, Form.PrimaryBusinessObject)
                Assert.Equal(New String() {"Orders loading", "Customers loading", "Load"}, Form.Log.ToArray())
                ' "Ann" on the current row shows the ParentFormLoading handlers filled the object.
                Assert.Equal("Ann", Form.Customers.cust_Name)
            End Sub)
    End Sub

    <Fact>
    Public Sub AddEditSaveAndUndoActOnTheObjectsTheIncludeTypesSelect()
        Run(Sub()
                ' FocusControlOnAdd set in Setup; the test then expects Add to move the focus to
                ' NameBox.
                Dim Form As CustomerForm = Open(Sub(f) f.FocusControlOnAdd = f.NameBox)
                Dim Events As New List(Of String)
                Dim States As New List(Of BusinessEditingState)
                AddHandler Form.FormEditingStateChanged, Sub(e) States.Add(e.EditingState)
                AddHandler Form.BeforeSave, Sub(e) Events.Add("BeforeSave")
                AddHandler Form.AfterSave, Sub(e) Events.Add("AfterSave")
                AddHandler Form.BeforeUndo, Sub(e) Events.Add("BeforeUndo")
                AddHandler Form.AfterUndo, Sub(e) Events.Add("AfterUndo")

                ' By default Add, Edit and Undo take the primary object only; Save takes all.
                Form.Add()
                ' Customers goes from 3 to 4 rows while Orders keeps its 3, so Add reached the
                ' primary object only.
                Assert.Equal(BusinessEditingState.Add, Form.EditingState)
                Assert.Equal(4, Form.Customers.Count)
                Assert.Equal(3, Form.Orders.Count)
                Assert.True(Form.NameBox.Focused)
                Form.Customers.cust_Name = "Dan"
                ' The new customer is written with key 4, after the three existing ones.
                Assert.Equal(SaveUndoResult.Saved, Form.Save())
                Assert.Equal("Dan", CustomerName(4))
                Assert.Equal(BusinessEditingState.NoBusinessObject, Form.EditingState)

                ' NotAll takes the objects whose IncludeInForm flag is set.
                Form.IncludeInFormEditType = IncludeInFormTypeOptions.NotAll
                ' Under NotAll only Orders has its flag set, so Edit reaches Orders alone, yet the
                ' form's own state still becomes Edit.
                Form.Orders.IncludeInFormEdit = True
                Form.Edit()
                Assert.Equal(BusinessEditingState.Edit, Form.Orders.EditingState)
                Assert.Equal(BusinessEditingState.NoBusinessObject, Form.Customers.EditingState)
                Assert.Equal(BusinessEditingState.Edit, Form.EditingState)
                Form.Orders.ord_Item = "Mug"
                ' Undo is switched to All so it reaches the edited Orders, and "Mug" goes back to
                ' the loaded "Pen".
                Form.IncludeInFormUndoType = IncludeInFormTypeOptions.All
                Assert.Equal(SaveUndoResult.Saved, Form.Undo())
                Assert.Equal("Pen", Form.Orders.ord_Item)
                Assert.Equal(BusinessEditingState.NoBusinessObject, Form.EditingState)

                ' Only the save and the undo raise these events; Add and Edit add nothing to the
                ' list.
                Assert.Equal(New String() {"BeforeSave", "AfterSave", "BeforeUndo", "AfterUndo"}, Events.ToArray())
                Assert.Contains(BusinessEditingState.Add, States)
                Assert.Contains(BusinessEditingState.Edit, States)
                ' Only membership and the last entry are checked, not how many state changes were
                ' raised.
                Assert.Equal(BusinessEditingState.NoBusinessObject, States.Last())
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveSavesWhatAnObjectDependsUponFirstWhateverTheRegistrationOrder()
        Run(Sub()
                ' A plain BaseForm, never shown and not in Forms, so Using disposes it; the
                ' business objects join it only through ParentContainer.
                Using Form As New BaseForm()
                    ' Orders registers before Customers; the test expects Save to write the
                    ' customer first anyway, following the foreign key registered below.
                    Dim Orders As New OrdersBO With {.ParentContainer = Form}
                    Dim Customers As New CustomersBO With {.ParentContainer = Form}
                    Customers.RegisterForeignKey(Orders, "ord_cust_pk")
                    Customers.Add(False)
                    Customers.cust_Name = "Dan"
                    Orders.Add(False)
                    ' This is the customer's key before saving; the table ends up with 4, so the
                    ' save must carry the server's new key into ord_cust_pk through the registered
                    ' foreign key.
                    Orders.ord_cust_pk = Customers.cust_pk
                    Orders.ord_Item = "Mug"

                    Assert.Equal(SaveUndoResult.Saved, Form.Save())
                    Assert.Equal("4", Convert.ToString(StandIn.Run("SELECT ord_cust_pk FROM Orders WHERE ord_Item = 'Mug'")))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub NavigatesTheObjectsTheNavigateTypeSelectsAndReportsWhereItIs()
        Run(Sub()
                Dim Form As CustomerForm = Open()
                Dim Reported As New List(Of NavigatedEventArgs)
                ' Collects every FormNavigated report, the primary object's relayed event as well
                ' as the form's own.
                AddHandler Form.FormNavigated, Sub(e) Reported.Add(e)

                ' The primary object's own event is relayed, then the form's.
                Form.NavigateLast()
                Assert.Equal(2, Reported.Count)
                Assert.All(Reported, Sub(e) Assert.Equal(BusinessNavigatedPosition.Last, e.NavigatedPosition))
                ' By default only the primary object moves; Orders stays on its first row.
                Assert.Equal(0, Form.Orders.CurrentRowIndex)
                ' From the last of three rows, one step back lands in the middle, reported as
                ' Neither.
                Form.NavigatePrior()
                Assert.Equal(BusinessNavigatedPosition.Neither, Reported.Last().NavigatedPosition)
                Form.NavigateToPrimaryKey(1)
                Assert.Equal(BusinessNavigatedPosition.First, Reported.Last().NavigatedPosition)
                Form.NavigateAbsolute(2)
                Assert.Equal("Cid", Form.Customers.cust_Name)

                Form.IncludeInFormNavigateType = IncludeInFormTypeOptions.All
                ' With All, NavigateFirst then NavigateNext move both objects to row index 1, and
                ' the last report carries that index.
                Form.NavigateFirst()
                Form.NavigateNext()
                Assert.Equal(1, Form.Customers.CurrentRowIndex)
                Assert.Equal(1, Form.Orders.CurrentRowIndex)
                Assert.Equal(1, Reported.Last().CurrentRowIndex)
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingWithUnsavedChangesAsksToSaveAndCancelStaysNoClosesYesSaves()
        ' The three answers go to the first three boxes; the unchanged form shows none, nor does
        ' the last form, whose AutoShowSaveChangesMessage is False.
        Dim Shown As List(Of String) = Run(
            Sub()
                Dim Form As CustomerForm = Open()
                Form.Edit()
                Form.Customers.cust_Name = "Anna"
                ' Answered Cancel, so the close is cancelled and the form stays visible with its
                ' edit.
                Form.Close()
                Assert.True(Form.Visible)
                ' Second box on the same form, answered No: the form closes without saving, so the
                ' table still holds "Ann".
                Form.Close()
                Assert.True(Form.IsDisposed)
                Assert.Equal("Ann", CustomerName(1))

                Form = Open()
                Form.Edit()
                Form.Customers.cust_Name = "Anna"
                ' Answered Yes: the form saves before closing, so "Anna" reaches the table.
                Form.Close()
                Assert.True(Form.IsDisposed)
                Assert.Equal("Anna", CustomerName(1))

                ' Nothing changed: no question.
                Form = Open()
                Form.Close()
                Assert.True(Form.IsDisposed)

                ' A failure while closing keeps the form open and reaches the program's handler.
                Form = Open(Sub(f)
                                ' With the automatic question off, the UnsavedChangesExist handler
                                ' is raised instead, and here it throws.
                                f.AutoShowSaveChangesMessage = False
                                AddHandler f.UnsavedChangesExist, Sub(e) Throw New InvalidOperationException("No answer")
                            End Sub)
                Form.Edit()
                Form.Customers.cust_Name = "Anne"
                Dim Failure As Exception = Nothing
                Dim Handler As New ThreadExceptionEventHandler(Sub(s, e) Failure = e.Exception)
                ' Attached just around this Close and removed right after, so it does not stay on
                ' the shared UI thread.
                AddHandler Application.ThreadException, Handler
                Form.Close()
                RemoveHandler Application.ThreadException, Handler
                Assert.True(Form.Visible)
                ' The form is still open and the exception reached Application.ThreadException
                ' instead of coming out of Close.
                Assert.Equal("No answer", Failure?.Message)
            End Sub, "Cancel", "No", "Yes")
        Assert.Equal(3, Shown.Count)
        Assert.All(Shown, Sub(s) Assert.Equal("Save Changes?|Do you want to save changes?", s))
    End Sub

    <Fact>
    Public Sub SavingABrokenRuleShowsTheAlertAndKeepsTheFormOpenAndAFailedSaveShowsItsError()
        ' Shown(0) is the save question, answered Yes; Shown(1) the alert from that save; Shown(2)
        ' the alert from the direct Save; Shown(3) the save error.
        Dim Shown As List(Of String) = Run(
            Sub()
                Dim Form As CustomerForm = Open()
                Form.Customers.RequiredFields.Add(New RequiredField With {.FieldName = "cust_Name", .FieldType = SqlDbType.Text})
                Form.Edit()
                ' A single space counts as missing for the required-field rule, so the rule
                ' breaks.
                Form.Customers.cust_Name = " "
                ' The question is answered Yes, the save meets the broken rule, the alert is
                ' answered OK, and the form stays open.
                Form.Close()
                Assert.True(Form.Visible)
                ' Saving directly gives BrokenRules and the same alert again, so Shown(2) equals
                ' Shown(1); nothing reaches the table.
                Assert.Equal(SaveUndoResult.BrokenRules, Form.Save())
                Assert.Equal("Ann", CustomerName(1))

                ' The database refuses a customer without a name.
                Form.Undo()
                Form.Customers.RequiredFields.Clear()
                Form.Add()
                Form.Customers.CurrentRow("cust_Name") = DBNull.Value
                ' ErrorSaving is expected to carry NotComplete, the result Save returns; the error
                ' box takes the last OK.
                AddHandler Form.ErrorSaving, Sub(e) Assert.Equal(SaveUndoResult.NotComplete, e.SaveUndoResult)
                Assert.Equal(SaveUndoResult.NotComplete, Form.Save())
            End Sub, "Yes", "OK", "OK", "OK")
        Assert.Equal(4, Shown.Count)
        Assert.Equal("Broken Rules Exist|There are 1 broken rules that need to be corrected.", Shown(1))
        Assert.Equal(Shown(1), Shown(2))
        Assert.StartsWith("Error Saving|An error occurred while trying to save the data back to the server.", Shown(3))
        ' The error text names the business object whose save failed.
        Assert.Contains("CustomersBO:", Shown(3))
    End Sub

    <Fact>
    Public Sub AFailedSaveShowsTheDatabasesMessageOnce()
        ' Runs after the constructor has made the tables, so the index stands on this test's
        ' Customers table and a second "Ann" breaks it.
        StandIn.Run("CREATE UNIQUE INDEX cust_Name_Unique ON Customers (cust_Name)")
        Dim Cause As String = Nothing
        Dim Shown As List(Of String) = Run(
            Sub()
                Dim Form As CustomerForm = Open()
                Form.Add()
                Form.Customers.cust_Name = "Ann"
                ' Keeps the innermost exception's message for the customers object, to compare it
                ' with the box text.
                AddHandler Form.ErrorSaving, Sub(e) Cause = e.ResultsByBusinessObject(Form.Customers).SaveUndoException.GetBaseException().Message
                Assert.Equal(SaveUndoResult.NotComplete, Form.Save())
            End Sub, "OK")
        ' Escape makes the message match literally; exactly one match shows the database's message
        ' is in the box, and not twice.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(Shown.Single(), Text.RegularExpressions.Regex.Escape(Cause)).Count)
    End Sub

    <Fact>
    Public Sub DeleteAsksFirstWithTheLocalizedTitleAndNoKeepsTheRowYesDeletesIt()
        ' Set before Run and removed in Finally, so only this test sees the localized title.
        Localization.Texts("BaseFormTests_DeleteTitle") = "Kunde löschen?"
        Try
            Dim Shown As List(Of String) = Run(
                Sub()
                    Dim Form As CustomerForm = Open(Sub(f) f.AutoDeleteTitleKey = "BaseFormTests_DeleteTitle")
                    Dim Deleted As New List(Of BusinessLayer)
                    AddHandler Form.AfterDelete, Sub(e) Deleted.Add(e.BusinessObject)
                    ' First box answered No: the row stays and the count is still 3.
                    Form.Delete()
                    Assert.Equal(3, Form.Customers.Count)
                    ' Second box answered Yes: the primary object drops to 2 rows, and AfterDelete
                    ' names Customers only.
                    Form.Delete()
                    Assert.Equal(2, Form.Customers.Count)
                    Assert.Equal(New BusinessLayer() {Form.Customers}, Deleted.ToArray())
                    ' The deletion is local until Save, which leaves two rows in the table.
                    Assert.Equal(SaveUndoResult.Saved, Form.Save())
                    Assert.Equal(2L, CLng(StandIn.Run("SELECT COUNT(*) FROM Customers")))
                End Sub, "No", "Yes")
            Assert.Equal(2, Shown.Count)
            Assert.All(Shown, Sub(s) Assert.Equal("Kunde löschen?|Are you sure you wish to delete the current record?", s))
        Finally
            Localization.Texts.Remove("BaseFormTests_DeleteTitle")
        End Try
    End Sub

    <Fact>
    Public Sub ViewDeniedToTheUserKeepsTheFormHiddenUnlessCheckSecurityGrantsIt()
        ' The current user is shared state, so the previous one is put back in Finally.
        Dim Before As SecurityUser = SecurityBasics.CurrentUser
        ' A user with an empty permission dictionary, so the view key is not granted unless
        ' CheckSecurity supplies it.
        SecurityBasics.CurrentUser = New SecurityUser With {.Permissions = New Dictionary(Of String, PermissionInfo)}
        Try
            Dim Shown As List(Of String) = Run(
                Sub()
                    Dim DeniedKey As String = Nothing
                    Dim Form As CustomerForm = Open(Sub(f)
                                                        f.ViewSecurityKey = "Customers.View"
                                                        AddHandler f.SecurityDenied, Sub(s, e) DeniedKey = e.PermissionKey
                                                    End Sub)
                    ' Denied view: the form stays hidden, and neither loading handler nor Load
                    ' ran.
                    Assert.False(Form.Visible)
                    Assert.Empty(Form.Log)
                    Assert.Equal("Customers.View", DeniedKey)

                    Form = Open(Sub(f)
                                    f.ViewSecurityKey = "Customers.View"
                                    ' The handler's permission grants the view the user itself
                                    ' lacks.
                                    AddHandler f.CheckSecurity, Sub(s, e) e.PermissionInfo = New PermissionInfo With {.Action = PermissionAction.Grant}
                                End Sub)
                    Assert.True(Form.Visible)

                    ' Denied to fail silently: no box.
                    Form = Open(Sub(f)
                                    f.ViewSecurityKey = "Customers.View"
                                    ' Deny with FailSilently keeps the form hidden and, unlike the
                                    ' first form, shows no box.
                                    AddHandler f.CheckSecurity, Sub(s, e) e.PermissionInfo = New PermissionInfo With {.Action = PermissionAction.Deny, .DenyAction = DeniedActions.FailSilently}
                                End Sub)
                    Assert.False(Form.Visible)
                End Sub, "OK")
            ' Exactly one box, from the first form, with an empty title and the default blocked
            ' message.
            Assert.Equal(New String() {"|" & SecurityBasics.DefaultBlockedMsg}, Shown.ToArray())
        Finally
            SecurityBasics.CurrentUser = Before
        End Try
    End Sub

    <Fact>
    Public Sub ReopensWithTheSizeAndLocationItWasClosedWith()
        ' A fresh key per run, so nothing from earlier runs is read back; Finally deletes it, and
        ' False raises no error when it is missing.
        Dim Key As String = "Software\VelmeNexStrataFrameTests\" & Guid.NewGuid().ToString("N")
        Try
            Run(Sub()
                    Dim Form As CustomerForm = Open(Sub(f) f.RegistryRepositoryKey = Key)
                    Form.Location = New Point(40, 50)
                    Form.Size = New Size(500, 320)
                    ' Closing stores size and location under the key; the second form reads them
                    ' back as it opens.
                    Form.Close()

                    Form = Open(Sub(f) f.RegistryRepositoryKey = Key)
                    Assert.Equal(New Point(40, 50), Form.Location)
                    Assert.Equal(New Size(500, 320), Form.Size)
                End Sub)
            ' Read after Run, once closing has written it; Registry.GetValue returns Nothing when
            ' the key or value is missing, which fails this comparison.
            Assert.Equal(0, Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\" & Key, "SF_FormState", Nothing))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Key, False)
        End Try
    End Sub

    <Fact>
    Public Sub CentredFormMadeBiggerReopensWhereItWasClosed()
        Dim Key As String = "Software\VelmeNexStrataFrameTests\" & Guid.NewGuid().ToString("N")
        Try
            Run(Sub()
                    Dim Setup As Action(Of CustomerForm) = Sub(f)
                                                               f.RegistryRepositoryKey = Key
                                                               f.StartPosition = FormStartPosition.CenterScreen
                                                           End Sub
                    Dim Form As CustomerForm = Open(Setup)
                    ' Taken after Show, so this is the centred position for the original size.
                    Dim Closed As Point = Form.Location
                    ' Only the size changes; a form centred again for 700 x 600 would sit
                    ' elsewhere, so the test expects the stored location to win over CenterScreen.
                    Form.Size = New Size(700, 600)
                    Form.Close()

                    Form = Open(Setup)
                    Assert.Equal(Closed, Form.Location)
                End Sub)
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Key, False)
        End Try
    End Sub

    <Fact>
    Public Sub ChildFormRelaysCollisionsRefreshesShowsKeyedMessagesAndThePrimaryObjectsAlert()
        Dim Shown As List(Of String) = Run(
            Sub()
                Dim Form As CustomerForm = Open(ChildForm:=True)
                Dim Positions As New List(Of BusinessNavigatedPosition)
                AddHandler Form.FormNavigated, Sub(e) Positions.Add(e.NavigatedPosition)
                Form.RefreshBusinessObjects()
                ' The refresh is expected to produce two RecordFocusChanged reports.
                Assert.Equal(New BusinessNavigatedPosition() {BusinessNavigatedPosition.RecordFocusChanged, BusinessNavigatedPosition.RecordFocusChanged}, Positions.ToArray())

                ' Another user changed the row meanwhile; the form's handler keeps this user's values.
                Dim Collisions As Integer = 0
                AddHandler Form.ConcurrencyException, Sub(e)
                                                          Collisions += 1
                                                          e.ResaveRecord = True
                                                      End Sub
                ' Changes the row behind the loaded copy, so the save below meets a concurrency
                ' conflict.
                StandIn.Run("UPDATE Customers SET cust_City = 'Bern' WHERE cust_pk = 1")
                Form.Edit()
                Form.Customers.cust_City = "Kiel"
                ' The handler runs once and ResaveRecord keeps this user's values, so "Kiel"
                ' overwrites "Bern".
                Assert.Equal(SaveUndoResult.Saved, Form.Save())
                Assert.Equal(1, Collisions)
                Assert.Equal("Kiel", StandIn.Run("SELECT cust_City FROM Customers WHERE cust_pk = 1"))

                ' The argument is put into the keyed message; the box shows it in quotes.
                Form.ShowMessageByKey("BaseForm_RegistryAccessDenied", "Software\Shop")

                ' On a child form the primary object's own rule check shows the alert.
                Form.Customers.RequiredFields.Add(New RequiredField With {.FieldName = "cust_Name", .FieldType = SqlDbType.Text})
                Form.Undo()
                Form.Edit()
                Form.Customers.cust_Name = ""
                ' False for the empty required name; its alert takes the second OK and becomes
                ' Shown(1).
                Assert.False(Form.Customers.CheckRulesOnRow(True))
            End Sub, "OK", "OK")
        Assert.Equal(2, Shown.Count)
        Assert.Contains("'Software\Shop' was denied", Shown(0))
        Assert.Equal("Broken Rules Exist|There are 1 broken rules that need to be corrected.", Shown(1))
    End Sub

End Class
