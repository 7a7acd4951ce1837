Imports System.ComponentModel
Imports System.Reflection
Imports System.Collections.Specialized
Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.Collections
Imports VelmeNex.StrataFrame.Reflection
Imports VelmeNex.StrataFrame.Business.Collections
Imports VelmeNex.StrataFrame.Business.Tasks
Imports VelmeNex.StrataFrame.Extensibility

Namespace Business

#Region " Class Header "
    '===================================================================
    ' Class: BusinessLayer
    '-------------------------------------------------------------------
    ' Description:
    ' This class is a base class that all business objects are to
    ' inherit from. It is used to provide common functionality among
    ' all business objects in the framework.
    '==================================================================

#End Region

    Partial Public Class BusinessLayer
        Inherits BusinessLayerBase

#Region " Attributes "

        Private _DeleteSecurityKey As String

        Private _IgnoreDisposeLock As Object

        ''' <summary>
        ''' Each entry pairs a child business object with its foreign key field. There can be
        ''' several entries per child.
        ''' </summary>
        Private _RegisteredForeignKeys As List(Of ForeignKeyInfo)

#End Region

#Region " Methods "

#Region " TransactionRollback "

        Public Shared Sub TransactionRollback(ByVal DataSourceKey As String)
            ' When no key is given, "DEF_TRANS_KEY" is used as the transaction key.
            TransactionRollback(DataSourceKey, DEFAULT_TRANSACTIONKEY)
        End Sub

        ''' <summary>
        ''' The saved flags on business objects are reset before the data layer transaction is
        ''' rolled back.
        ''' </summary>
        Public Shared Sub TransactionRollback(ByVal DataSourceKey As String, ByVal TransactionKey As String)
            'Set all BusinessObjects' IsSaved flags back to true
            ResetIsSavedOnTransactionFlagOnBusinessObjects(DataSourceKey, TransactionKey)

            DataLayer.TransactionRollback(DataSourceKey, TransactionKey)
        End Sub

#End Region

#Region " TransactionBegin "

        ''' <summary>
        ''' Begins a transaction on the data source under the transaction key "DEF_TRANS_KEY".
        ''' </summary>
        Public Shared Sub TransactionBegin(ByVal DataSourceKey As String, ByVal IsoLevel As IsolationLevel)
            TransactionBegin(DataSourceKey, DEFAULT_TRANSACTIONKEY, IsoLevel)
        End Sub

        ''' <summary>
        ''' Begins a transaction on the data source under the transaction key; transactional saves
        ''' with that key run in it until TransactionCommit or TransactionRollback.
        ''' </summary>
        Public Shared Sub TransactionBegin(ByVal DataSourceKey As String, ByVal TransactionKey As String, ByVal IsoLevel As IsolationLevel)
            DataLayer.TransactionBegin(DataSourceKey, TransactionKey, IsoLevel)
        End Sub

#End Region

#Region " TransactionCommit "

        ''' <summary>
        ''' Commits the transaction with the key "DEF_TRANS_KEY".
        ''' </summary>
        Public Shared Sub TransactionCommit(ByVal DataSourceKey As String)
            TransactionCommit(DataSourceKey, DEFAULT_TRANSACTIONKEY)
        End Sub

        ''' <summary>
        ''' Commits the transaction; the rows saved in it are accepted, and the business objects
        ''' saved in it show their own changes again through IsDirty.
        ''' </summary>
        Public Shared Sub TransactionCommit(ByVal DataSourceKey As String, ByVal TransactionKey As String)
            ResetIsSavedOnTransactionFlagOnBusinessObjects(DataSourceKey, TransactionKey)

            DataLayer.TransactionCommit(DataSourceKey, TransactionKey)
        End Sub

#End Region

#Region " IncrementIgnoreDispose "

        Public Sub IncrementIgnoreDispose()
            ' The counter is changed under a lock so that concurrent increments are not lost.
            ' _IgnoreDisposeLock must be set, because SyncLock on Nothing throws.
            SyncLock _IgnoreDisposeLock
                _IgnoreDisposeIterations += 1
            End SyncLock
        End Sub

#End Region

#Region " PauseChangedEvents "

        Public Sub PauseChangedEvents()
            PauseChangedEvents(False)
        End Sub

        ''' <summary>
        ''' With removeAllEvents set, the ListChanged handler is detached as well as flagged. Any
        ''' exception, such as one raised when there is no current table, is swallowed.
        ''' </summary>
        Public Sub PauseChangedEvents(ByVal removeAllEvents As Boolean)
            _AreChangedEventsPaused = True

            If (removeAllEvents) Then
                Try
                    RemoveHandler _CurrentDataTable.DefaultView.ListChanged, AddressOf CurrentView_ListChanged
                Catch
                    'Ignore exceptions.
                End Try
            End If
        End Sub

#End Region

#Region " ResumeChangedEvents "

        Public Sub ResumeChangedEvents()
            ResumeChangedEvents(False)
        End Sub

        ''' <summary>
        ''' restoreEvents should be True only after a PauseChangedEvents(True). Otherwise AddHandler
        ''' subscribes CurrentView_ListChanged a second time.
        ''' </summary>
        Public Sub ResumeChangedEvents(ByVal restoreEvents As Boolean)
            _AreChangedEventsPaused = False
            If (restoreEvents) Then
                AddHandler _CurrentDataTable.DefaultView.ListChanged, AddressOf CurrentView_ListChanged
            End If
            ' The value-changed handlers held back while paused run now, once for each field.
            For Each queued As KeyValuePair(Of String, EventHandler) In _ChangedPropertiesDuringSave.ToList()
                queued.Value.Invoke(GetPropertyDescriptor(queued.Key), EventArgs.Empty)
            Next
            _ChangedPropertiesDuringSave.Clear()
            ' IsDirtyChanged is raised with the current value so that listeners see any changes
            ' made while events were paused.
            OnIsDirtyChanged(IsDirty)
        End Sub

#End Region

#Region " GetPostSavePrimaryKeyValue "

        Public Function GetPostSavePrimaryKeyValue(ByVal PreSavePrimaryKeyValue As Object) As Object
            Dim PostSaveValue As Object = Nothing

            'If the specified PreSave PK exists in the internal PK pre/post saved 
            'values collection, then get the related PostSave PK and return it.
            If (_PrimaryKeyPostPreSaveValues.ContainsPrePkValue(PreSavePrimaryKeyValue)) Then
                PostSaveValue = _PrimaryKeyPostPreSaveValues.GetPostValue(PreSavePrimaryKeyValue)
            End If

            Return PostSaveValue
        End Function

