Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.Security
Imports VelmeNex.StrataFrame.UI
Imports VelmeNex.StrataFrame.UI.Windows.Forms

''' <summary>
''' Customers as an application completes its business object: rules on the changed rows, field
''' security by permission key, and descriptors for the properties controls bind to.
''' </summary>
Public Class CheckedCustomersBO
    Inherits CustomersBO

    ''' <summary>
    ''' CUSTOM_FIELD is -1, so the real fields number up from 0: cust_pk = 0, cust_Name = 1,
    ''' cust_City = 2. Each member name must match a column name, because the shared constructor
    ''' keys the dictionary by the member's ToString().
    ''' </summary>
    Public Enum Fields
        CUSTOM_FIELD = -1
        cust_pk
        cust_Name
        cust_City
    End Enum

    ''' <summary>
    ''' This dictionary is shared by every instance and filled once by the shared constructor. It
    ''' holds all four enum members, CUSTOM_FIELD included, which is why the capacity is 4.
    ''' </summary>
    Private Shared ReadOnly _FieldEnums As New BusinessLayerFieldEnumDictionary(4)
    ''' <summary>
    ''' This flag is shared, not per instance. Once any instance has built its descriptors,
    ''' AreCustomDescriptorsEvaluated reports True for every instance of the class.
    ''' </summary>
    Private Shared _DescriptorsAdded As Boolean

    ''' <summary>
    ''' The shared constructor runs before the class is first used. It adds each enum member under
    ''' its own name, so "cust_Name" maps to Fields.cust_Name and "CUSTOM_FIELD" maps to -1.
    ''' </summary>
    Shared Sub New()
        For Each Field As Fields In [Enum].GetValues(GetType(Fields))
            _FieldEnums.Add(Field.ToString(), Field)
        Next
    End Sub

    ''' <summary>
    ''' Gets the permission key of each secured field.
    ''' </summary>
    Public ReadOnly Property Keys As New Dictionary(Of String, String)

    ''' <summary>
    ''' This returns the per-instance Keys dictionary itself. Entries added to Keys after
    ''' construction are therefore the field-to-permission map the base class reads; the field
    ''' security test adds cust_Name, cust_City and cust_pk that way.
    ''' </summary>
    Public Overrides ReadOnly Property FieldPermissionKeys As Dictionary(Of String, String)
        Get
            Return Keys
        End Get
    End Property

    Public Overrides ReadOnly Property FieldEnums As BusinessLayerFieldEnumDictionary
        Get
            Return _FieldEnums
        End Get
    End Property

    ''' <summary>
    ''' This wraps the arguments in the generic event args typed to this class's Fields enum, so a
    ''' handler receives the field as a Fields value rather than a bare [Enum].
    ''' </summary>
    Protected Overrides Function CreateNewFieldSecurityEventArgs(ByVal Field As [Enum], ByVal CustomField As String, ByVal PermissionKey As String,
                                                              ByVal Perm As PermissionInfo) As CheckFieldSecurityEventArgsBase
        Return New CheckFieldSecurityEventArgs(Of Fields)(Field, CustomField, PermissionKey, Perm)
    End Function

    ''' <summary>
    ''' The body is empty and MyBase.OnCheckFieldSecurity is not called, so the base method's work
    ''' for this step is not reached from here.
    ''' </summary>
    Protected Overrides Sub OnCheckFieldSecurity(ByVal e As CheckFieldSecurityEventArgsBase)
    End Sub

    ''' <summary>
    ''' The shared flag is set before the descriptors are built. The result is one
    ''' ReflectionPropertyDescriptor per named CustomersBO property, in the order cust_pk,
    ''' cust_Name, cust_City. A name with no matching property would make GetProperty return
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function GetCustomBindablePropertyDescriptors() As FieldPropertyDescriptor()
        _DescriptorsAdded = True
        Return {"cust_pk", "cust_Name", "cust_City"}.Select(
            Function(Name) New ReflectionPropertyDescriptor(GetType(CustomersBO).GetProperty(Name))).ToArray()
    End Function

    ''' <summary>
    ''' This reports the shared flag, so it stays False until some instance has run
    ''' GetCustomBindablePropertyDescriptors.
    ''' </summary>
    Protected Overrides ReadOnly Property AreCustomDescriptorsEvaluated As Boolean
        Get
            Return _DescriptorsAdded
        End Get
    End Property

    Protected Overrides Sub OnCheckRulesOnCurrentRow(ByVal e As CheckRulesEventArgs)
        ' The base rules run first. This class's own checks then add to whatever the base has
        ' already broken for the current row.
        MyBase.OnCheckRulesOnCurrentRow(e)
        ' Trim makes a name of only spaces count as empty: " " trims to "" with length 0. The rule
        ' is then added against the typed field enum.
        If cust_Name.Trim().Length = 0 Then AddBrokenRule(Fields.cust_Name, "A name is required.")
        ' This rule is added by localization key rather than by text. The first rules test maps
        ' that key to "No such city." through Localization.Texts before it checks the message.
        If cust_City = "Nowhere" Then AddBrokenRuleByKey("cust_City", "RulesTests_UnknownCity")
    End Sub

End Class

''' <summary>
''' A text box bound to a business object's field, as a program's controls implement IBusinessBindable.
''' </summary>
Public Class BoundTextBox
    Inherits TextBox
    Implements IBusinessBindable

    ''' <summary>
    ''' This field holds the business object the box is currently registered with. It is read back
    ''' by the BusinessObject getter.
    ''' </summary>
    Private _BusinessObject As BusinessLayerBase

    ''' <summary>
    ''' BindingField is empty until a caller names the field. The tests set it to cust_Name,
    ''' cust_City or cust_pk.
    ''' </summary>
    Public Property BindingField As String = "" Implements IBusinessBindable.BindingField
    ''' <summary>
    ''' The binding targets TextBox.Text, so the field's value is shown as the box's text.
    ''' </summary>
    Public Property BindingProperty As String = "Text" Implements IBusinessBindable.BindingProperty
    Public Property BindingFormat As String = "" Implements IBusinessBindable.BindingFormat
    Public Property IgnoreManageUIReadOnlyState As Boolean Implements IBusinessBindable.IgnoreManageUIReadOnlyState
    ''' <summary>
    ''' With OnPropertyChanged, each change to Text is written to the business object at once. The
    ''' binding test relies on this: setting Text to "Bobby" is read back from cust_Name with no
    ''' focus change.
    ''' </summary>
    Public Property DataSourceUpdateMode As DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged Implements IBusinessBindable.DataSourceUpdateMode
    Public Property ControlSourceUpdateMode As ControlUpdateMode = ControlUpdateMode.OnPropertyChanged Implements IBusinessBindable.ControlSourceUpdateMode

    ''' <summary>
    ''' Editable is the inverse of ReadOnly. When the framework marks the binding not editable, the
    ''' box becomes read-only. The tests see ReadOnly True before Edit and False after it, and True
    ''' for a field whose permission is denied.
    ''' </summary>
    Public Property BindingEditable As Boolean Implements IBusinessBindable.BindingEditable
        Get
            Return Not [ReadOnly]
        End Get
        Set(ByVal value As Boolean)
            [ReadOnly] = Not value
        End Set
    End Property

    ''' <summary>
    ''' A non-Nothing value registers this box in that object's list of bound controls. Setting
    ''' Nothing removes the box from the object held until then. In both cases the new value is
    ''' stored afterwards.
    ''' </summary>
    Public Property BusinessObject As BusinessLayerBase Implements IBusinessBindable.BusinessObject
        Get
            Return _BusinessObject
        End Get
        Set(ByVal value As BusinessLayerBase)
            If value IsNot Nothing Then
                value.AddToListOfBoundControls(Me)
            ElseIf _BusinessObject IsNot Nothing Then
                _BusinessObject.RemoveFromListOfBoundControls(Me)
            End If
            _BusinessObject = value
        End Set
    End Property

