#Region " Imports "
Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.Configuration
Imports VelmeNex.StrataFrame.Security
Imports VelmeNex.StrataFrame.Logging
Imports VelmeNex.StrataFrame.Extensibility
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Configuration
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Runtime
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Text
Imports System.Transactions
Imports System.Drawing
Imports System.Windows.Forms
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Collections
#End Region

Namespace Business


    ''' <summary>
    ''' Provides a class which can be used to easily manage collections of like data objects.  This type 
    ''' of object holds data entity objects serving as a wrapper for working with DataTables and data 
    ''' persistence via Microsoft's ADO.NET technology.
    ''' </summary>
    ''' <remarks>
    ''' This object can be a parent or a child.  If you would like to set a parent/child relationship between 
    ''' two BusinessLayer objects, call the Add() method of the BusinessLayerChildCollection object owned 
    ''' by a specific BusinessLayer object.
    ''' </remarks>
    Partial Public Class BusinessLayer
        Inherits BusinessLayerBase

#Region " Private Methods "

        ''' <summary>
        ''' Merges AddIns into Current in place and returns Current itself. Rows are matched on
        ''' GetPrimaryKeyValue through List.Contains, a linear search, so 1,000 current and 1,000
        ''' incoming rows take up to a million comparisons. Columns only in AddIns are dropped;
        ''' columns only in Current keep the values NewRow gives them.
        ''' </summary>
        Private Function MergeDataTables(ByVal Current As DataTable, _
            ByVal AddIns As DataTable, _
            ByVal KeepCurrentRecords As Boolean) As DataTable

            'To merge multiple data tables together, we take the Primary Key values
            'of each table and compare them with the other tables.  When a matching
            'row is found, we check to see if it came from the current DataTable or
            'the AddIns DataTable.  If keep current records is false, we load
            'data from the AddIns table and delete matching records that didn't come
            'from this new data.  If keep current records is true, we ignore rows
            'in the AddIns DataTable if there is a matching primary key.


            'Store a list of current rows and primary keys
            Dim rw As DataRow
            Dim newRow As DataRow
            Dim ptrCol As DataColumn
            Dim Keys As New List(Of PrimaryKeyValue)
            Dim dataTableKey As PrimaryKeyValue

            'Save a list of rows that are accounted for
            'In the new data table we are filling
            Dim KeysAccountedFor As New List(Of DataRow)
            Dim PreviousChangedEventsPauseState As Boolean

            PreviousChangedEventsPauseState = _AreChangedEventsPaused

            ' Keys holds only the keys of Current and does not grow as rows are added, so two
            ' AddIns rows sharing a key absent from Current are both added.
            If KeepCurrentRecords Then

                'Build the list of keys used in the original datatable
                For Each rw In Current.Rows
                    dataTableKey = GetPrimaryKeyValue(rw)
                    Keys.Add(dataTableKey)
                Next

                For Each rw In AddIns.Rows
                    dataTableKey = GetPrimaryKeyValue(rw)

                    'Only add rows whose key is not already in the current table
                    If Keys.Contains(dataTableKey) = False Then

                        'Add a new row
                        newRow = Current.NewRow
                        'Fill the new row with data
                        For Each ptrCol In Current.Columns
                            'Only attempt to write where both tables have the same column
                            'name.  So we can add information about this row to that table missing it
                            If AddIns.Columns.Contains(ptrCol.ColumnName) Then
                                newRow(ptrCol) = rw(ptrCol.ColumnName)
                            End If
                        Next

                        'This will keep from raising our changed event for each row
                        _AreChangedEventsPaused = True
                        Current.Rows.Add(newRow)
                        ' AcceptChanges marks the added row Unchanged rather than Added, so merged
                        ' rows read as loaded data and a later save does not insert them.
                        newRow.AcceptChanges()
                        ' Restore the state seen on entry rather than False, so a caller that had
                        ' already paused changed events keeps them paused.
                        _AreChangedEventsPaused = PreviousChangedEventsPauseState
                    End If
                Next
            Else
                'Build the list of keys used in the new datatable
                For Each rw In AddIns.Rows
                    dataTableKey = GetPrimaryKeyValue(rw)
                    Keys.Add(dataTableKey)
                Next

                'Find keys that will conflict with new data
                For Each rw In Current.Rows
                    dataTableKey = GetPrimaryKeyValue(rw)

                    If Keys.Contains(dataTableKey) Then
                        ' Matching rows are only collected here; deleting them while enumerating
                        ' Current.Rows would change the collection during the loop.
                        KeysAccountedFor.Add(rw)
                    End If
                Next

                'Loop though the list of rows to delete, deleting each row
                For Each rw In KeysAccountedFor
                    'This will keep from raising our changed event for each row
                    _AreChangedEventsPaused = True
                    rw.Delete()
                    ' AcceptChanges after Delete takes the row out of the table instead of leaving
                    ' it pending deletion, so replacing a row is not saved as a delete.
                    rw.AcceptChanges()
                    _AreChangedEventsPaused = PreviousChangedEventsPauseState
                Next

                ' Every AddIns row is appended, so a replaced row moves from its old position to
                ' the end of Current.Rows.
                For Each rw In AddIns.Rows
                    'Add a new row
                    newRow = Current.NewRow
                    'Fill the new row with data
                    For Each ptrCol In Current.Columns
                        'Only attempt to write where both tables have the same column
                        'name.  So we can add information about this row to that table missing it
                        If AddIns.Columns.Contains(ptrCol.ColumnName) Then
                            newRow(ptrCol) = rw(ptrCol.ColumnName)
                        End If
                    Next

                    'This will keep from raising our changed event for each row
                    _AreChangedEventsPaused = True
                    Current.Rows.Add(newRow)
                    newRow.AcceptChanges()
                    _AreChangedEventsPaused = PreviousChangedEventsPauseState
                Next
            End If

            Return Current
        End Function

        ''' <summary>
        ''' Checks rules and treats the move as a user navigation, not a refill.
        ''' </summary>
        Private Function Navigate(ByVal Direction As BusinessNavigationDirection, _
           ByVal AbsoluteIndex As Integer, _
           ByVal PrimaryKeyValues() As Object) As Boolean
            Return Navigate(Direction, AbsoluteIndex, PrimaryKeyValues, True, False)
        End Function
        Private Function Navigate(ByVal Direction As BusinessNavigationDirection, _
           ByVal AbsoluteIndex As Integer, _
           ByVal PrimaryKeyValues() As Object, _
           ByVal AttemptToCheckRules As Boolean) As Boolean
            Return Navigate(Direction, AbsoluteIndex, PrimaryKeyValues, AttemptToCheckRules, False)
        End Function
        Private Function Navigate(ByVal Direction As BusinessNavigationDirection, _
            ByVal AbsoluteIndex As Integer, _
            ByVal PrimaryKeyValues() As Object, _
            ByVal AttemptToCheckRules As Boolean, _
            ByVal IsRefill As Boolean) As Boolean

            Dim AllowNavigate As Boolean = True

            Dim NewIndexPosition As Integer
            Dim NewPosition As BusinessNavigatedPosition = BusinessNavigatedPosition.First
            Dim ne As NavigatingEventArgs = Nothing

            ' Rules are checked only while editing; a failing row stops navigation before
            ' Navigating is raised.
            If _CheckCurrentRowBeforeNavigate AndAlso EditingState <> BusinessEditingState.NotEditing AndAlso AttemptToCheckRules Then

                If CheckRulesOnRow(False) = False Then
                    AllowNavigate = False
                    NewPosition = BusinessNavigatedPosition.NavigationError
                End If
            End If
            If AllowNavigate = True Then

                'Throw Exception if trying to navigate by Primary Key and no Primary Key value is supplied.
                If Direction = BusinessNavigationDirection.ByPrimaryKey AndAlso PrimaryKeyValues Is Nothing Then
                    Throw New BusinessLayerException("PrimaryKeyValue must be supplied to navigate by primary key.")
                End If

                ' The event carries the index before the move, so handlers see where navigation
                ' starts and can cancel it.
                ne = New NavigatingEventArgs(Direction, _CurrentRowIndex, Me, AbsoluteIndex, PrimaryKeyValues, IsRefill)
                OnNavigating(ne)
                If ne.Cancel = False Then

                    Select Case Direction

                        Case BusinessNavigationDirection.ByPrimaryKey
                            'Navigate by Primary Key
                            AllowNavigate = False 'set it to False by Default

                            'GetIndexOfPrimaryKey has its own internal validation to 
                            'make sure the correct number of primary key field values is passed.
                            NewIndexPosition = GetIndexOfPrimaryKey(PrimaryKeyValues)

                            ' -1 means the key was not found; the current index is left unchanged.
                            If NewIndexPosition > -1 Then
                                _CurrentRowIndex = NewIndexPosition
                                AllowNavigate = True
                            Else
                                AllowNavigate = False
                            End If

                        Case BusinessNavigationDirection.AbsolutePosition

                            'navigate to absolute position

                            If AbsoluteIndex >= 0 AndAlso AbsoluteIndex <= Me.Count - 1 Then
                                _CurrentRowIndex = AbsoluteIndex
                            Else
                                AllowNavigate = False
                            End If

                        Case BusinessNavigationDirection.First

                            ' Asking for First while already on row 0 counts as a failed move and
                            ' reports NavigationError.
                            If _CurrentRowIndex <> 0 Then
                                _CurrentRowIndex = 0
                            Else
                                AllowNavigate = False
                            End If

                        Case BusinessNavigationDirection.Last

                            ' In an empty table Count - 1 is -1; the zero-row check below decides
                            ' the result.
                            If _CurrentRowIndex <> Me.Count - 1 Then
                                _CurrentRowIndex = Me.Count - 1
                            Else
                                AllowNavigate = False
                            End If

                        Case BusinessNavigationDirection.MoveNext

                            If _CurrentRowIndex + 1 <= Me.Count - 1 Then
                                _CurrentRowIndex += 1
                            Else
                                AllowNavigate = False
                            End If

                        Case BusinessNavigationDirection.MovePrevious

                            If _CurrentRowIndex - 1 >= 0 Then
                                _CurrentRowIndex -= 1
                            Else
                                AllowNavigate = False
                            End If

                    End Select

                    'If had zero rows, set new index back to -1
                    If Me.Count = 0 Then
                        ' Whatever the direction, an empty table ends at index -1 with navigation
                        ' refused.
                        _CurrentRowIndex = -1
                        AllowNavigate = False
                    End If

                    ' Pulls an index left out of range back onto the last row; an index of 7 in a
                    ' table of 5 rows becomes 4, even when the move itself was refused.
                    If Me.Count > 0 AndAlso _CurrentRowIndex <> -1 Then
                        If (_CurrentRowIndex < 0 OrElse _CurrentRowIndex >= Me.Count) Then
                            _CurrentRowIndex = Me.Count - 1
                        End If
                    End If
                End If

                If AllowNavigate Then

                    'CurrentRowIndex changed successfully

                    'Clear the Error Provider.
                    If _ErrorProvider IsNot Nothing Then
                        _ErrorProvider.Clear()
                    End If

                    'Determine new position
                    If _CurrentRowIndex = 0 Then
                        NewPosition = BusinessNavigatedPosition.First
                    ElseIf _CurrentRowIndex = -1 Then
                        NewPosition = BusinessNavigatedPosition.Empty
                    ElseIf _CurrentRowIndex = Me.Count - 1 Then
                        NewPosition = BusinessNavigatedPosition.Last
                    Else
                        NewPosition = BusinessNavigatedPosition.Middle
                    End If

                Else

                    If _CurrentRowIndex = -1 Then
                        'navigating in an empty data set.
                        NewPosition = BusinessNavigatedPosition.Empty
                    Else
                        'CurrentRowIndex did not change successfully
                        NewPosition = BusinessNavigatedPosition.NavigationError
                    End If
                End If

            End If

            'Filter the child data layers

            If ne Is Nothing OrElse ne.Cancel = False Then
                ' This block also runs when the rules check failed and ne is still Nothing, so
                ' children are filtered and Navigated is raised with NavigationError; only a
                ' cancelled Navigating skips it.
                If _ChildAutoFilterOption = AutoChildFilterOptions.AutoFilterOnNavigate Then
                    FilterChildRecords()
                End If

                'Raise the Navigated event for the parent data layer.
                OnNavigated(New NavigatedEventArgs(NewPosition, _CurrentRowIndex, IsRefill))
            End If

            If ne Is Nothing OrElse ne.Cancel = True Then
                ' Returns False for a failed rules check as well as for a cancel, even though
                ' Navigated was raised in the first case.
                Return False
            Else
                Return AllowNavigate
            End If

        End Function

        ''' <summary>
        ''' Takes a data table with the proper schema and sort order and uses it as the current table.
        ''' </summary>
        ''' <param name="TableToUse">DataTable with the correct schema and sort order to be used as the current data table.</param>
        ''' <remarks>This procedure does not apply the PrimaryKey to the passed in data table.</remarks>
        Private Sub OverwriteCurrentDataTable(ByVal TableToUse As DataTable)
            ' The copy keeps the caller's table separate from the one this object uses.
            ChangeCurrentDataTable(TableToUse.Copy())
        End Sub

        ''' <summary>
        ''' Replaces each child row's foreign key that holds a pre-save primary key value with the
        ''' matching post-save value, in the children's first foreign key field and in the fields
        ''' registered by RegisterForeignKey. A composite primary key throws.
        ''' </summary>
        Private Sub PushDataToChildren()
            Dim RelatedBOs As BusinessLayer
            Dim ptrRow As DataRow
            Dim preSaveIDValue As Integer
            Dim strQuery As String = ""
            Dim foreignKeys As New List(Of ForeignKeyInfo)(_RegisteredForeignKeys)

            If PrimaryKeyFields.Length > 1 Then
                Throw New BusinessLayerException("The PrimaryKeyIsAutoIncremented property on business object [" & Site.Name & "] cannot be set to True because the PrimaryKeyField property contains more than one field.")
            End If

            For Each RelatedBOs In _ChildBusinessObjects
                foreignKeys.Add(New ForeignKeyInfo(RelatedBOs, RelatedBOs._ParentRelationship.ForeignKeyField(0)))
            Next

            For Each fk As ForeignKeyInfo In foreignKeys
                With fk.BusinessObject
                    For preSaveIDValue = 0 To _PrimaryKeyPostPreSaveValues.Count - 1
                        ' The value is quoted as text: with a foreign key field of ParentID and a
                        ' pre-save value of -1, the filter is ParentID='-1'.
                        strQuery = fk.ForeignKeyField & "='" & _PrimaryKeyPostPreSaveValues.PreValue(preSaveIDValue).ToString & "'"
                        ' Select returns an array, so changing the filtered column inside the loop
                        ' does not disturb the enumeration.
                        For Each ptrRow In ._CurrentDataTable.Select(strQuery)
                            ' Rows were found by PreValue; the indexer's value is what gets
                            ' written.
                            ptrRow(fk.ForeignKeyField) = _PrimaryKeyPostPreSaveValues(preSaveIDValue)
                        Next
                    Next
                End With
            Next

            'The children's views filtered on the pre-save values: filter them on the new ones.
            FilterChildRecords()
        End Sub

        Private Sub PushDataToWebControl(ByVal ControlToBind As StrataFrame.UI.Web.IWebBusinessBindable, ByVal Binding As StrataFrame.UI.Web.IWebBinding)
            Try
                ' An ArgumentException triggers one retry after converting the value to the
                ' property type, such as a string for an enum property.
                TypePropertyCache.SetPropertyValue(ControlToBind, Binding.BindingProperty, Me.Item(Binding.BindingField), Binding.BindingFormat)
            Catch ex As ArgumentException
                ' If there was an error setting a property value, then try ObjectConverter in case this is
                ' an enum property that is getting a string value.
                TypePropertyCache.SetPropertyValue(ControlToBind, Binding.BindingProperty, StrataFrame.Data.ObjectConverter.ConvertValue(Me.Item(Binding.BindingField), TypePropertyCache.GetPropertyInfo(ControlToBind, Binding.BindingProperty).PropertyType))
            End Try
        End Sub

        Private Sub RaiseParentFormLoadingEvent() Implements UI.IInitOnFormLoad.RaiseParentFormLoadingEvent
            OnParentFormLoading()
        End Sub

        Private Sub RefreshBoundControls()
            Dim ctrl As UI.Windows.Forms.IBusinessBindable

            ' Only refresh if there are rows
            Dim dataPresent As Boolean = ((_CurrentDataTable IsNot Nothing) AndAlso (Me.Count > 0))

            If _BoundControls IsNot Nothing Then
                For Each ctrl In _BoundControls
                    RefreshControl(ctrl, dataPresent)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Refreshes one bound control: works out field security, then adds, refreshes or removes
        ''' its binding, then sets its editable state.
        ''' </summary>
        Private Sub RefreshControl(ByVal ControlToRefresh As StrataFrame.UI.Windows.Forms.IBusinessBindable, ByVal DataPresent As Boolean)

            Dim ctrl As Control = CType(ControlToRefresh, Control)
            Dim fsArgs As CheckFieldSecurityEventArgsBase
            Dim enableBinding As Boolean = True
            Dim enableEditing As Boolean = True
            Dim blockedMessage As String = String.Empty
            Dim permActionToTake As PermissionAction = PermissionAction.AllowInput

#Region " Check Field Security "
            Try
                ' With a blank BindingField, enableBinding stays True; otherwise it needs an
                ' editing state and a writable property of that name on this object.
                If ControlToRefresh.BindingField.Length > 0 Then
                    'Check and see if the underlying field of the business object is writable.
                    'If the field is not writable, then we want to turn off editing on it.
                    enableBinding = (_EditingState <> BusinessEditingState.NotEditing) AndAlso TypePropertyCache.GetPropertyInfo(Me, ControlToRefresh.BindingField).CanWrite
                End If

                'Check security on binding only if there data present.
                If DataPresent AndAlso ShouldCheckFieldSecurity(ControlToRefresh.BindingField) = True Then
                    'Check to make sure the current user has permissions to view the field

                    Dim permKey As String = GetPermissionKey(ControlToRefresh.BindingField)
                    ' Security is checked only when a row is present, so an empty table never
                    ' raises CheckFieldSecurity.
                    fsArgs = CreateNewFieldSecurityEventArgs(FieldEnums.Item(ControlToRefresh.BindingField), ControlToRefresh.BindingField, permKey, SecurityBasics.CurrentUser.GetPermission(permKey))
                    OnCheckFieldSecurity(fsArgs)

                    permActionToTake = fsArgs.PermissionAction

                    If permActionToTake = PermissionAction.DeniedFull Then
                        Select Case fsArgs.DeniedAction
                            Case DeniedActions.Message
                                If String.IsNullOrEmpty(fsArgs.BlockedMessageOrKey) Then
                                    blockedMessage = SecurityBasics.DefaultBlockedMsg
                                Else
                                    blockedMessage = fsArgs.BlockedMessageOrKey
                                End If
                            Case DeniedActions.Localization
                                If String.IsNullOrEmpty(fsArgs.BlockedMessageOrKey) Then
                                    blockedMessage = UI.Localization.RetrieveTextValue(SecurityBasics.DefaultBlockedMsgKey, SecurityBasics.DefaultBlockedMsg)
                                Else
                                    blockedMessage = UI.Localization.RetrieveTextValue(fsArgs.BlockedMessageOrKey, SecurityBasics.DefaultBlockedMsg)
                                End If
                            Case DeniedActions.Asterisk
                                If String.IsNullOrEmpty(fsArgs.BlockedMessageOrKey) Then
                                    ' Replaces each regex match in the field's text; with a regex
                                    ' of . and a character of *, the value 1234 shows as ****. A
                                    ' BlockedMessageOrKey, when given, is used as the replacement
                                    ' instead.
                                    blockedMessage = Text.RegularExpressions.Regex.Replace(Me.Item(ControlToRefresh.BindingField).ToString, fsArgs.BlockedReplacementRegex, fsArgs.BlockedReplacementChar)
                                Else
                                    blockedMessage = Text.RegularExpressions.Regex.Replace(Me.Item(ControlToRefresh.BindingField).ToString, fsArgs.BlockedReplacementRegex, fsArgs.BlockedMessageOrKey)
                                End If
                        End Select
                    End If

                End If
#End Region

#Region " Refresh Bindings "

                ' The indexer returns Nothing when the control has no binding for this property.
                Dim refreshBinding As Windows.Forms.Binding = ctrl.DataBindings.Item(ControlToRefresh.BindingProperty)
                If refreshBinding IsNot Nothing Then

                    If DataPresent Then
                        Select Case permActionToTake
                            Case PermissionAction.AllowInput
                                RefreshValue(ctrl, ControlToRefresh.BindingProperty)
                            Case PermissionAction.DeniedFull
                                ' The binding is removed before the message is written, so the
                                ' bound value does not replace the message.
                                RemoveBinding(ctrl, ControlToRefresh.BindingProperty)
                                SetBlockedMessage(ctrl, blockedMessage)
                                enableEditing = False
                            Case PermissionAction.DeniedReadOnly
                                RefreshValue(ctrl, ControlToRefresh.BindingProperty)
                                enableEditing = False
                        End Select
                    End If

                End If

                If refreshBinding Is Nothing Then
                    ' A blank BindingField never gets a binding.
                    If DataPresent AndAlso ControlToRefresh.BindingField.Trim.Length > 0 Then

                        Select Case permActionToTake
                            Case PermissionAction.AllowInput
                                AddBinding(ctrl, ControlToRefresh.BindingProperty, ControlToRefresh.BindingField)
                            Case PermissionAction.DeniedFull
                                SetBlockedMessage(ctrl, blockedMessage)
                                enableEditing = False
                            Case PermissionAction.DeniedReadOnly
                                AddBinding(ctrl, ControlToRefresh.BindingProperty, ControlToRefresh.BindingField)
                                enableEditing = False
                        End Select

                    End If

                End If

                'Remove the binding if no data is present
                If Not DataPresent Then
                    ' With no data the control is unbound and treated as not editable.
                    RemoveBinding(ctrl, ControlToRefresh.BindingProperty)
                    enableBinding = False
                End If

#End Region

                ' If this is in the Ignore Editable List, then we don't want to perform
                ' editing state checks.
                If Not (_BindingEditableFieldsToIgnore.Contains(ControlToRefresh.BindingField)) Then
                    ' Reset the control's "Read Only State" 
                    ' according to [ManageSecurityReadOnlyState] && security status of binding field
                    ' according to [ManageUIReadOnlyState] && editing status of binding field 
                    If (_ManageSecurityReadOnlyState AndAlso enableEditing = False) OrElse (_ManageUIReadOnlyState AndAlso ControlToRefresh.IgnoreManageUIReadOnlyState = False AndAlso enableBinding = False) Then
                        ' Made read-only when security denies editing and security state is
                        ' managed, or when the field is not editable and UI state is managed for
                        ' this control.
                        ControlToRefresh.BindingEditable = False
                    ElseIf ControlToRefresh.IgnoreManageUIReadOnlyState = False AndAlso _ManageUIReadOnlyState Then
                        ' When neither condition holds and UI state is managed, editing is allowed
                        ' again; if nothing is managed, BindingEditable is left as it was.
                        ControlToRefresh.BindingEditable = True
                    End If
                End If

            Catch ArgExcep As System.ArgumentException
                ' ArgumentException must stay above the general Exception catch, which would
                ' otherwise take it as well.
                Throw New BusinessLayerException("An error occurred while refreshing the data from field '" & Me.GetType.Name & "." & ControlToRefresh.BindingField & "' to property '" & ControlToRefresh.BindingProperty & "' on control '" & ctrl.Name & ".'  Are you missing FieldPropertyDescriptor for a custom property?", ArgExcep)
            Catch ex As Exception
                Throw New BusinessLayerException("An error occurred while refreshing the data from field '" & Me.GetType.Name & "." & ControlToRefresh.BindingField & "' to property '" & ControlToRefresh.BindingProperty & "' on control '" & ctrl.Name & ".'", ex)
            End Try

        End Sub


        Private Sub RefreshValue(ByVal ControlToRefresh As Control, ByVal PropertyName As String)

            Try
                Dim bndg As Windows.Forms.Binding = ControlToRefresh.DataBindings.Item(PropertyName)
                If bndg.BindingManagerBase IsNot Nothing Then
                    bndg.ReadValue()
                End If

            Catch ArgExcep As System.ArgumentOutOfRangeException
                'This exception is swallowed.
                'It is thrown if you set currentRowIndex to -1 on the data bound control

            Catch ex As Exception
                Throw New BusinessLayerException("An error occurred while refreshing property '" & PropertyName & "' to control '" & ControlToRefresh.Name & "'", ex)
            End Try

        End Sub

        Private Function ShouldCheckFieldSecurity(ByVal FieldName As String) As Boolean
            Select Case _CheckSecurityOnFields
                Case CheckFieldSecurityType.SecureAllFields
                    Return True
                Case CheckFieldSecurityType.NoFieldSecurity
                    Return False
                Case CheckFieldSecurityType.UseFieldPermissionKeysList
                    Return FieldPermissionKeys.ContainsKey(FieldName)
            End Select
            ' Any other setting value falls through to checking security.
            Return True
        End Function

        ''' <summary>
        ''' Gets a validation error associated with a user interface control.
        ''' </summary>
        ''' <param name="ctrl">The user interface control that contains the error.</param>
        ''' <returns>Returns an error message defined by the <see cref="ErrorProvider"/> object. If there is no error 
        ''' provider, an empty string is returned.</returns>
        ''' <seealso cref="ErrorProvider.GetError" />
        ''' <remarks>Avoids the creation of an error provider when nothing is getting returned.</remarks>
        Public Function GetErrorProvider(ByVal ctrl As Control) As String

            If _ErrorProvider Is Nothing Then
                Return String.Empty ' return empty string to avoid calling error provider needlessly
            Else
                Return _ErrorProvider.GetError(ctrl)
            End If

        End Function

        Private Sub RemoveBinding(ByVal ControlToRefresh As Control, ByVal PropertyName As String)

            If ControlToRefresh.DataBindings.Count > 0 Then
                ' Clear removes every binding on the control, not only the one for PropertyName.
                ControlToRefresh.DataBindings.Clear()

                Dim propInfo As System.Reflection.PropertyInfo
                Dim cmb As ComboBox = TryCast(ControlToRefresh, ComboBox)

                If cmb IsNot Nothing Then
                    'clear data bound combobox
                    cmb.Text = String.Empty
                    ' The nested reset runs only when the combo still shows text after Text was
                    ' set empty.
                    If String.IsNullOrEmpty(cmb.Text) = False Then
                        If cmb.DataSource Is Nothing Then
                            'Clear out list control selected values
                            Try
                                cmb.SelectedValue = Nothing
                            Catch ' exception swallowed
                            End Try
                        ElseIf cmb.Items.Count > 0 Then
                            'select the first item
                            Try
                                cmb.SelectedIndex = 0
                            Catch ' exception swallowed
                            End Try
                        End If
                    End If

                Else

                    'clear any other kind of control
                    propInfo = TypePropertyCache.GetPropertyInfo(ControlToRefresh.GetType, PropertyName)
                    ' Other controls get the default value of the bound property's type.
                    propInfo.SetValue(ControlToRefresh, DataBasics.GetSystemTypeDefaultValue(propInfo.PropertyType), Nothing)

                End If

            End If

        End Sub

        Private Sub ResetFieldsToExcludeFromInsert()
            _FieldsToExcludeFromInsert = New String() {}
        End Sub

        Private Sub ResetFieldsToExcludeFromUpdate()
            _FieldsToExcludeFromUpdate = New String() {}
        End Sub

        ''' <summary>
        ''' Clears _IsSavedOnTransaction on each object recorded for this data source and
        ''' transaction, then drops the entry; an unknown key does nothing.
        ''' </summary>
        Private Shared Sub ResetIsSavedOnTransactionFlagOnBusinessObjects(ByVal dsKey As String, ByVal tranKey As String)

            ' Reset the save flags
            Dim savedObjects As List(Of BusinessLayer) = Nothing
            ' The dictionary is shared by all instances, so reading, clearing and removing the
            ' entry happen under one lock.
            SyncLock _BosOnTransaction
                ' Entries are keyed as data source key and transaction key joined by a bar, so
                ' Main and T1 give Main|T1.
                If _BosOnTransaction.TryGetValue(dsKey & "|" & tranKey, savedObjects) Then
                    Dim bo As BusinessLayer
                    For Each bo In savedObjects
                        bo._IsSavedOnTransaction = False
                    Next
                    savedObjects.Clear()
                    _BosOnTransaction.Remove(dsKey & "|" & tranKey)
                End If
            End SyncLock

        End Sub

        Private Sub ResetNavigationPointers()
            'resets the navigation pointers.
            'should be use with care as it could move
            'the current row position

            If Me.Count > 0 Then
                _CurrentRowIndex = 0
            Else
                _CurrentRowIndex = -1
            End If

            SetShowDeletedStatus()

        End Sub

        Private Sub ResetRequiredFields()
            _RequiredFields = New RequiredFieldsCollection
        End Sub

        Private Sub RestoreCurrentDataTableFilter()

            If _ParentBusinessObject IsNot Nothing AndAlso _ParentBusinessObject._ChildAutoFilterOption <> AutoChildFilterOptions.NoAutoFilter Then

                'Only filter if there is an internal parent.  This will prevent grandchildren 
                'that are filtered by external parent from being refiltered.
                _ParentBusinessObject.FilterChildRecords(Me)
            End If
        End Sub

        ''' <summary>
        ''' Reapplies the sort order specified by the user (such as in a DataGrid or DataGridView)
        ''' </summary>
        ''' <remarks>Should only be called after a data fill if UseSortArchive is set to True</remarks>
        Private Sub RestoreCurrentDataTableSort()

            'Only set the sort if it differs from the saved sort, so the view
            'is not needlessly re-sorted

            If _CurrentDataTable.DefaultView.Sort.Equals(_SavedSort, StringComparison.OrdinalIgnoreCase) = False Then
                _CurrentDataTable.DefaultView.Sort = _SavedSort
            End If

        End Sub

        ''' <summary>
        ''' Navigates back to the row SaveCurrentRowIndex saved (or stays on the current row when
        ''' none is saved), on the last row if fewer rows remain, so the bound controls show it.
        ''' ClearSavedIndex forgets the saved row afterwards.
        ''' </summary>
        Private Sub RestoreCurrentRowIndex(ByVal ClearSavedIndex As Boolean)
            Dim rowIndex As Integer = If(_SavedCurrentRowIndex > -1, _SavedCurrentRowIndex, _CurrentRowIndex)

            Navigate(BusinessNavigationDirection.AbsolutePosition, Math.Min(rowIndex, Count - 1), Nothing)

            If ClearSavedIndex Then
                _SavedCurrentRowIndex = -1
            End If
        End Sub

        Private Sub SaveCurrentRowIndex(ByVal OverwritePreviousSave As Boolean)
            'This functionality utilizes the private variables
            'directly to prevent pre value storing in history
            'or event raised.  This is for internal UI usage only.

            If (OverwritePreviousSave AndAlso _SavedCurrentRowIndex > -1) OrElse _SavedCurrentRowIndex = -1 Then
                ' Saves when nothing is saved yet (-1), or when overwriting is asked and something
                ' is saved; a saved 3 survives a call with OverwritePreviousSave False.
                _SavedCurrentRowIndex = _CurrentRowIndex
            End If

        End Sub

        Private Sub SetAutoIncrement(ByVal TableToSet As DataTable)
            Dim CurrentDC As DataColumn

            ' Only a single-field key of one of the numeric types below is made auto-incrementing;
            ' composite keys and other types are left as they are.
            If PrimaryKeyFields.Length = 1 Then
                CurrentDC = TableToSet.Columns(PrimaryKeyFields(0))

                If CurrentDC IsNot Nothing AndAlso _PrimaryKeyIsAutoIncremented = True Then
                    If CurrentDC.DataType Is GetType(Int16) OrElse _
                        CurrentDC.DataType Is GetType(Int32) OrElse _
                        CurrentDC.DataType Is GetType(Int64) OrElse _
                        CurrentDC.DataType Is GetType(Decimal) OrElse _
                        CurrentDC.DataType Is GetType(Double) OrElse _
                        CurrentDC.DataType Is GetType(Single) Then
                        CurrentDC.AutoIncrement = True
                        ' Seed -1 and step -1 give unsaved rows the keys -1, -2, -3 and so on.
                        CurrentDC.AutoIncrementSeed = -1
                        CurrentDC.AutoIncrementStep = -1
                    End If
                End If
            End If
        End Sub

        Private Sub SetBlockedMessage(ByVal ControlToRefresh As Control, ByVal BlockedMessage As String)

            Dim propInfo As System.Reflection.PropertyInfo
            Dim propType As Type

            propInfo = TypePropertyCache.GetPropertyInfo(ControlToRefresh, CType(ControlToRefresh, UI.Windows.Forms.IBusinessBindable).BindingProperty)
            ' String properties show the message; other types get their type's default value.
            If propInfo.PropertyType Is GetType(String) Then
                propInfo.SetValue(ControlToRefresh, BlockedMessage, Nothing)
            Else
                propType = propInfo.PropertyType

                'handle data bound combos
                If ControlToRefresh.GetType.IsSubclassOf(GetType(ComboBox)) AndAlso CType(ControlToRefresh, ComboBox).DataSource IsNot Nothing AndAlso CType(ControlToRefresh, ComboBox).ValueMember.Trim.Length > 0 Then

                    'check the type of the value column
                    If CType(ControlToRefresh, ComboBox).DataSource.GetType Is GetType(DataTable) Then
                        ' For a DataTable source the type of its ValueMember column is used, so
                        ' the default matches the values the combo holds.
                        propType = CType(CType(ControlToRefresh, ComboBox).DataSource, DataTable).Columns.Item(CType(ControlToRefresh, ComboBox).ValueMember).DataType
                    End If

                End If

                If propType Is GetType(System.Object) Then
                    Dim bindInfo As UI.Windows.Forms.IBusinessBindable

                    bindInfo = CType(ControlToRefresh, UI.Windows.Forms.IBusinessBindable)
                    'If no bindingfield, then just use the property type that was checked in the first if statment
                    If bindInfo.BindingField.Trim.Length > 0 AndAlso bindInfo.BusinessObject IsNot Nothing Then
                        ' For an Object property the type of the current row's field value is used
                        ' when both a field and a business object are bound.
                        propType = CType(bindInfo.BusinessObject, Business.BusinessLayer).CurrentRow(bindInfo.BindingField).GetType
                    End If

                End If

                propInfo.SetValue(ControlToRefresh, DataBasics.GetSystemTypeDefaultValue(propType), Nothing)
            End If
        End Sub

        Private Sub SetSharedCurrentRowIndex(ByVal NewIndex As Integer)

            ' A change is judged against _CurrentRowIndexInternal, while the position is worked
            ' out from _CurrentRowIndex.
            Dim IndexChanged As Boolean = (_CurrentRowIndexInternal <> NewIndex)
            Dim NewPosition As BusinessNavigatedPosition

            _CurrentRowIndexInternal = NewIndex

            ' Navigated is raised even when the index is unchanged, reporting Empty or
            ' NavigationError.
            If IndexChanged Then

                'Clear the Error Provider.
                If _ErrorProvider IsNot Nothing Then
                    _ErrorProvider.Clear()
                End If

                'Determine new position
                If _CurrentRowIndex = 0 Then
                    NewPosition = BusinessNavigatedPosition.First
                ElseIf _CurrentRowIndex = -1 Then
                    NewPosition = BusinessNavigatedPosition.Empty
                ElseIf _CurrentRowIndex = Me.Count - 1 Then
                    NewPosition = BusinessNavigatedPosition.Last
                Else
                    NewPosition = BusinessNavigatedPosition.Middle
                End If
            Else
                If _CurrentRowIndex = -1 Then
                    'navigating in an empty data set.
                    NewPosition = BusinessNavigatedPosition.Empty
                Else
                    'CurrentRowIndex did not change successfully
                    NewPosition = BusinessNavigatedPosition.NavigationError
                End If
            End If

            'Raise the navigated event.
            OnNavigated(New NavigatedEventArgs(NewPosition, NewIndex, False))

        End Sub

        Private Sub SetWebControlBlockedMessage(ByVal ControlToBind As StrataFrame.UI.Web.IWebBusinessBindable, ByVal Binding As StrataFrame.UI.Web.IWebBinding, ByVal BlockedMessage As String)
            Dim propInfo As Reflection.PropertyInfo = TypePropertyCache.GetPropertyInfo(ControlToBind.GetType, Binding.BindingProperty)

            If propInfo.PropertyType Is GetType(String) Then
                propInfo.SetValue(ControlToBind, BlockedMessage, Nothing)

            Else
                propInfo.SetValue(ControlToBind, DataBasics.GetSystemTypeDefaultValue(propInfo.PropertyType), Nothing)

            End If

        End Sub

        ''' <summary>
        ''' The Windows Forms designer calls ShouldSerialize methods by name to decide whether to
        ''' persist a property; empty lists are not written.
        ''' </summary>
        Private Function ShouldSerializeFieldsToExcludeFromInsert() As Boolean
            Return _FieldsToExcludeFromInsert.Length > 0
        End Function

        Private Function ShouldSerializeFieldsToExcludeFromUpdate() As Boolean
            Return _FieldsToExcludeFromUpdate.Length > 0
        End Function

        Private Function ShouldSerializeRequiredFields() As Boolean
            Return _RequiredFields.Count > 0
        End Function

        ''' <summary>
        ''' Private method to programmatically update the UI's Error 
        ''' Provider to show/or hide the Broken Rule icon.
        ''' </summary>
        ''' <param name="RaiseCheckedEvent">
        ''' Determines when the BusinessRulesChecked event is raised. 
        ''' Shouldn't be raised on every CheckRulesOnRow call. 
        ''' </param>
        ''' <returns>true or false value to allow or disallow the Cancel action.</returns>
        ''' <remarks>This method has a dual purpose:
        ''' <list type="bullet">
        ''' <description>Set the Error Provider on the UI</description>
        ''' <description>Analyze the responses from BusinessRulesChecked event.</description>
        ''' </list>
        ''' </remarks>
        Private Function ShowBrokenRules(ByVal RaiseCheckedEvent As Boolean) As Boolean

            Dim bndg As UI.Windows.Forms.IBusinessBindable
            Dim CheckedArgs As BusinessRulesCheckedEventArgs = Nothing

            ' The provider is created on first use and cleared on later calls, so only current
            ' errors remain.
            If UseErrorProvider Then
                If _ErrorProvider Is Nothing Then
                    _ErrorProvider = New System.Windows.Forms.ErrorProvider
                    _ErrorProvider.BlinkRate = ErrorProviderBlinkRate
                    _ErrorProvider.BlinkStyle = ErrorProviderBlinkStyle
                    _ErrorProvider.Icon = ErrorProviderIcon
                Else
                    _ErrorProvider.Clear()
                End If

                For Each bndg In _BoundControls
                    ' Broken rules are keyed by row index and field, so only errors on the current
                    ' row are shown.
                    If _BrokenRules.Contains(BrokenRule.GenerateKey(_CurrentRowIndex, bndg.BindingField)) Then
                        _ErrorProvider.SetError(CType(bndg, Control), _BrokenRules.Item(BrokenRule.GenerateKey(_CurrentRowIndex, bndg.BindingField)).Description)
                        _ErrorProvider.SetIconAlignment(CType(bndg, Control), ErrorProviderIconAlignment)
                        _ErrorProvider.SetIconPadding(CType(bndg, Control), ErrorProviderIconPadding)
                    End If
                Next

            End If

            If RaiseCheckedEvent Then
                'Build the collection and raise the event
                Dim oNewCollection As New Dictionary(Of BusinessLayer, BrokenRulesCollection)
                oNewCollection.Add(Me, _BrokenRules)
                ' Passes the broken-rule count for the current row and the count across all rows.
                CheckedArgs = New BusinessRulesCheckedEventArgs(_BrokenRules.CountByRowIndex(_CurrentRowIndex), _BrokenRules.Count, oNewCollection, Me)
                OnBusinessRulesChecked(CheckedArgs)
            End If

            If CheckedArgs IsNot Nothing Then
                ' Only a handler setting IgnoreRulesAndForceSave makes this True; without the
                ' event the result is always False.
                Return CheckedArgs.IgnoreRulesAndForceSave
            Else
                Return False
            End If

        End Function

#End Region

    End Class

End Namespace