#End Region

#Region " _ReCreateDataLayer "

        Public Sub ReCreateDataLayer()
            ' _DataLayer stores into the WithEvents _InternalDataLayer, so assigning a new instance
            ' moves its event handlers from the old data layer to the new one.
            _DataLayer = DataLayer.Create(Me, SynchronizingObject, False)
        End Sub

#End Region

        Public Overridable Function GetFieldEnumType() As Type
            ' Every derived business object must override this method, otherwise any call fails.
            Throw New NotImplementedException("A class that inherits from BusinessLayer must override the method GetFieldEnumType().")
        End Function

        ''' <summary>
        ''' Adds a row and makes it current. Parent foreign keys are copied in first, and the
        ''' remaining fields are initialized after the row is in the table. It returns False only
        ''' when a BeforeAddNew handler cancels, and in that case no row is added.
        ''' </summary>
        Public Function NewRow() As Boolean
            Dim Successful As Boolean = True
            Dim myDataRow As DataRow
            Dim myRowIndex As Integer
            Dim Index As Integer
            Dim ExcludeFields As New StringCollection

            'Allow the programmer to cancel row addition.
            Dim myBeforeAddNewEA As New BeforeAddNewEventArgs(Me)
            OnBeforeAddNew(myBeforeAddNewEA)

            If Not myBeforeAddNewEA.Cancel Then
                'Get new row, populate primary key, and add row to DataTable.
                myDataRow = _CurrentDataTable.NewRow

                'Populate data value from parent (if exists).
                If _ParentRelationship IsNot Nothing AndAlso _ParentBusinessObject IsNot Nothing Then
                    With _ParentRelationship
                        Try
                            'Populate value from primary key field(s).
                            For Index = 0 To .ForeignKeyField.Length - 1
                                ' The key fields are read from the parent's current row, so the
                                ' parent must be positioned on the intended record before NewRow
                                ' is called. ForeignKeyField and ParentPrimaryKeyField are paired
                                ' by index.
                                myDataRow(.ForeignKeyField(Index)) = _ParentBusinessObject.CurrentRow(.ParentPrimaryKeyField(Index))

                                'Exclude this field from DataBasics.InitializeNewRow().
                                ExcludeFields.Add(_ParentRelationship.ForeignKeyField(Index))
                            Next
                        Catch ex As Exception
                            ' Any failure while copying parent keys, such as a missing column or
                            ' no current parent row, is rethrown as a BusinessLayerException with
                            ' the original as the inner exception.
                            Throw New BusinessLayerException("An error occurred while retrieving the primary key from the parent business object.", ex)
                        End Try
                    End With
                End If

                'Pause any change events. Do because if the following code were to cause
                'a call to OnListChanged, then the IsDirty event will be raised causing
                'the editing state to be changed.
                _AreChangedEventsPaused = True
                ' The row is added while change events are paused, so the ListChanged raised by
                ' Rows.Add and by InitializeNewRow does not change the editing state part way
                ' through.
                _CurrentDataTable.Rows.Add(myDataRow)

                ' When null values are allowed, the new row keeps whatever the column defaults
                ' give it. Otherwise every field except the primary key and parent key fields is
                ' initialized.
                If Not _AllowNullValuesOnNewRow Then
                    For Index = 0 To PrimaryKeyFields.Length - 1
                        ExcludeFields.Add(PrimaryKeyFields(Index))
                    Next

                    DataBasics.InitializeNewRow(myDataRow, ExcludeFields, FieldNativeDbTypes)
                End If

                _AreChangedEventsPaused = False

                'Obtain reference to the new row in the CurrentView and set a few things.
                'Set the RowIndex to the new row.
                For Index = Count - 1 To 0 Step -1
                    'NOTE: For reasons unknown, myDataTable.DefaultView(Index).Row is returned 
                    '       as myDataTable(Index).Row WRONG! This is why we use the DataView.
                    If _CurrentDataTable.DefaultView(Index).Row Is myDataRow Then
                        ' If the view does not show the new row, myRowIndex keeps its initial 0.
                        myRowIndex = Index
                        Exit For
                    End If
                Next
                _CurrentRowIndex = myRowIndex
                'The children follow the new current row.
                FilterChildRecords()

                'Set default values.
                OnSetDefaultValues()

                'Raise the AfterAddNew event.
                OnAfterAddNew(EventArgs.Empty)
            Else
                Successful = False
            End If

            Return Successful
        End Function

#Region " Add "

        ''' <summary>
        ''' Adds a new row and enters the Add editing state. With CheckSecurity, the current user
        ''' needs the AddSecurityKey permission, or SecurityDenied is raised and nothing is added.
        ''' </summary>
        Public Sub Add(ByVal CheckSecurity As Boolean)
            If CheckSecurity AndAlso Not CheckSecurityKey(_AddSecurityKey) Then
                Exit Sub
            End If

            'Remember the row to go back to on Undo.
            SaveCurrentRowIndex(False)
            If NewRow() Then
                _IsAddedRecord = True
                SetEditingState(BusinessEditingState.Add)
            End If
        End Sub

#End Region

#Region " Edit "

        ''' <summary>
        ''' Enters the Edit editing state; with SetDirtyOnEdit the current row counts as changed
        ''' at once. With CheckSecurity, the current user needs the EditSecurityKey permission, or
        ''' SecurityDenied is raised and nothing changes.
        ''' </summary>
        Public Sub Edit(ByVal CheckSecurity As Boolean)
            If CheckSecurity AndAlso Not CheckSecurityKey(_EditSecurityKey) Then
                Exit Sub
            End If

            'Remember the row to go back to on Undo.
            SaveCurrentRowIndex(False)
            If _SetDirtyOnEdit AndAlso Count > 0 AndAlso CurrentRow.RowState = DataRowState.Unchanged Then
                CurrentRow.SetModified()
            End If
            SetEditingState(BusinessEditingState.Edit)
        End Sub

#End Region