End Class

''' <summary>
''' A combo box bound to a business object's field by its SelectedValue, its items from a table.
''' </summary>
Public Class BoundComboBox
    Inherits ComboBox
    Implements IBusinessBindable

    ''' <summary>
    ''' This field holds the business object the combo is registered with.
    ''' </summary>
    Private _BusinessObject As BusinessLayerBase

    Public Property BindingField As String = "" Implements IBusinessBindable.BindingField
    ''' <summary>
    ''' The binding targets SelectedValue, so the field is matched against the ValueMember column of
    ''' the combo's items. With a denied field the field security test sees 0, the default of the
    ''' Integer column.
    ''' </summary>
    Public Property BindingProperty As String = "SelectedValue" Implements IBusinessBindable.BindingProperty
    Public Property BindingFormat As String = "" Implements IBusinessBindable.BindingFormat
    ''' <summary>
    ''' Unlike BoundTextBox, this is a plain stored flag. Setting it does not change the combo's own
    ''' state.
    ''' </summary>
    Public Property BindingEditable As Boolean = True Implements IBusinessBindable.BindingEditable
    Public Property IgnoreManageUIReadOnlyState As Boolean Implements IBusinessBindable.IgnoreManageUIReadOnlyState
    Public Property DataSourceUpdateMode As DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged Implements IBusinessBindable.DataSourceUpdateMode
    Public Property ControlSourceUpdateMode As ControlUpdateMode = ControlUpdateMode.OnPropertyChanged Implements IBusinessBindable.ControlSourceUpdateMode

    ''' <summary>
    ''' The setter calls AddToListOfBoundControls on the value directly before storing it, so it
    ''' expects a business object rather than Nothing.
    ''' </summary>
    Public Property BusinessObject As BusinessLayerBase Implements IBusinessBindable.BusinessObject
        Get
            Return _BusinessObject
        End Get
        Set(ByVal value As BusinessLayerBase)
            value.AddToListOfBoundControls(Me)
            _BusinessObject = value
        End Set
    End Property

End Class

''' <summary>
''' The binding source a designer adds for CustomersBO.
''' </summary>
Public Class CustomersBindingSource
    Inherits BusinessBindingSource(Of CustomersBO)