#Region " Undo "

        ''' <summary>
        ''' Rows must be counted before RejectChanges. Afterwards, added rows are gone and the other
        ''' rows read as Unchanged, so the count would be lost.
        ''' </summary>
        Public Overridable Sub Undo(ByVal UndoType As BusinessUndoType)
            Dim PreEventArgs As New BeforeSaveUndoEventArgs()
            Dim PostEventArgs As AfterSaveUndoEventArgs
            Dim UndoCount As Integer = 0

            'Do not perform undo logic if table doesn't have any rows.
            If _CurrentDataTable.Rows.Count = 0 Then
                Exit Sub
            End If

            'Do not perform undo logic if giving this object no data to work with.
            If Count = 0 AndAlso UndoType = BusinessUndoType.CurrentRow Then
                Exit Sub
            End If

            'Call BeforeUndo event.
            OnBeforeUndo(PreEventArgs)

            'Exit if programmer has specified to do so using the before Undo event argument.
            If PreEventArgs.Cancel Then
                Exit Sub
            End If

            Select Case UndoType
                Case BusinessUndoType.AllRows
                    'Get a count of how many rows have been modified, added, or deleted.
                    For Each Row As DataRow In _CurrentDataTable.Rows
                        Select Case Row.RowState
                            Case DataRowState.Added, DataRowState.Deleted, DataRowState.Modified
                                UndoCount += 1

                            Case Else
                                'Do nothing for other row states.
                        End Select
                    Next

                    'Undo changes on all rows.
                    _CurrentDataTable.RejectChanges()

                    'Clear all broken rules. No need to set _IsDirty, because IsDirty is always calculated.
                    _BrokenRules.Clear()
                    If _ErrorProvider IsNot Nothing Then _ErrorProvider.Clear()

                ' Every value other than AllRows is treated as an undo of the current row only.
                Case Else
                    'Only undo the work on the current row.
                    If CurrentRow.RowState <> DataRowState.Unchanged Then
                        CurrentRow.RejectChanges()
                        UndoCount = 1
                    End If

                    'Clear all broken rules and related errors only on this row.
                    _BrokenRules.Clear(CurrentRowIndex)
                    If _ErrorProvider IsNot Nothing Then _ErrorProvider.Clear()
            End Select

            ' The before-navigate check is switched off while the index is restored and then
            ' switched back on, so restoring the position is not treated as a user navigation.
            If _CheckCurrentRowBeforeNavigate Then
                _CheckCurrentRowBeforeNavigate = False
                RestoreCurrentRowIndex(True)
                _CheckCurrentRowBeforeNavigate = True
            Else
                RestoreCurrentRowIndex(True)
            End If

            PostEventArgs = New AfterSaveUndoEventArgs(UndoCount)
            OnAfterUndo(PostEventArgs)

            'Set the editing state to Unchanged.
            SetEditingState(BusinessEditingState.Unchanged)
        End Sub

        ''' <summary>
        ''' Rejects changes only on the rows that match undoFilter, using DataTable.Select syntax.
        ''' Other rows keep their changes, so the editing state is reset only when nothing is dirty
        ''' afterwards.
        ''' </summary>
        Public Overridable Sub UndoByFilter(ByVal undoFilter As String)
            Dim PreEventArgs As New BeforeSaveUndoEventArgs()
            Dim PostEventArgs As AfterSaveUndoEventArgs
            Dim undoCount As Integer = 0

            'Do not perform undo logic if table doesn't have any rows.
            If _CurrentDataTable.Rows.Count = 0 Then
                Exit Sub
            End If

            'Call BeforeUndo event.
            OnBeforeUndo(PreEventArgs)

            'Exit if programmer has specified to do so using the before Undo event argument.
            If PreEventArgs.Cancel Then
                Exit Sub
            End If

            'Undo all changes on rows that match the specified filter criteria.
            Dim rows As DataRow() = _CurrentDataTable.Select(undoFilter, "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent Or DataViewRowState.Deleted)

            For Each row As DataRow In rows
                'Undo changes.
                row.RejectChanges()
                undoCount += 1
            Next

            If _CheckCurrentRowBeforeNavigate Then
                _CheckCurrentRowBeforeNavigate = False
                RestoreCurrentRowIndex(True)
                _CheckCurrentRowBeforeNavigate = True
            Else
                RestoreCurrentRowIndex(True)
            End If

            PostEventArgs = New AfterSaveUndoEventArgs(undoCount)
            OnAfterUndo(PostEventArgs)

            ' Rows outside the filter may still be changed. Forcing Unchanged here would hide
            ' those pending edits.
            If Not Me.IsDirty Then
                'Set the editing state to Unchanged.
                SetEditingState(BusinessEditingState.Unchanged)
            End If
        End Sub

        ''' <summary>
        ''' Undoes the changes for a form and returns the rows undone, as AfterUndo reports them
        ''' (none when BeforeUndo cancels).
        ''' </summary>
        Friend Function UndoByForm(ByVal UndoType As BusinessUndoType) As AfterSaveUndoEventArgs
            Dim result As New AfterSaveUndoEventArgs(0)
            Dim afterUndoHandler As AfterUndoEventHandler = Sub(e As AfterSaveUndoEventArgs) result = e

            AddHandler AfterUndo, afterUndoHandler
            Try
                Undo(UndoType)
            Finally
                RemoveHandler AfterUndo, afterUndoHandler
            End Try
            Return result
        End Function

#End Region

#Region " Save "

        ''' <summary>
        ''' Saves the changed rows outside any transaction.
        ''' </summary>
        Public Function Save() As SaveUndoResult
            Return Save(False, "")
        End Function

        ''' <summary>
        ''' Saves the changed rows, in the transaction "DEF_TRANS_KEY" when Transactional is set.
        ''' </summary>
        Public Function Save(ByVal Transactional As Boolean) As SaveUndoResult
            Return Save(Transactional, DEFAULT_TRANSACTIONKEY)
        End Function

        ''' <summary>
        ''' Saves the changed rows. The changed business objects added by AddPreSaveBusinessObject
        ''' are saved first, so their new keys reach this object's foreign keys. Then the rules are
        ''' checked (BrokenRules when one is broken) and the rows are written. The result is Saved
        ''' (also when nothing had changed), Cancel when BeforeSave cancelled, or NotComplete when a
        ''' row failed. A transactional save needs a transaction begun under the key.
        ''' </summary>
        Public Function Save(ByVal Transactional As Boolean, ByVal TransactionKey As String) As SaveUndoResult
            Dim result As SaveUndoResult

            For Each parentBo As BusinessLayer In _DependendUponBOs
                If parentBo.IsDirty Then
                    result = parentBo.Save(Transactional, TransactionKey)
                    If result <> SaveUndoResult.Saved Then
                        Return result
                    End If
                End If
            Next

            If Not CheckRules(True) Then
                Return SaveUndoResult.BrokenRules
            End If

            result = SaveByForm(Transactional, TransactionKey, False).SaveUndoResult
            If result = SaveUndoResult.Saved Then
                SetEditingState(BusinessEditingState.None)
            End If
            Return result
        End Function

#End Region

#Region " SaveByForm "

        ''' <summary>
        ''' Saves the changed rows for a form (through the data layer's Save when FormSave is False),
        ''' after the changed business objects this one depends upon, as Save does; a failed result
        ''' of theirs is returned. Keys the server gave new rows are pushed into the children's
        ''' foreign keys; a transactional save is recorded for its commit or rollback. The result is
        ''' Saved, Cancel when BeforeSave cancelled, or NotComplete when a row failed, which also
        ''' raises ErrorSaving.
        ''' </summary>
        Friend Function SaveByForm(ByVal Transactional As Boolean, ByVal TransactionKey As String, Optional ByVal FormSave As Boolean = True) As SaveByFormResults
            Dim results As SaveByFormResults

            For Each parentBo As BusinessLayer In _DependendUponBOs
                If parentBo.IsDirty Then
                    results = parentBo.SaveByForm(Transactional, TransactionKey, FormSave)
                    If results.SaveUndoResult <> SaveUndoResult.Saved Then
                        Return results
                    End If
                End If
            Next

            ResetPostPrePrimaryKeyValues()
            results = If(FormSave, _DataLayer.SaveByForm(_CurrentDataTable, Transactional, TransactionKey), _DataLayer.Save(_CurrentDataTable, Transactional, TransactionKey))

            'Rows inserted with a temporary key got the server's key: the children take it too.
            If _PrimaryKeyIsAutoIncremented AndAlso _PrimaryKeyPostPreSaveValues.Count > 0 Then
                PushDataToChildren()
            End If

            Select Case results.SaveUndoResult
                Case SaveUndoResult.Saved
                    _SavedCurrentRowIndex = -1
                    If Transactional Then
                        'TransactionCommit and TransactionRollback clear the flag again (ResetIsSavedOnTransactionFlagOnBusinessObjects).
                        Dim transactionEntry As String = _DataSourceKey & "|" & TransactionKey
                        _IsSavedOnTransaction = True
                        SyncLock _BosOnTransaction
                            If Not _BosOnTransaction.ContainsKey(transactionEntry) Then
                                _BosOnTransaction.Add(transactionEntry, New List(Of BusinessLayer))
                            End If
                            _BosOnTransaction(transactionEntry).Add(Me)
                        End SyncLock
                    End If
                Case SaveUndoResult.NotComplete
                    OnErrorSaving(New ErrorSavingEventArgs(results.RowsAffected, results.SaveUndoResult, results.SaveUndoException))
            End Select

            Return results
        End Function

#End Region

#Region " RegisterForeignKey "

        ''' <summary>
        ''' Registering a child adds this object to the child's pre-save list, so this parent saves
        ''' before the child and the child can pick up the parent's saved key.
        ''' </summary>
        Public Sub RegisterForeignKey(ByVal childBusinessObject As BusinessLayer, ByVal fkField As String)
            _RegisteredForeignKeys.Add(New ForeignKeyInfo(childBusinessObject, fkField))

            'Add the child BO's dependency to Parent (this) BO. This ensures that 
            'if the child BO has changes that must be saved the Parent (this) 
            'BO will always be saved first.
            childBusinessObject.AddPreSaveBusinessObject(Me)
        End Sub

#End Region

#Region " UnregisterForeignKey "

        Public Sub UnregisterForeignKey(ByVal bo As BusinessLayer)
            Dim foreignKeysToRemove As New List(Of ForeignKeyInfo)

            ' Matches are gathered first and removed afterwards, because removing from a List
            ' during For Each raises InvalidOperationException. Every registration for bo is
            ' removed, not just the first.
            For Each fk As ForeignKeyInfo In _RegisteredForeignKeys
                If fk.BusinessObject Is bo Then
                    foreignKeysToRemove.Add(fk)
                End If
            Next

            For Each fk As ForeignKeyInfo In foreignKeysToRemove
                _RegisteredForeignKeys.Remove(fk)
            Next

            ' This reverses the save-order dependency added in RegisterForeignKey.
            bo.RemovePreSaveBusinessObject(Me)
        End Sub

#End Region

#Region " RejectChanges "

        ''' <summary>
        ''' Both added and deleted rows are affected, so the view and bound controls are refreshed
        ''' afterwards.
        ''' </summary>
        Public Sub RejectChanges()
            _CurrentDataTable.RejectChanges()

            'Reset collections, display latest record, refresh bound controls.
            ForceNavigatedAndBoundRefresh(False)
        End Sub

#End Region

#Region " Refresh "

        ''' <summary>
        ''' Shows the current row again in the bound controls, raising Navigated.
        ''' </summary>
        Public Sub Refresh()
            ForceNavigatedAndBoundRefresh(False)
        End Sub

#End Region

#Region " GetFieldDescription "

        ''' <summary>
        ''' Get's the field's description attribute and returns its value.
        ''' </summary>
        ''' <param name="FieldName">The name of the field who's description to retrieve.</param>
        ''' <returns>The field name if no description is provided, else its value.</returns>
        Public Overrides Function GetFieldDescription(ByVal FieldName As String) As String
            Dim descr As String

            Try
                ' A missing property makes GetProperty return Nothing, and a property without a
                ' DescriptionAttribute leaves the array empty. Both raise an exception that is
                ' caught below.
                descr = CType(Me.GetType.GetProperty(FieldName).GetCustomAttributes(GetType(DescriptionAttribute), True)(0), DescriptionAttribute).Description.Trim
            Catch ex As Exception
                'Description attribute wasn't found. Return the field name as is.
                descr = FieldName
            End Try

            Return descr
        End Function

#End Region

#Region " Clear "

        ''' <summary>
        ''' Disconnects the privately held DataTable containing the data from
        ''' the internal CurrentDataTable by replacing the data table with a new
        ''' data table. The new table does not contain any rows.
        ''' </summary>
        Public Overridable Sub Clear()
            ' The replacement table has the full schema but no rows, so bound controls keep their
            ' columns.
            Dim myNewTable As New DataTable

            myNewTable.Columns.AddRange(CreateTableSchema())

            ChangeCurrentDataTable(myNewTable)
        End Sub

#End Region

#Region " ClearPreSaveBusinessObjects "

        Public Sub ClearPreSaveBusinessObjects()
            _DependendUponBOs.Clear()
        End Sub

#End Region

#Region " SetShowDeletedStatus "

        ''' <summary>
        ''' Sets the RowStateFilter property of the CurrentDataTable.DefaultView
        ''' object to display all rows based on the ShowDeleted property setting. 
        ''' </summary>
        Public Sub SetShowDeletedStatus()
            'If the setting is to show deleted records and the row state filter is not
            'already showing deleted rows, change it to show all current and deleted rows.
            If (_ShowDeletedRows AndAlso _CurrentDataTable.DefaultView.RowStateFilter <> (DataViewRowState.Unchanged Or DataViewRowState.Added Or DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent)) Then
                _CurrentDataTable.DefaultView.RowStateFilter = DataViewRowState.Unchanged Or DataViewRowState.Added Or DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent

                'If the setting is to hide deleted records and the row state filter is using neagtive logic 
                'or something other than Current Rows (which hides deleted rows) then change it to Current Rows.
            ElseIf (Not ShowDeletedRows AndAlso _CurrentDataTable.DefaultView.RowStateFilter <> DataViewRowState.CurrentRows) Then
                _CurrentDataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows

            End If
        End Sub

#End Region

#Region " Retrieval/Navigation "

#Region " FillDataTable "

        ''' <summary>
        ''' Replaces the current table with the rows the query returns.
        ''' </summary>
        Public Sub FillDataTable(ByVal QueryInfo As QueryInformation)
            ChangeCurrentDataTable(_DataLayer.GetDataTable(QueryInfo, _ReceiveQueryNotifications))
        End Sub

#End Region

#Region " FillByPrimaryKey "

        Public Overloads Sub FillByPrimaryKey(ByVal PrimaryKeyValue As Integer)
            FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, True)
        End Sub

        ''' <summary>
        ''' Keys are queried in batches of 1000. The first batch replaces the current table and
        ''' later batches are appended to it. For example, 2500 keys run three queries of 1000, 1000
        ''' and 500 keys. Exactly 1000 keys run one query inside the loop and none after it. An
        ''' empty array still runs one query with no keys and replaces the table.
        ''' </summary>
        Public Overloads Sub FillByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Integer)
            Dim listOfPK As New List(Of Object)(PrimaryKeyValues.Length)
            Dim i As Integer
            Dim isFirstIteration As Boolean = True
            For i = 0 To PrimaryKeyValues.Length - 1
                listOfPK.Add(PrimaryKeyValues(i))
                'Perform the query after every 1000 keys.
                If (i + 1) Mod 1000 = 0 Then
                    Dim newTable As DataTable = FillOrGetByPrimaryKey(listOfPK.ToArray, False)
                    If isFirstIteration Then
                        'Change/set the table.
                        ChangeCurrentDataTable(newTable)
                    Else
                        AppendToCurrentDataTable(newTable)
                    End If
                    isFirstIteration = False
                    listOfPK.Clear()
                End If
            Next

            'If this is the only iteration or if there are remaining PKs, then
            'perform another query.
            If isFirstIteration OrElse listOfPK.Count > 0 Then
                Dim newTable As DataTable = FillOrGetByPrimaryKey(listOfPK.ToArray, False)
                If isFirstIteration Then
                    'Change/set the table.
                    ChangeCurrentDataTable(newTable)
                Else
                    AppendToCurrentDataTable(newTable)
                End If
            End If
        End Sub

        Public Overloads Sub FillByPrimaryKey(ByVal PrimaryKeyValue As Long)
            FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, True)
        End Sub

        ''' <summary>
        ''' This is the same batching as the Integer overload: a query every 1000 keys, the first
        ''' replacing the table and the rest appended.
        ''' </summary>
        Public Overloads Sub FillByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Long)
            Dim listOfPK As New List(Of Object)(PrimaryKeyValues.Length)
            Dim i As Integer
            Dim isFirstIteration As Boolean = True
            For i = 0 To PrimaryKeyValues.Length - 1
                listOfPK.Add(PrimaryKeyValues(i))
                'Perform the query after every 1000 keys.
                If (i + 1) Mod 1000 = 0 Then
                    Dim newTable As DataTable = FillOrGetByPrimaryKey(listOfPK.ToArray, False)
                    If isFirstIteration Then
                        'Change/set the table.
                        ChangeCurrentDataTable(newTable)
                    Else
                        AppendToCurrentDataTable(newTable)
                    End If
                    isFirstIteration = False
                    listOfPK.Clear()
                End If
            Next

            'If this is the only iteration or if there are remaining PKs, then
            'perform another query.
            If isFirstIteration OrElse listOfPK.Count > 0 Then
                Dim newTable As DataTable = FillOrGetByPrimaryKey(listOfPK.ToArray, False)
                If isFirstIteration Then
                    'Change/set the table.
                    ChangeCurrentDataTable(newTable)
                Else
                    AppendToCurrentDataTable(newTable)
                End If
            End If
        End Sub

        Public Overloads Sub FillByPrimaryKey(ByVal PrimaryKeyValue As System.Guid)
            FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, True)
        End Sub

        ''' <summary>
        ''' Unlike the Integer and Long overloads, this overload does not batch. All Guid keys go to
        ''' one query.
        ''' </summary>
        Public Overloads Sub FillByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As System.Guid)
            Dim listOfPK As New List(Of Object)(PrimaryKeyValues.Length)
            For i As Integer = 0 To PrimaryKeyValues.Length - 1
                listOfPK.Add(PrimaryKeyValues(i))
            Next
            FillOrGetByPrimaryKey(listOfPK.ToArray, True)
        End Sub

        Public Overloads Sub FillByPrimaryKey(ByVal PrimaryKeyValue As Object)
            FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, True)
        End Sub

        Public Overloads Sub FillByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Object)
            FillOrGetByPrimaryKey(PrimaryKeyValues, True)
        End Sub