End Class

''' <summary>
''' Runs Windows Forms code on its own STA thread, as Windows Forms needs, and waits for it no longer
''' than the time given; an exception the code throws is thrown again here.
''' </summary>
Friend Module StaThread

    ''' <summary>
    ''' The closure writes Failure on the worker thread. It is read only after Join has returned
    ''' True, so the worker has finished by the time it is checked.
    ''' </summary>
    Public Sub RunOnStaThread(ByVal Body As Action, ByVal Timeout As TimeSpan, ByVal TimeoutMessage As String)
        Dim Failure As Exception = Nothing
        Dim Worker As New Thread(
            Sub()
                Try
                    Body()
                Catch ex As Exception
                    Failure = ex
                End Try
            End Sub)
        ' The apartment state must be set before Start, and Windows Forms controls need an STA
        ' thread.
        Worker.SetApartmentState(ApartmentState.STA)
        ' As a background thread, a body that never ends cannot keep the test process alive once
        ' the timeout assertion has failed.
        Worker.IsBackground = True
        Worker.Start()
        ' Join returns False when the timeout passes, which fails the test with TimeoutMessage. In
        ' that case Failure is never examined.
        Assert.True(Worker.Join(Timeout), TimeoutMessage)
        ' ExceptionDispatchInfo rethrows the worker's exception with its original stack trace. An
        ' assertion failing inside Body therefore surfaces as itself rather than as a wrapped
        ' error.
        If Failure IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

End Module