#End Region

#Region " FillByParent "

        Public Overloads Sub FillByParent()
            'Check to make sure this method can be called with no parameters.
            If _ParentBusinessObject IsNot Nothing Then
                FillByParent(_ParentBusinessObject)
            Else
                ' Without a parent there is no key to fill by, so this fails instead of loading
                ' nothing.
                Throw (New BusinessLayerException("The ParentBusinessObject property must be set before FillByParent can be called with no parameters supplied."))
            End If
        End Sub

        Public Overloads Sub FillByParent(ByVal Parent As BusinessLayer)
            FillOrGetByParent(Parent, True)
        End Sub

#End Region

#Region " FillByParentPrimaryKey "

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParentPrimaryKey As Integer)
            FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, True)
        End Sub

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As Integer)
            Dim key As Integer
            Dim list As New List(Of Object)(ParentPrimaryKeys.Length)
            For Each key In ParentPrimaryKeys
                list.Add(key)
            Next
            FillOrGetByParentPrimaryKey(list.ToArray, True)
        End Sub

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParentPrimaryKey As Long)
            FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, True)
        End Sub

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As Long)
            Dim key As Long
            Dim list As New List(Of Object)(ParentPrimaryKeys.Length)
            For Each key In ParentPrimaryKeys
                list.Add(key)
            Next
            FillOrGetByParentPrimaryKey(list.ToArray, True)
        End Sub

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParentPrimaryKey As System.Guid)
            FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, True)
        End Sub

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As System.Guid)
            Dim key As System.Guid
            Dim list As New List(Of Object)(ParentPrimaryKeys.Length)
            For Each key In ParentPrimaryKeys
                list.Add(key)
            Next
            FillOrGetByParentPrimaryKey(list.ToArray, True)
        End Sub

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParentPrimaryKey As Object)
            FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, True)
        End Sub

        Public Overloads Sub FillByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As Object)
            FillOrGetByParentPrimaryKey(ParentPrimaryKeys, True)
        End Sub