''' <summary>
''' Business rules, security, parent and child, shared tables, sort and filter, paused events and
''' serialization of a business object.
''' </summary>
Public Class BusinessRulesTests

    <Fact>
    Public Sub RulesRunOnChangedRowsAndTheFirstBrokenRowBecomesCurrent()
        Fixtures.CreateTables()
        ' This maps the key used by the "Nowhere" rule to readable text, so IDataErrorInfo can
        ' return "No such city." below.
        Localization.Texts("RulesTests_UnknownCity") = "No such city."
        Using bo As New CheckedCustomersBO()
            ' Keys 1, 2 and 3 fill rows 0, 1 and 2 (Ann, Bob, Cid). Row 2 has no city; the filter
            ' test in this class drops it with cust_City IS NOT NULL.
            bo.FillByPrimaryKey(1, 2, 3)
            ' With cust_City required, row 2 breaks a required-field rule once its rules run.
            bo.RequiredFields.Add(New RequiredField With {.FieldName = "cust_City", .FieldType = SqlDbType.NVarChar})
            bo.MoveAbsolute(1)
            bo.cust_City = "Nowhere"
            bo.MoveAbsolute(2)
            bo.cust_Name = " "
            Dim checkedRows As New List(Of Integer)
            Dim totals As New List(Of Integer)
            Dim force As Boolean = False
            ' This records which row is current each time a row's rules run, which shows the rows
            ' the check visited.
            AddHandler bo.CheckRulesOnCurrentRow, Sub(e) checkedRows.Add(bo.CurrentRowIndex)
            ' The handler receives the total for the whole check. Setting IgnoreRulesAndForceSave
            ' from force lets the second call pass without clearing any rule.
            AddHandler bo.BusinessRulesChecked, Sub(e)
                                                    totals.Add(e.CountOfBrokenRulesTotal)
                                                    e.IgnoreRulesAndForceSave = force
                                                End Sub

            ' Row 0 was never changed and is skipped, so only rows 1 and 2 are checked.
            Assert.False(bo.CheckRules(True))
            Assert.Equal({1, 2}, checkedRows)
            ' The total of 3 is row 1's "Nowhere" city, row 2's blank name and row 2's missing
            ' required city.
            Assert.Equal({3}, totals)
            ' Row 2 was current before the check, but the first row with a broken rule, row 1,
            ' becomes current.
            Assert.Equal(1, bo.CurrentRowIndex)
            ' IDataErrorInfo answers for the current row, now row 1. It returns the localized text
            ' for the key-based rule.
            Assert.Equal("No such city.", DirectCast(bo, IDataErrorInfo)("cust_City"))
            Assert.Equal("A name is required.", bo.BrokenRules(2, "cust_Name").Description)
            ' A required-field rule carries the framework's own description rather than text from
            ' this class.
            Assert.Equal("This field requires entry.", bo.BrokenRules(2, "cust_City").Description)

            force = True
            ' The same three rules are still broken, but the forced result makes CheckRules return
            ' True.
            Assert.True(bo.CheckRules(True))
        End Using
    End Sub

    <Fact>
    Public Sub CancelledMoveToTheBrokenRowLeavesTheCurrentRow()
        Fixtures.CreateTables()
        Using bo As New CheckedCustomersBO()
            bo.FillByPrimaryKey(1, 2, 3)
            ' This empties row 0's name while row 0 is current, which breaks rule 74 for that row.
            bo.cust_Name = ""
            bo.MoveAbsolute(1)
            ' Cancelling every navigation stops the check from moving to the broken row.
            AddHandler bo.Navigating, Sub(e) e.Cancel = True

            ' The check still finds row 0's broken rule and returns False. Its move to row 0 is
            ' refused, so row 1 stays current.
            Assert.False(bo.CheckRules(False))
            Assert.Equal(1, bo.CurrentRowIndex)
        End Using
    End Sub

    <Fact>
    Public Sub SecurityKeysRefuseAddEditAndDeleteToAUserWithoutThem()
        Fixtures.CreateTables()
        ' The current user is shared state, so it is saved here and restored in the Finally block
        ' for the tests that follow.
        Dim previousUser As SecurityUser = SecurityBasics.CurrentUser
        ' A user with an empty permission dictionary holds none of the three keys.
        SecurityBasics.CurrentUser = New SecurityUser With {.Permissions = New Dictionary(Of String, PermissionInfo)}
        Try
            Using bo As New CustomersBO With {.AddSecurityKey = "Cust.Add", .EditSecurityKey = "Cust.Edit", .DeleteSecurityKey = "Cust.Delete"}
                bo.FillByPrimaryKey(1)
                Dim asked As New List(Of String)
                Dim denied As New List(Of String)
                ' Each action raises CheckSecurity with its key before SecurityDenied. The two
                ' lists show every key was asked and then refused, in the order Add, Edit, Delete.
                AddHandler bo.CheckSecurity, Sub(sender, e) asked.Add(e.PermissionKey)
                AddHandler bo.SecurityDenied, Sub(sender, e) denied.Add(e.PermissionKey)

                bo.Add(True)
                bo.Edit(True)
                ' A refused delete removes nothing and reports 0 rows.
                Assert.Equal(0, bo.DeleteCurrentRow())
                Assert.Equal({"Cust.Add", "Cust.Edit", "Cust.Delete"}, asked)
                Assert.Equal(asked, denied)
                ' The refused Add left no new row, and the refused Edit left the state at None.
                Assert.Equal(1, bo.Count)
                Assert.Equal(BusinessEditingState.None, bo.EditingState)

                ' Adding the key with a default PermissionInfo is enough for Edit to go through on
                ' the next call.
                SecurityBasics.CurrentUser.Permissions.Add("Cust.Edit", New PermissionInfo())
                bo.Edit(True)
                Assert.Equal(BusinessEditingState.Edit, bo.EditingState)
            End Using
        Finally
            SecurityBasics.CurrentUser = previousUser
        End Try
    End Sub

    <Fact>
    Public Sub ChildrenFollowTheParentsCurrentRowOrAllItsRows()
        Fixtures.CreateTables()
        Using customers As New CustomersBO(), orders As New OrdersBO()
            ' The parent is named by type and the key fields are paired by position: cust_pk to
            ' ord_cust_pk.
            orders.ParentRelationship = New BusinessParentRelationship With {.ParentBusinessObjectType = GetType(CustomersBO).FullName,
                .ParentPrimaryKeyField = {"cust_pk"}, .ForeignKeyField = {"ord_cust_pk"}}
            ' Setting the parent also adds orders to the parent's ChildBusinessObjects, as the
            ' next assertion checks.
            orders.ParentBusinessObject = customers
            Assert.Contains(orders, customers.ChildBusinessObjects)
            customers.FillByPrimaryKey(1, 2, 3)
            ' RecordFocus limits the child to the orders of the parent's current row. The option
            ' is set before FillByParent applies it.
            customers.ChildAutoFilterOption = AutoChildFilterOptions.RecordFocus

            orders.FillByParent()
            ' Customer 1, on the current row, has two orders.
            Assert.Equal(2, orders.Count)
            customers.Navigate(BusinessNavigationDirection.Next)
            Assert.Equal("Cup", orders.ord_Item)
            Assert.Equal(1, orders.Count)
            ' Customer 3 has no orders, so the child is empty after this move.
            customers.Navigate(BusinessNavigationDirection.Next)
            Assert.True(orders.IsEmpty)

            ' Switching to AllSelected re-filters the already filled orders at once, with no new
            ' fill. All three orders of the three customers show.
            customers.ChildAutoFilterOption = AutoChildFilterOptions.AllSelected
            Assert.Equal(3, orders.Count)
            Assert.Equal(3, orders.GetByParent().Rows.Count)
            orders.FillByParentPrimaryKey(2)
            Assert.Equal(1, orders.CurrentDataTable.Rows.Count)
            ' An empty key array fills an empty table rather than every order.
            orders.FillByParentPrimaryKey(New Integer() {})
            Assert.Equal(0, orders.CurrentDataTable.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub BusinessObjectsWithOneKeyShareTheTableAndTheRowWhenAsked()
        Fixtures.CreateTables()
        ' A fresh GUID makes the key unique, so tables shared under keys from other tests or runs
        ' cannot join this group.
        Dim key As String = "RulesTests_" & Guid.NewGuid().ToString("N")
        Using first As New CustomersBO With {.SharedDataTableKey = key, .SharedDataTableKeyShareRowIndex = True},
              second As New CustomersBO With {.SharedDataTableKey = key, .SharedDataTableKeyShareRowIndex = True},
              own As New CustomersBO With {.SharedDataTableKey = key}
            ' Filling through first fills the one shared table. second sees the same DataTable
            ' instance, and own, which shares the table but not the row, counts all three rows.
            first.FillByPrimaryKey(1, 2, 3)
            Assert.Same(first.CurrentDataTable, second.CurrentDataTable)
            Assert.Equal(3, own.Count)

            ' Only objects that share the row index follow a move. second shows Cid on row 2,
            ' while own stays at row 0.
            first.Navigate(BusinessNavigationDirection.Last)
            Assert.Equal("Cid", second.cust_Name)
            Assert.Equal(0, own.CurrentRowIndex)
            ' Both objects point at the same row, so a write through second is read back through
            ' first.
            second.cust_City = "Lima"
            Assert.Equal("Lima", first.cust_City)

            ' Clearing the key detaches own from the group: own falls to 0 rows and first keeps
            ' its 3.
            own.SharedDataTableKey = Nothing
            Assert.Equal(0, own.Count)
            Assert.Equal(3, first.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SortKeepsTheRecordFilterGoesToTheFirstAndDeletedRowsShowOnRequest()
        Fixtures.CreateTables()
        Using bo As New CustomersBO()
            Dim filterChanges As Integer = 0
            ' The counter shows FilterChanged is raised once for one Filter assignment.
            AddHandler bo.FilterChanged, Sub(e) filterChanges += 1
            bo.FillByPrimaryKey(1, 2, 3)

            ' Sorting by descending name gives Cid, Bob, Ann. The current record Ann is kept and
            ' is now at index 2.
            bo.Sort = "cust_Name DESC"
            Assert.Equal(2, bo.CurrentRowIndex)
            Assert.Equal("Ann", bo.cust_Name)

            ' Cid has no city and drops out, leaving Bob and Ann. The current row moves to the
            ' first visible row, Bob.
            bo.Filter = "cust_City IS NOT NULL"
            Assert.Equal(1, filterChanges)
            Assert.Equal(2, bo.Count)
            Assert.Equal("Bob", bo.cust_Name)

            ' Deleting Bob leaves one visible row. ShowDeletedRows brings the deleted row back
            ' into Count until it is turned off again.
            bo.DeleteCurrentRow(True)
            Assert.Equal(1, bo.Count)
            bo.ShowDeletedRows = True
            Assert.Equal(2, bo.Count)
            bo.ShowDeletedRows = False
            Assert.Equal(1, bo.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PausedChangeEventsComeThroughOnResume()
        Fixtures.CreateTables()
        Using bo As New CheckedCustomersBO()
            bo.FillByPrimaryKey(1)
            Dim dirtyEvents As Integer = 0
            Dim nameChanges As Integer = 0
            AddHandler bo.IsDirtyChanged, Sub(sender, e) dirtyEvents += 1
            ' This hooks value-change notifications for cust_Name through the property descriptor
            ' TypeDescriptor returns for the object.
            TypeDescriptor.GetProperties(bo)("cust_Name").AddValueChanged(bo, Sub(sender, e) nameChanges += 1)

            ' While paused, neither IsDirtyChanged nor the value-change callback fires for the two
            ' writes below.
            bo.PauseChangedEvents()
            bo.cust_Name = "Anne"
            bo.cust_Name = "Annie"
            Assert.True(bo.AreChangedEventsPaused)
            Assert.Equal(0, dirtyEvents + nameChanges)

            bo.ResumeChangedEvents()
            ' Resuming delivers one IsDirtyChanged and one value change, even though cust_Name was
            ' written twice while paused.
            Assert.Equal(1, dirtyEvents)
            Assert.Equal(1, nameChanges)
            ' After resuming, each change notifies at once, bringing the value-change count from 1
            ' to 2.
            bo.cust_Name = "Ann"
            Assert.Equal(2, nameChanges)
        End Using
    End Sub

    <Fact>
    Public Sub SerializedBusinessObjectKeepsItsRowsCurrentRowAndSettings()
        Fixtures.CreateTables()
        Using bo As New CustomersBO With {.AllowNullValuesOnNewRow = True, .ManageUIReadOnlyState = False}
            bo.FillByPrimaryKey(1, 2, 3)
            ' With the descending sort the order is Cid, Bob, Ann, so key 2 (Bob) is at index 1
            ' before serialization.
            bo.Sort = "cust_Name DESC"
            bo.NavigateToPrimaryKey(2)
            Dim formatter As New BinaryFormatter()
            Using stream As New MemoryStream()
                formatter.Serialize(stream, bo)
                ' The stream is rewound so Deserialize reads from the start of what Serialize
                ' wrote.
                stream.Position = 0
                Using copy As CustomersBO = DirectCast(formatter.Deserialize(stream), CustomersBO)
                    Assert.Equal(3, copy.Count)
                    ' The copy keeps the sorted view and the current row, so index 1 is still Bob.
                    Assert.Equal(1, copy.CurrentRowIndex)
                    Assert.Equal("Bob", copy.cust_Name)
                    Assert.Equal("cust_Name DESC", copy.Sort)
                    Assert.True(copy.AllowNullValuesOnNewRow)
                    Assert.False(copy.ManageUIReadOnlyState)
                    Assert.False(copy.IsDirty)
                    Assert.True(copy.NewRow())
                    ' A new row in the copy still gets a negative temporary key, as Add does on a
                    ' live object, which shows the key state came through.
                    Assert.True(copy.cust_pk < 0)
                End Using
            End Using
        End Using
    End Sub

End Class

''' <summary>
''' Business objects on forms: registration and load, bound controls, field security, error icons
''' and grid binding.
''' </summary>
<Collection("Windows Forms")>
Public Class BusinessBindingTests

    <Fact>
    Public Sub FormRegistersItsBusinessObjectsAndInitializesThemByPriorityOnLoad()
        RunOnStaThread(
            Sub()
                ' Customers is registered first but has the higher priority number, 2, against
                ' orders' 1.
                Using form As New BaseForm(), customers As New CustomersBO With {.InitializationPriority = 2},
                      orders As New OrdersBO With {.InitializationPriority = 1}
                    Dim loading As New List(Of String)
                    AddHandler customers.ParentFormLoading, Sub() loading.Add("customers")
                    AddHandler orders.ParentFormLoading, Sub() loading.Add("orders")
                    ' Setting ParentContainer registers each object with the form in the order of
                    ' assignment. That is the order form.BusinessObjects reports.
                    customers.ParentContainer = form
                    orders.ParentContainer = form
                    Assert.Same(form, customers.ParentForm)
                    Assert.Equal({customers, orders}, form.BusinessObjects.ToArray())
                    ' Before the form loads, an unknown key and an empty key are both accepted
                    ' without error.
                    customers.DataSourceKey = "RulesTests_Unknown"
                    customers.DataSourceKey = ""

                    form.Show()
                    ' On load, ParentFormLoading is raised by ascending priority, orders (1)
                    ' before customers (2), which is the reverse of registration order.
                    Assert.Equal({"orders", "customers"}, loading)
                    ' After load, the same unknown key is refused with a BusinessLayerException.
                    Assert.Throws(Of BusinessLayerException)(Sub() customers.DataSourceKey = "RulesTests_Unknown")
                    form.Close()
                End Using
            End Sub, TimeSpan.FromSeconds(60), "The form code did not finish.")
    End Sub

    <Fact>
    Public Sub BoundControlShowsTheCurrentRowFollowsItWritesBackAndShowsTheBrokenRule()
        Fixtures.CreateTables()
        RunOnStaThread(
            Sub()
                ' With UseErrorProvider set, broken rules are shown against the bound controls.
                ' With AutoShowSaveChangesMessage off, closing a form with changes shows no prompt
                ' that would block this thread.
                Using form As New BaseForm With {.UseErrorProvider = True, .AutoShowSaveChangesMessage = False}, bo As New CheckedCustomersBO()
                    Dim nameBox As New BoundTextBox With {.BindingField = "cust_Name"}
                    form.Controls.Add(nameBox)
                    bo.ParentContainer = form
                    ' The box is registered before the fill, so the first row's value reaches it
                    ' when the form is shown.
                    nameBox.BusinessObject = bo
                    bo.FillByPrimaryKey(1, 2)
                    form.Show()
                    Assert.Equal("Ann", nameBox.Text)
                    ' Outside an edit the binding is marked not editable, which sets ReadOnly
                    ' through BindingEditable.
                    Assert.True(nameBox.ReadOnly)

                    bo.Navigate(BusinessNavigationDirection.Next)
                    Assert.Equal("Bob", nameBox.Text)

                    ' Moved on a worker thread with the form as sync object, the box follows too.
                    bo.SynchronizingObject = form
                    Dim mover As New Thread(Sub() bo.MoveAbsolute(0))
                    mover.Start()
                    ' A plain Join would block the STA thread that has to process the marshalled
                    ' update. Pumping messages every 10 ms lets the worker's move finish.
                    Do While Not mover.Join(10)
                        Application.DoEvents()
                    Loop
                    Assert.Equal("Ann", nameBox.Text)
                    bo.MoveAbsolute(1)
                    Assert.Equal("Bob", nameBox.Text)
                    bo.Edit(False)
                    ' Edit makes the binding editable, which clears ReadOnly.
                    Assert.False(nameBox.ReadOnly)
                    nameBox.Text = "Bobby"
                    ' The binding writes on each change of Text, so the business object already
                    ' holds "Bobby".
                    Assert.Equal("Bobby", bo.cust_Name)

                    nameBox.Text = ""
                    ' The emptied name breaks rule 74, so the check fails.
                    Assert.False(bo.CheckRules(False))
                    ' The error provider carries the rule's text for the box bound to the broken
                    ' field.
                    Assert.Equal("A name is required.", bo.GetErrorProvider(nameBox))
                    form.Close()
                End Using
            End Sub, TimeSpan.FromSeconds(60), "The form code did not finish.")
    End Sub

    <Fact>
    Public Sub RecordsOnlyLookedAtOrUndoneThroughBoundControlsStayUnchanged()
        Fixtures.CreateTables()
        RunOnStaThread(
            Sub()
                Using form As New BaseForm With {.AutoShowSaveChangesMessage = False}, bo As New CheckedCustomersBO()
                    Dim boxes As BoundTextBox() = {New BoundTextBox With {.BindingField = "cust_Name"}, New BoundTextBox With {.BindingField = "cust_City"}}
                    form.Controls.AddRange(boxes)
                    bo.ParentContainer = form
                    ' As primary business object, bo is what the form's NavigateNext, Edit and
                    ' Undo act on.
                    form.PrimaryBusinessObject = bo
                    For Each box As BoundTextBox In boxes
                        box.BusinessObject = bo
                    Next
                    bo.FillByPrimaryKey(1, 2, 3)
                    form.Show()

                    form.NavigateNext()
                    form.NavigateNext()
                    ' Moving through rows with bound controls showing their values does not mark
                    ' the object dirty.
                    Assert.False(bo.IsDirty)

                    ' A typed change makes it dirty; an undo of it leaves the record unchanged again.
                    form.Edit()
                    boxes(0).Text = "Cy"
                    Assert.True(bo.IsDirty)
                    form.Undo()
                    ' Undo restores the typed change, so the record is clean again.
                    Assert.False(bo.IsDirty)
                    form.Close()
                End Using
            End Sub, TimeSpan.FromSeconds(60), "The form code did not finish.")
    End Sub

    <Fact>
    Public Sub FieldSecurityBlocksHidesOrLocksTheFieldsOfItsKeys()
        Fixtures.CreateTables()
        Dim previousUser As SecurityUser = SecurityBasics.CurrentUser
        ' nameInfo is the same object the user's dictionary holds. Changing its properties later
        ' changes the live permission without rebuilding the user.
        Dim nameInfo As New PermissionInfo With {.Action = PermissionAction.DeniedFull, .DenyAction = DeniedActions.Message, .BlockedMessageOrKey = "Hidden"}
        SecurityBasics.CurrentUser = New SecurityUser With {.Permissions = New Dictionary(Of String, PermissionInfo) From {
            {"Cust.Name", nameInfo}, {"Cust.City", New PermissionInfo With {.Action = PermissionAction.DeniedReadOnly}},
            {"Cust.Pk", New PermissionInfo With {.Action = PermissionAction.Grant}}}}
        Try
            RunOnStaThread(
                Sub()
                    Using form As New BaseForm With {.AutoShowSaveChangesMessage = False}, bo As New CheckedCustomersBO()
                        ' These keys reach the framework through the FieldPermissionKeys override,
                        ' one permission key per field.
                        bo.Keys.Add("cust_Name", "Cust.Name")
                        bo.Keys.Add("cust_City", "Cust.City")
                        bo.Keys.Add("cust_pk", "Cust.Pk")
                        ' The boxes follow the enumeration order of Keys. The assertions below
                        ' expect that order to be name, city, pk.
                        Dim boxes As BoundTextBox() = bo.Keys.Keys.Select(Function(f) New BoundTextBox With {.BindingField = f}).ToArray()
                        form.Controls.AddRange(boxes)
                        ' A combo on the denied field shows the default of its ValueMember column's type.
                        Dim items As New DataTable()
                        items.Columns.Add("code", GetType(Integer))
                        items.Columns.Add("label", GetType(String))
                        items.Rows.Add(0, "(none)")
                        items.Rows.Add(5, "Ann")
                        ' The combo binds the denied cust_Name field to its "code" column, whose
                        ' items include 0 for "(none)".
                        Dim combo As New BoundComboBox With {.BindingField = "cust_Name", .DataSource = items, .ValueMember = "code", .DisplayMember = "label"}
                        form.Controls.Add(combo)
                        bo.ParentContainer = form
                        For Each box As BoundTextBox In boxes
                            box.BusinessObject = bo
                        Next
                        combo.BusinessObject = bo
                        bo.FillByPrimaryKey(1)
                        form.Show()
                        ' Edit is called so that any box still read-only afterwards is locked by
                        ' field security rather than by the editing state.
                        bo.Edit(False)

                        ' The fully denied name shows the blocked message "Hidden". The read-only
                        ' city still shows its value "Oslo", and the granted key shows "1".
                        Assert.Equal({"Hidden", "Oslo", "1"}, boxes.Select(Function(b) b.Text))
                        ' Name and city stay read-only in edit mode, while the granted pk box
                        ' becomes editable.
                        Assert.Equal({True, True, False}, boxes.Select(Function(b) b.ReadOnly))
                        ' The denied field gives the combo the default of the Integer ValueMember
                        ' column, which is 0.
                        Assert.Equal(0, combo.SelectedValue)

                        nameInfo.DenyAction = DeniedActions.Asterisk
                        nameInfo.BlockedMessageOrKey = ""
                        ' Refresh re-applies the changed deny action, so the name box now shows
                        ' asterisks instead of a message.
                        bo.Refresh()
                        Assert.Equal("***", boxes(0).Text)
                        form.Close()
                    End Using
                End Sub, TimeSpan.FromSeconds(60), "The form code did not finish.")
        Finally
            ' The shared current user is restored even when the form code fails or times out.
            SecurityBasics.CurrentUser = previousUser
        End Try
    End Sub

    <Fact>
    Public Sub GridOnTheBindingSourceShowsTheRowsFollowsTheCurrentRowAndWritesAChangedCell()
        Fixtures.CreateTables()
        RunOnStaThread(
            Sub()
                Using form As New Form(), source As New CustomersBindingSource()
                    ' With AllowUserToAddRows off, the grid has no extra new-row line, so
                    ' Rows.Count equals the three data rows.
                    Dim grid As New DataGridView With {.AllowUserToAddRows = False, .DataSource = source}
                    form.Controls.Add(grid)
                    form.Show()
                    ' The fill comes after the form is shown, so the grid picks up the rows
                    ' through the binding source.
                    source.SourceBO.FillByPrimaryKey(1, 2, 3)
                    Assert.Equal(3, grid.Rows.Count)
                    Assert.Equal("Bob", grid.Rows(1).Cells("cust_Name").Value)

                    ' The grid's row and the business object's current row follow each other.
                    source.SourceBO.Navigate(BusinessNavigationDirection.Last)
                    ' Moving the business object to its last row moves the grid's current cell to
                    ' row 2.
                    Assert.Equal(2, grid.CurrentCell.RowIndex)
                    ' Setting the current cell to row 1 moves the business object to Bob, so the
                    ' binding works in both directions.
                    grid.CurrentCell = grid.Rows(1).Cells("cust_Name")
                    Assert.Equal("Bob", source.SourceBO.cust_Name)

                    grid.CurrentCell.Value = "Bobby"
                    ' EndEdit commits the cell's value to the business object, which then reads
                    ' "Bobby" and is dirty.
                    source.EndEdit()
                    Assert.Equal("Bobby", source.SourceBO.cust_Name)
                    Assert.True(source.SourceBO.IsDirty)
                    form.Close()
                End Using
            End Sub, TimeSpan.FromSeconds(60), "The form code did not finish.")
    End Sub

    <Fact>
    Public Sub RequiredFieldLeftEmptyIsReportedAndNotSaved()
        Fixtures.CreateTables()
        RunOnStaThread(
            Sub()
                ' AutoShowBrokenRulesAlert off keeps an alert from showing on this thread.
                ' AllowNullValuesOnNewRow leaves cust_City null on the new row.
                Using form As New BaseForm With {.AutoShowBrokenRulesAlert = False}, bo As New CheckedCustomersBO With {.AllowNullValuesOnNewRow = True}
                    bo.ParentContainer = form
                    form.PrimaryBusinessObject = bo
                    bo.RequiredFields.Add(New RequiredField With {.FieldName = "cust_City", .FieldType = SqlDbType.NVarChar})
                    bo.Add(False)
                    bo.cust_Name = "Dee"

                    ' The form's Save stops at the broken required field and writes nothing.
                    Assert.Equal(SaveUndoResult.BrokenRules, form.Save())
                    ' The required-field rule takes its description from the form's
                    ' ErrorProviderRequiredFieldDesc.
                    Assert.Equal(form.ErrorProviderRequiredFieldDesc, bo.BrokenRules(bo.CurrentRowIndex, "cust_City").Description)
                    ' The table still holds the three fixture customers. Convert.ToInt64 compares
                    ' the count whatever integer type the query returns.
                    Assert.Equal(3L, Convert.ToInt64(StandIn.Run("SELECT COUNT(*) FROM Customers")))
                End Using
            End Sub, TimeSpan.FromSeconds(60), "The form code did not finish.")
    End Sub

End Class