#End Region

#Region " GetByPrimaryKey "

        Public Overloads Function GetByPrimaryKey(ByVal PrimaryKeyValue As Integer) As DataTable
            Return FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, False)
        End Function

        Public Overloads Function GetByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Integer) As DataTable
            Dim listOfPK As New List(Of Object)(PrimaryKeyValues.Length)
            For i As Integer = 0 To PrimaryKeyValues.Length - 1
                listOfPK.Add(PrimaryKeyValues(i))
            Next
            Return FillOrGetByPrimaryKey(listOfPK.ToArray, False)
        End Function

        Public Overloads Function GetByPrimaryKey(ByVal PrimaryKeyValue As Long) As DataTable
            Return FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, False)
        End Function

        Public Overloads Function GetByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Long) As DataTable
            Dim listOfPK As New List(Of Object)(PrimaryKeyValues.Length)
            For i As Integer = 0 To PrimaryKeyValues.Length - 1
                listOfPK.Add(PrimaryKeyValues(i))
            Next
            Return FillOrGetByPrimaryKey(listOfPK.ToArray, False)
        End Function

        Public Overloads Function GetByPrimaryKey(ByVal PrimaryKeyValue As System.Guid) As DataTable
            Return FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, False)
        End Function

        Public Overloads Function GetByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As System.Guid) As DataTable
            Dim listOfPK As New List(Of Object)(PrimaryKeyValues.Length)
            For i As Integer = 0 To PrimaryKeyValues.Length - 1
                listOfPK.Add(PrimaryKeyValues(i))
            Next
            Return FillOrGetByPrimaryKey(listOfPK.ToArray, False)
        End Function

        Public Overloads Function GetByPrimaryKey(ByVal PrimaryKeyValue As Object) As DataTable
            Return FillOrGetByPrimaryKey(New Object() {PrimaryKeyValue}, False)
        End Function

        Public Overloads Function GetByPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Object) As DataTable
            Return FillOrGetByPrimaryKey(PrimaryKeyValues, False)
        End Function

#End Region

#Region " GetByParent "

        Public Overloads Function GetByParent() As DataTable
            'Check to make sure this method can be called with no parameters.
            If _ParentBusinessObject IsNot Nothing Then
                Return GetByParent(_ParentBusinessObject)
            Else
                Throw (New BusinessLayerException("The ParentBusinessObject property must be set before GetByParent() can be called with no parameters supplied."))
            End If
        End Function

        Public Overloads Function GetByParent(ByVal Parent As BusinessLayer) As DataTable
            Return FillOrGetByParent(Parent, False)
        End Function

#End Region

#Region " GetByParentPrimaryKey "

        Public Overloads Function GetByParentPrimaryKey(ByVal ParentPrimaryKey As Integer) As DataTable
            Return FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, False)
        End Function

        Public Overloads Function GetByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As Integer) As DataTable
            Dim key As Integer
            Dim list As New List(Of Object)(ParentPrimaryKeys.Length)
            For Each key In ParentPrimaryKeys
                list.Add(key)
            Next
            Return FillOrGetByParentPrimaryKey(list.ToArray, False)
        End Function

        Public Overloads Function GetByParentPrimaryKey(ByVal ParentPrimaryKey As Long) As DataTable
            Return FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, False)
        End Function

        Public Overloads Function GetByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As Long) As DataTable
            Dim key As Long
            Dim list As New List(Of Object)(ParentPrimaryKeys.Length)
            For Each key In ParentPrimaryKeys
                list.Add(key)
            Next
            Return FillOrGetByParentPrimaryKey(list.ToArray, False)
        End Function

        Public Overloads Function GetByParentPrimaryKey(ByVal ParentPrimaryKey As System.Guid) As DataTable
            Return FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, False)
        End Function

        Public Overloads Function GetByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As System.Guid) As DataTable
            Dim key As System.Guid
            Dim list As New List(Of Object)(ParentPrimaryKeys.Length)
            For Each key In ParentPrimaryKeys
                list.Add(key)
            Next
            Return FillOrGetByParentPrimaryKey(list.ToArray, False)
        End Function

        Public Overloads Function GetByParentPrimaryKey(ByVal ParentPrimaryKey As Object) As DataTable
            Return FillOrGetByParentPrimaryKey(New Object() {ParentPrimaryKey}, False)
        End Function

        Public Overloads Function GetByParentPrimaryKey(ByVal ParamArray ParentPrimaryKeys() As Object) As DataTable
            Return FillOrGetByParentPrimaryKey(ParentPrimaryKeys, False)
        End Function

#End Region

#End Region

#Region " DeleteByPrimaryKey "

        Public Overridable Function DeleteByPrimaryKey(ByVal PrimaryKeyValue As Integer) As Integer
            Return DeleteByPrimaryKey(New PrimaryKeyValue(New Object() {PrimaryKeyValue}))
        End Function

        Public Overridable Function DeleteByPrimaryKey(ByVal PrimaryKeyValue As Long) As Integer
            Return DeleteByPrimaryKey(New PrimaryKeyValue(New Object() {PrimaryKeyValue}))
        End Function

        Public Overridable Function DeleteByPrimaryKey(ByVal PrimaryKeyValue As System.Guid) As Integer
            Return DeleteByPrimaryKey(New PrimaryKeyValue(New Object() {PrimaryKeyValue}))
        End Function

        Public Overridable Function DeleteByPrimaryKey(ByVal ParamArray CompoundPK() As Object) As Integer
            Return DeleteByPrimaryKey(New PrimaryKeyValue(CompoundPK))
        End Function

#End Region

#Region " DeleteCurrentRow "

        Public Overridable Function DeleteCurrentRow() As Integer
            Return DeleteCurrentRow(True, True)
        End Function

        Public Overridable Function DeleteCurrentRow(ByVal OnlyMarkAsDeleted As Boolean) As Integer
            Return DeleteCurrentRow(False, OnlyMarkAsDeleted)
        End Function

        ''' <summary>
        ''' Security is checked only when CheckSecurity is True. DeleteCurrentRow() checks it, while
        ''' DeleteCurrentRow(OnlyMarkAsDeleted) skips it.
        ''' </summary>
        Public Overridable Function DeleteCurrentRow(ByVal CheckSecurity As Boolean, ByVal OnlyMarkAsDeleted As Boolean) As Integer
            Dim canDelete As Boolean = True
            Dim RowsDeleted As Integer = 0
            Dim PermissionInfo As CheckSecurityEventArgs = Nothing
            Dim CurrentRowState As DataRowState
            Dim BeforeEventArgs As New BeforeDeleteEventArgs(Me)

            If CheckSecurity Then
                'Check delete permission settings.
                PermissionInfo = New CheckSecurityEventArgs(_DeleteSecurityKey)
                OnCheckSecurity(PermissionInfo)
                canDelete = (PermissionInfo.PermissionInfo.Action = Security.PermissionAction.Allow)
            End If

            If canDelete Then
                'Raise the before delete event.
                OnBeforeDelete(BeforeEventArgs)

                'Exit this method if the event was cancelled.
                If BeforeEventArgs.Cancel Then Return RowsDeleted

                ' The row state is captured before the child records are deleted, because deleting
                ' children can change the row collection.
                CurrentRowState = CurrentRow.RowState
                Dim rowCount As Integer = Count
                'Delete any child records.
                If _ChildBusinessObjects.Count > 0 Then
                    ' Children are deleted before the parent, so child rows never outlive the
                    ' parent record they point to.
                    DeleteChildRecords(OnlyMarkAsDeleted)
                End If
                'Mark the current record as deleted or remove it from the collection, depending on the current row state.
                If CurrentRowState <> DataRowState.Added AndAlso Not OnlyMarkAsDeleted Then
                    RowsDeleted = DeleteByPrimaryKey(GetPrimaryKeyValue(CurrentRow))
                Else
                    CurrentRow.Delete()
                    RowsDeleted = 1
                End If

                Dim AfterEventArgs As New AfterDeleteEventArgs(Me, RowsDeleted)
                OnAfterDelete(AfterEventArgs)

                'Refresh any collections.
                If (rowCount <> Count) Then
                    ForceNavigatedAndBoundRefresh(False)
                End If

                'If there are no more records in this collection, then reset the editing state.
                If Count = 0 Then
                    SetEditingState(BusinessEditingState.Unchanged)
                Else
                    'There is still at least 1 record to display, so force the editing state to stay the same.
                    SetEditingState(_EditingState)
                End If
            Else
                ' This branch is reached only when CheckSecurity was True, so PermissionInfo is
                ' always set here.
                OnSecurityDenied(New SecurityDeniedEventArgs(_DeleteSecurityKey, PermissionInfo.PermissionInfo))
            End If

            Return RowsDeleted
        End Function

#End Region

#Region " Navigate "

        Public Function Navigate(ByVal Direction As BusinessNavigationDirection) As Boolean
            Return Navigate(Direction, 0, Nothing)
        End Function

        ''' <summary>
        ''' Moves the current record pointer to the row indicated by the supplied primary key value(s)
        ''' and fires the Navigate event.
        ''' </summary>
        ''' <param name="PrimaryKeyValues">Value(s) of the primary key to search for.</param>
        ''' <returns>True if the record exists and the current record pointer was moved; false, otherwise.</returns>
        Public Function NavigateToPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Object) As Boolean
            Return Navigate(BusinessNavigationDirection.ByPrimaryKey, 0, PrimaryKeyValues)
        End Function

        Public Function Navigate(ByVal Direction As BusinessNavigationDirection, ByVal AbsoluteIndex As Integer) As Boolean
            Return Navigate(Direction, AbsoluteIndex, Nothing)
        End Function

#End Region

#Region " FilterChildRecords() "

        Public Sub FilterChildRecords()
            FilterChildRecords(Nothing)
        End Sub

#End Region

#End Region

#Region " Navigation "

#Region " SeekToPrimaryKey "

        ''' <summary>
        ''' Searches for the specified primary key value and returns a boolean value indicating
        ''' whether the record exists.
        ''' </summary>
        ''' <param name="PKValue">Primary key value to find.</param>
        ''' <returns>True if primary key exists; false otherwise.</returns>
        ''' <remarks>This method finds the first occurance of a record with the provided primary
        ''' key value. It does not pay attention to any sort settings; it searches via a linear
        ''' search. If a collection is sorted by name, and there are duplicate names, a provided
        ''' name will likely find the 1st occurance of the provided name, instead of the occurance
        ''' conforming to alphabetical order by name. In other words it may not properly maintain sort order.</remarks>
        Public Function SeekToPrimaryKey(ByVal PKValue As PrimaryKeyValue) As Boolean
            Return SeekToPrimaryKey(PKValue.GetValues)
        End Function

        ''' <summary>
        ''' Searches for the specified primary key value and returns a boolean value indicating
        ''' whether the record exists.
        ''' </summary>
        ''' <param name="PrimaryKeyValues">Value(s) of the primary key to find.</param>
        ''' <returns>True if primary key exists; false otherwise.</returns>
        ''' <remarks>This method finds the first occurance of a record with the provided primary
        ''' key value. It does not pay attention to any sort settings; it searches via a linear
        ''' search. If a collection is sorted by name, and there are duplicate names, a provided
        ''' name will likely find the 1st occurance of the provided name, instead of the occurance
        ''' conforming to alphabetical order by name. In other words it may not properly maintain sort order.</remarks>
        Public Function SeekToPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Object) As Boolean
            Dim Exists As Boolean
            Dim Index As Integer

            Exists = False
            Index = GetIndexOfPrimaryKey(PrimaryKeyValues)

            ' An index of -1 means the key was not found. The current row index is then left
            ' unchanged.
            If Index > -1 Then
                _CurrentRowIndex = Index
                Exists = True
            Else
                Exists = False
            End If

            Return Exists
        End Function

#End Region

#Region " MoveAbsolute "

        Public Function MoveAbsolute(ByVal Index As Integer) As Boolean
            Dim Exists As Boolean

            Exists = False

            ' Indexes outside 0 to Count - 1 return False and leave the current row unchanged.
            If (Index >= 0 AndAlso Index <= Count - 1) Then
                _CurrentRowIndex = Index
                OnCurrentRowIndexMoved()
                Exists = True
            End If

            Return Exists
        End Function

#End Region

#Region " MoveFirst "

        Public Function MoveFirst() As Boolean
            Dim Exists As Boolean

            ' With an empty view this returns False and leaves the current row index unchanged.
            If Count > 0 Then
                Exists = True
                _CurrentRowIndex = 0
            End If

            Return Exists
        End Function

#End Region

#Region " MoveNext "

        Public Function MoveNext() As Boolean
            Dim Exists As Boolean

            Exists = False

            ' On the last row, or with an empty view, this returns False without moving.
            If _CurrentRowIndex < Count - 1 Then
                Exists = True
                _CurrentRowIndex += 1
            End If

            Return Exists
        End Function

#End Region

#Region " MovePrevious "

        Public Function MovePrevious() As Boolean
            Dim Exists As Boolean

            Exists = False

            ' On the first row this returns False without moving.
            If _CurrentRowIndex > 0 Then
                Exists = True
                _CurrentRowIndex -= 1
            End If

            Return Exists
        End Function

#End Region

#Region " MoveLast "

        Public Function MoveLast() As Boolean
            Dim Exists As Boolean

            Exists = False

            If Count > 0 Then
                Exists = True
                _CurrentRowIndex = Count - 1
            End If

            Return Exists
        End Function

#End Region

#End Region

#Region " Seek "

        ''' <summary>
        ''' Searches for the specified WHERE criteria and returns a boolean value indicating
        ''' whether the criteria exists.
        ''' </summary>
        ''' <param name="WhereClause">SQL WHERE criteria to find.</param>
        ''' <returns>True, if criteria exists: false otherwise.</returns>
        ''' <remarks>This method uses an underlying DataTable's Select() method which is not 
        ''' the best and fastest searching implementation. It takes into account the current
        ''' Filter, Sort and RowStateFilter of the view. If it is hiding deleted rows, then this
        ''' method will have the same behavior.</remarks>
        Public Function Seek(ByVal WhereClause As String) As Boolean
            Dim Rows() As DataRow
            Dim FoundRow As DataRow
            Dim SearchTable As DataTable
            Dim foundInDataStore As Boolean

            SearchTable = _CurrentDataTable

            If (Not String.IsNullOrEmpty(Filter)) Then
                ' Passing the view's Sort and RowStateFilter makes Rows(0) the first match in view
                ' order.
                Rows = SearchTable.Select("(" & Filter & ") AND (" & WhereClause & ")", SearchTable.DefaultView.Sort, SearchTable.DefaultView.RowStateFilter)
            Else
                Rows = SearchTable.Select(WhereClause, SearchTable.DefaultView.Sort, SearchTable.DefaultView.RowStateFilter)
            End If

            If Rows.Length = 0 Then
                foundInDataStore = False
            Else
                FoundRow = Rows(0)

                ' Select returns table rows, so the match is mapped back to its position in the
                ' view. If no row matches, the current row index is left unchanged.
                For Index As Integer = 0 To Count - 1
                    If FoundRow Is _CurrentDataTable.DefaultView(Index).Row Then
                        _CurrentRowIndex = Index
                        foundInDataStore = True
                        Exit For
                    End If
                Next
            End If

            Return foundInDataStore
        End Function

#End Region

#Region " AddPreSaveBusinessObject "

        ''' <summary>
        ''' Duplicates are skipped, so registering the same parent more than once still leaves a
        ''' single save-order entry.
        ''' </summary>
        Public Sub AddPreSaveBusinessObject(ByVal parentBo As BusinessLayer)
            If Not _DependendUponBOs.Contains(parentBo) Then
                _DependendUponBOs.Add(parentBo)
            End If
        End Sub

#End Region

#Region " RemovePreSaveBusinessObject "

        ''' <summary>
        ''' Removes a business object from the ones saved before this one.
        ''' </summary>
        Public Sub RemovePreSaveBusinessObject(ByVal parentBo As BusinessLayer)
            _DependendUponBOs.Remove(parentBo)
        End Sub

#End Region

#Region " AddToListOfBoundControls "

        ''' <summary>
        ''' A control is listed by only one business object at a time, so it is first removed from
        ''' the list of the object it is bound to now. If that object is this one, the
        ''' remove-then-add keeps a single entry. Control.BusinessObject must be a BusinessLayer or
        ''' the DirectCast throws.
        ''' </summary>
        Public Overrides Sub AddToListOfBoundControls(ByVal Control As StrataFrame.UI.Windows.Forms.IBusinessBindable)
            If Control.BusinessObject IsNot Nothing Then
                DirectCast(Control.BusinessObject, BusinessLayer).BoundControls.Remove(Control)
            End If
            _BoundControls.Add(Control)
        End Sub

        Public Overrides Sub RemoveFromListOfBoundControls(ByVal Control As StrataFrame.UI.Windows.Forms.IBusinessBindable)
            _BoundControls.Remove(Control)
        End Sub

#End Region

    End Class

End Namespace
