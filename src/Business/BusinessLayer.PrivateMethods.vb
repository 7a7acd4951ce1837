Option Strict On

#Region "&  Imports  &"
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.UI.Web
Imports VelmeNex.StrataFrame.Security
#End Region 'Imports

Namespace Business

    Partial Public Class BusinessLayer
        Inherits BusinessLayerBase
        Implements UI.IInitOnFormLoad, ICustomTypeDescriptor, ISerializable, IDataErrorInfo, IEditableObject

#Region "&  Variables  &"
#Region "''''''''']  Private  [''''''''''"

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Parent/Child Relationships

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Linked Controls
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private _DependendUponBOs As BusinessObjectCollection

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   DataTable Tracking
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private _InternalCurrentDataTable As DataTable
        ''' <summary>
        ''' Shared by every BusinessLayer instance, so cleanup must remove this object's references
        ''' from it.
        ''' </summary>
        Private Shared _SharedTables As New SharedDataTableCollection

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Notifications
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private _PropertyChangedHandlers As Dictionary(Of String, EventHandler)

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   State Tracking
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private _AreChangedEventsPaused As Boolean

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Validation Rules

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Other
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private _ChangedPropertiesDuringSave As Dictionary(Of String, EventHandler)

#End Region '[Private]
#End Region 'Variables

#Region "&  Methods  &"

#Region "''''''''']  Private  [''''''''''"
#Region "[Methods]"

        Private Sub AppendToCurrentDataTable(ByVal TableToAppend As DataTable)
            For Each currentSourceRow As DataRow In TableToAppend.Rows

                ' This relies on NewRow leaving the added row as CurrentRow. Only columns whose
                ' names exist in both tables are copied, and the rest keep the values NewRow gave
                ' them.
                Me.NewRow()
                For Each col As DataColumn In Me._CurrentDataTable.Columns
                    If TableToAppend.Columns.Contains(col.ColumnName) Then
                        Me.CurrentRow(col) = currentSourceRow(col.ColumnName)
                    End If
                Next col

                'Don't mark the row as dirty
                Me.CurrentRow.AcceptChanges()
            Next currentSourceRow
        End Sub

        Private Sub ChangeCurrentDataTable(ByVal NewTable As DataTable)
            Me.ChangeCurrentDataTable(NewTable, True)
        End Sub

        Private Sub ChangeCurrentDataTable(ByVal NewTable As DataTable, ByVal AcceptChanges As Boolean)
            Me.ChangeCurrentDataTable(NewTable, AcceptChanges, False)
        End Sub

        ''' <summary>
        ''' The shorter overloads default to AcceptChanges True and IsSharedTable False.
        ''' </summary>
        Private Sub ChangeCurrentDataTable(ByVal NewTable As DataTable, ByVal AcceptChanges As Boolean, ByVal IsSharedTable As Boolean)

            ' A shared table is left alive because other business objects still use it.
            If IsSharedTable = False Then
                'Dispose of the old table
                Me._CurrentDataTable.Dispose()
            End If

            'Remove ListChanged handler
            Try
                ' Detaching keeps the old view's list changes from reaching this object. A failure
                ' here is ignored so the swap still goes ahead.
                RemoveHandler Me._CurrentDataTable.DefaultView.ListChanged, AddressOf Me.CurrentView_ListChanged
            Catch
            End Try

            'Put the new DataTable in place and setup the handler
            Me._CurrentDataTable(IsSharedTable) = NewTable
            AddHandler Me._CurrentDataTable.DefaultView.ListChanged, AddressOf Me.CurrentView_ListChanged

            ' Accepting changes marks freshly loaded rows Unchanged, so they are not saved as
            ' inserts and IsDirty reports False below.
            If AcceptChanges = True Then DataLayer.AcceptChangesOnTable(Me._CurrentDataTable)

            ' A shared table keeps its existing name, auto-increment, sort and filter. Only a
            ' table owned by this object is set up again.
            If IsSharedTable = False Then
                'Set the table name
                Me._CurrentDataTable.TableName = Me.TableName

                'Set auto-increment fields
                SetAutoIncrement(Me._CurrentDataTable)

                ' Sort and filter sit on the DefaultView of the old table, so they must be applied
                ' again to the new one.
                Me.RestoreCurrentDataTableSort()
                Me.RestoreCurrentDataTableFilter()
            End If

            'Reset the navigation pointers
            Me.ResetNavigationPointers()

            'Reset the editing state - we just refilled so it is in a certain state
            Me.SetEditingState(BusinessEditingState.None, False)

            'Notify child controls
            Me.OnCurrentDataTableRefilled()

            'Notify child controls
            Me.OnIsDirtyChanged(Me.IsDirty)
        End Sub

        Private Function ChangesExistOnCurrentDataTable() As Boolean
            Dim changesExist As Boolean = False
            ' Rows in the Added, Deleted or ModifiedCurrent state count as changes, so a pending
            ' delete makes this True even though the row no longer shows in the default view.
            Dim drsRows() As DataRow = Me._CurrentDataTable.Select("", "", DataViewRowState.Added Or DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent)

            If drsRows.Length > 0 Then
                changesExist = True
            End If

            Return changesExist
        End Function

        Private Function CheckRequiredFields() As Boolean
            Dim isValid As Boolean = True
            Dim currentRF As RequiredField
            Dim markBroken As Boolean = False

            ' There is no early exit, so every failing field gets its own broken rule.
            For Each currentRF In Me._RequiredFields

                markBroken = False

                Select Case currentRF.FieldType

                    Case SqlDbType.Text
                        ' A text value made only of whitespace counts as empty.
                        If CStr(Me.Item(currentRF.FieldName)).Trim.Length = 0 Then
                            isValid = False
                            markBroken = True
                        End If

                    Case SqlDbType.Bit
                        ' A required bit field is broken whenever it is False, so it must be True
                        ' to pass.
                        If CBool(Me.Item(currentRF.FieldName)) = False Then
                            isValid = False
                            markBroken = True
                        End If

                    Case SqlDbType.Int, SqlDbType.BigInt, SqlDbType.TinyInt, SqlDbType.SmallInt
                        ' Zero counts as missing for every integer type. CLng widens all four
                        ' without loss.
                        If CLng(Me.Item(currentRF.FieldName)) = 0 Then
                            isValid = False
                            markBroken = True
                        End If

                    Case SqlDbType.DateTime, SqlDbType.SmallDateTime
                        Dim dtm As Date = CDate(Me.Item(currentRF.FieldName))

                        ' Any date before 1 January 1800, including the zero Date value, counts as
                        ' unset.
                        If dtm.CompareTo(New Date(1800, 1, 1)) < 0 Then
                            isValid = False
                            markBroken = True
                        End If

                    Case SqlDbType.Decimal
                        If CDec(Me.Item(currentRF.FieldName)) = 0D Then
                            isValid = False
                            markBroken = True
                        End If

                    Case SqlDbType.UniqueIdentifier
                        If CType(Me.Item(currentRF.FieldName), Guid) = Guid.Empty Then
                            isValid = False
                            markBroken = True
                        End If

                    ' Other types are checked only for DBNull. Any exception from the check leaves
                    ' the field treated as filled.
                    Case Else
                        'If this field is not currently recognized as a required
                        'field type, just try the IsNull method on the row
                        Try
                            If Me.CurrentRow.IsNull(currentRF.FieldName) Then
                                isValid = False
                                markBroken = True
                            End If
                        Catch ex As Exception

                        End Try
                End Select

                If markBroken = True Then
                    ' The rule records the current row index, so only the current row is checked.
                    Me._BrokenRules.Add(New BrokenRule(currentRF.FieldName, Me.ErrorProviderRequiredFieldDesc, Me._CurrentRowIndex))
                End If
            Next

            Return isValid
        End Function

        ''' <summary>
        ''' Raises CheckSecurity for the permission key and returns whether the current user is
        ''' allowed; if not, SecurityDenied is raised.
        ''' </summary>
        Private Function CheckSecurityKey(ByVal PermissionKey As String) As Boolean
            Dim securityArgs As New CheckSecurityEventArgs(PermissionKey)
            Me.OnCheckSecurity(securityArgs)

            If securityArgs.PermissionInfo.Action = PermissionAction.Allow Then
                Return True
            End If
            Me.OnSecurityDenied(New SecurityDeniedEventArgs(PermissionKey, securityArgs.PermissionInfo))
            Return False
        End Function

        Private Sub ClearWebControl(ByVal ControlToBind As IWebBusinessBindable, ByVal Binding As IWebBinding)
            Dim tempPI As PropertyInfo = TypePropertyCache.GetPropertyInfo(ControlToBind.GetType, Binding.BindingProperty)

            Try
                ' The bound property is reset to its type's default. If that fails, a DropDownList
                ' or a type derived from it gets SelectedIndex 0 instead.
                tempPI.SetValue(ControlToBind, DataBasics.GetSystemTypeDefaultValue(tempPI.PropertyType), Nothing)
            Catch ex As Exception
                Dim ct As Type

                'First, try to make sure that DropDownLists are handled
                ct = ControlToBind.GetType
                ' Base types are walked so that subclasses are matched by the type name
                ' DropDownList.
                Do Until ct Is Nothing
                    If ct.Name = "DropDownList" Then
                        Dim pi As PropertyInfo = TypePropertyCache.GetPropertyInfo(ControlToBind.GetType, "SelectedIndex")
                        pi.SetValue(ControlToBind, 0, Nothing)
                        Return
                    Else
                        ct = ct.BaseType
                    End If
                Loop

                ' A bare Throw rethrows the original exception with its stack trace.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Any exception ends the cleanup silently, and the steps after the failing one do not run.
        ''' </summary>
        Private Sub CleanUp()
            Try
                ' Change events are paused so that detaching the parent and the children does not
                ' fire property-changed handlers during teardown.
                Me._AreChangedEventsPaused = True

                'Remove relationship to parent business object
                If Not Me.ParentBusinessObject Is Nothing Then
                    Me.ParentBusinessObject = Nothing
                End If

                'Reset parent business object to Nothing for any child business objects
                Dim childBOs As New List(Of BusinessLayer)(Me._ChildBusinessObjects)
                ' A copy is walked so the loop still works if clearing a child's parent changes
                ' the child list.
                For Each currentCBO As BusinessLayer In childBOs
                    currentCBO.ParentBusinessObject = Nothing
                Next

                'Remove any references to the tracking of this business object on shared tables
                _SharedTables.RemoveReferencesToBusinessObject(Me)

                'Only dispose of the table if it is not shared
                If _SharedDataTableKey.Length = 0 Then
                    'Dispose of the DataTable
                    _CurrentDataTable.Dispose()
                End If

                'Reclaim expensive resources
                If Not Me._InternalDataLayer Is Nothing Then
                    Me._InternalDataLayer.Dispose()
                    ' Set to Nothing so a second cleanup does not dispose the data layer again.
                    Me._InternalDataLayer = Nothing
                End If

                If Not Me._DependendUponBOs Is Nothing Then
                    Me._DependendUponBOs.Clear()
                    Me._DependendUponBOs = Nothing
                End If
            Catch ex As Exception

            End Try
        End Sub

        Private Sub CreateDataLayer()
            'Set internal DataLayer
            Me._InternalDataLayer = DataLayer.Create(Me, Me._SyncObject, False)
        End Sub

        ''' <summary>
        ''' Creates the table that is built up behind the scenes
        ''' </summary>
        Private Sub CreateInternalTable()
            ' Columns come from CreateTableSchema, so this table has the same shape as the tables
            ' the queries return.
            Me._InternalCurrentDataTable = New DataTable()

            'Add the columns to the internal table so all of our data is in there and working right.
            Me._InternalCurrentDataTable.Columns.AddRange(Me.CreateTableSchema())

            'Set the table name
            Me._InternalCurrentDataTable.TableName = Me.TableName

            'Set auto-increment fields
            SetAutoIncrement(Me._InternalCurrentDataTable)

            'Listen to changes that occur on the current DataTable
            AddHandler Me._InternalCurrentDataTable.DefaultView.ListChanged, AddressOf Me.CurrentView_ListChanged

            'Notify derived business objects
            Me.OnCurrentDataTableInitialized()
        End Sub

        ''' <summary>
        ''' Allows a derived class to create its own args for a field level security check
        ''' </summary>
        ''' <param name="Field">A field in a strongly typed enumeration</param>
        ''' <param name="CustomField">A field in a string descipt</param>
        ''' <param name="PermissionKey">A permission key</param>
        ''' <param name="Perm">An object that has the FieldPermissionInfo</param>
        ''' <returns>An object of CheckFieldSecurityEventArgsBase</returns>
        Protected Overridable Function CreateNewFieldSecurityEventArgs(ByVal Field As [Enum], ByVal CustomField As String, ByVal PermissionKey As String, ByVal Perm As PermissionInfo) As CheckFieldSecurityEventArgsBase
            ' Derived classes must override this. The base version always throws.
            Throw New NotImplementedException("A class that derives from BusinessLayer must override the CreateNewFieldSecurityEventArgs() method.")
        End Function

        Private Sub CurrentView_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            Dim tempPropertyHandler As EventHandler = Nothing
            ' Property handlers run only for ItemChanged events whose column name has a registered
            ' handler.
            If Not e.PropertyDescriptor Is Nothing AndAlso e.ListChangedType = ListChangedType.ItemChanged AndAlso Me._PropertyChangedHandlers.ContainsKey(e.PropertyDescriptor.Name) Then
                tempPropertyHandler = Me._PropertyChangedHandlers.Item(e.PropertyDescriptor.Name)
            End If

            ' Handler exceptions are swallowed so the dirty notification below still runs.
            Try
                If Not tempPropertyHandler Is Nothing Then
                    If Me._AreChangedEventsPaused = False Then
                        tempPropertyHandler(Me.GetPropertyDescriptor(e.PropertyDescriptor.Name), EventArgs.Empty)
                    Else
                        ' While events are paused, each changed property is queued once, keeping
                        ' the first handler, to be raised later.
                        If Me._ChangedPropertiesDuringSave.ContainsKey(e.PropertyDescriptor.Name) = False Then
                            Me._ChangedPropertiesDuringSave.Add(e.PropertyDescriptor.Name, tempPropertyHandler)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

            If Me._AreChangedEventsPaused = False Then
                Select Case e.ListChangedType
                    Case ListChangedType.Reset
                        'Notify child controls
                        Me.OnIsDirtyChanged(Me.IsDirty)

                    ' Any row add, change, move or delete reports dirty as True without checking
                    ' the rows again.
                    Case ListChangedType.ItemAdded, ListChangedType.ItemChanged, ListChangedType.ItemMoved, ListChangedType.ItemDeleted
                        'Since row state filters are more complicated than just Added, Modified, Deleted, 
                        'we just fire if IsDirty is True for any row state filter.
                        Me.OnIsDirtyChanged(True)

                End Select
            End If
        End Sub

        Private Sub DeleteChildRecords(ByVal OnlyMarkAsDeleted As Boolean)
            Dim currentChild As BusinessLayer
            Dim filterString As String = ""
            Dim childRow As DataRow

            For Each currentChild In Me._ChildBusinessObjects
                filterString = String.Empty
                ' Foreign key and parent key fields are paired by position, so both arrays must
                ' have the same length and order.
                For loopPosCounter As Integer = 0 To currentChild._ParentRelationship.ParentPrimaryKeyField.Length - 1
                    If loopPosCounter > 0 Then
                        filterString &= " AND "
                    End If
                    ' Values are quoted and single quotes doubled for the DataTable expression
                    ' syntax, so O'Neil becomes 'O''Neil'.
                    filterString = filterString & currentChild._ParentRelationship.ForeignKeyField(loopPosCounter) & "='" & Me.CurrentRow.Item(currentChild._ParentRelationship.ParentPrimaryKeyField(loopPosCounter)).ToString.Replace("'", "''") & "'"

                Next loopPosCounter

                ' Both the Delete and the optional AcceptChanges run inside the Select result, so
                ' rows leave the child table before the next child is processed.
                For Each childRow In currentChild._CurrentDataTable.Select(filterString)
                    'Delete the row
                    childRow.Delete()

                    'If we are deleting the row in the database and not just
                    'marking it deleted in preparation of an UpdateDataTable call,
                    'accept the changes so the row is not removed on resync of the
                    'master business object.
                    If OnlyMarkAsDeleted = False Then childRow.AcceptChanges()
                Next
            Next
        End Sub

        Protected Overridable Function DeleteByPrimaryKey(ByVal PKValue As PrimaryKeyValue) As Integer
            Dim currentPKVal As PrimaryKeyValue
            Dim reval As Integer
            Dim delRecordRow As DataRow
            ' The row is looked up in the current view so the data layer also gets the in-memory
            ' row. It gets Nothing when the key is not in the view.
            Dim recordIndex As Integer = Me.GetIndexOfPrimaryKey(PKValue.GetValues)

            If recordIndex > -1 Then
                delRecordRow = Me._CurrentDataTable.DefaultView.Item(recordIndex).Row
            Else
                delRecordRow = Nothing
            End If

            reval = Me._DataLayer.DeleteByPrimaryKey(PKValue, delRecordRow)

            'Remove it from the DataTable
            If Me.Count > 0 Then
                currentPKVal = Me.GetPrimaryKeyValue()

                ' The deleted row is either the current row or a row elsewhere. In the second case
                ' the current position is restored after the row is removed.
                If currentPKVal.Equals(PKValue) = True Then
                    'The record that was deleted is on the current row
                    'of the current data table, remove the row and
                    'notify child controls.
                    delRecordRow = Me.CurrentRow
                    delRecordRow.Delete()

                    ' Delete removes an Added row outright, so AcceptChanges can then throw. That
                    ' error is ignored.
                    Try
                        delRecordRow.AcceptChanges()
                    Catch ex As Exception

                    End Try

                    ' False is passed because the table was edited in place, not refilled.
                    Me.ForceNavigatedAndBoundRefresh(False)
                Else
                    'The record that was deleted is somewhere else in the data
                    'table, so seek to it, remove the row, then seek back to
                    'the original position.
                    If Me.SeekToPrimaryKey(PKValue) = True Then
                        delRecordRow = Me.CurrentRow
                        delRecordRow.Delete()
                        delRecordRow.AcceptChanges()

                        'Seek back to original position
                        Me.SeekToPrimaryKey(currentPKVal)
                    End If
                End If
            End If

            'Return the reval
            Return reval
        End Function

        ''' <summary>
        ''' Releases the business object through CleanUp, unless IncrementIgnoreDispose asked for
        ''' this call to be ignored.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            SyncLock Me._IgnoreDisposeLock
                If Me._IgnoreDisposeIterations > 0 Then
                    Me._IgnoreDisposeIterations -= 1
                    Return
                End If
            End SyncLock

            If disposing Then
                Me.CleanUp()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private Function FillOrGetByParent(ByVal Parent As BusinessLayer, ByVal ReplaceCurrentTable As Boolean) As DataTable
            Dim pkList As New List(Of Object)()

            If Me._ParentRelationship Is Nothing OrElse Me._ParentRelationship.ForeignKeyField.Length = 0 Then
                Throw New BusinessLayerException("The ParentRelationship must be set before FillByParent(), GetByParent(), FillByParentPrimaryKey() or GetByParentPrimaryKey() can be called.")
            End If

            ' With an empty parent, append mode returns a table with this object's schema and runs
            ' no query, while replace mode clears this object first.
            If Parent.IsEmpty Then
                If ReplaceCurrentTable Then
                    Me.Clear()
                Else
                    'The parent business object is empty so don't get any of its children if you are appending.
                    Dim emptyTable As New DataTable()
                    emptyTable.Columns.AddRange(Me.CreateTableSchema())
                    Return emptyTable
                End If

            End If

            'Compile an array of the PK values of the parent business object records
            Dim tempSavedPos As Integer = Parent.CurrentRowIndex
            ' Walking the parent moves its current row, so the position saved above is restored
            ' once every key is collected.
            If Parent.MoveFirst Then
                Do
                    ' Keys go into one flat list in row order. With a two-field key, parent rows
                    ' (1,A) and (2,B) give [1, A, 2, B].
                    For Each currentPKField As String In Me._ParentRelationship.ParentPrimaryKeyField
                        pkList.Add(Parent.Item(currentPKField))
                    Next
                Loop While Parent.MoveNext
                'Restore the old position
                Parent.MoveAbsolute(tempSavedPos)
            End If

            Return Me.FillOrGetByParentPrimaryKey(pkList.ToArray(), ReplaceCurrentTable)
        End Function

        Private Function FillOrGetByParentPrimaryKey(ByVal ParentPrimaryKeys() As Object, ByVal ReplaceCurrentDataTable As Boolean) As DataTable
            If Me._ParentRelationship Is Nothing OrElse Me._ParentRelationship.ForeignKeyField.Length = 0 Then
                Throw New BusinessLayerException("The ParentRelationship must be set before FillByParent(), GetByParent(), FillByParentPrimaryKey() or GetByParentPrimaryKey() can be called.")
            End If

            'Create the query information
            Dim queryInfo As New QueryInformation()
            queryInfo.QueryType = QueryTypeOptions.Select
            queryInfo.TableName = Me.TableName
            queryInfo.TableSchema = Me.TableSchema
            queryInfo.PrimaryKeyFields = Me.PrimaryKeyFields
            queryInfo.UseStoredProcedure = False
            queryInfo.Fields.AddRange(Me.AllFieldsList.ToArray)
            queryInfo.FieldDbTypes = Me.FieldDbTypes
            queryInfo.FieldLengths = Me.FieldLengths
            queryInfo.FieldNativeDbTypes = Me.FieldNativeDbTypes
            Dim reval As DataTable

            'Create the WHERE information
            Dim value As New ArrayList(ParentPrimaryKeys)
            Dim operand As WhereStatementTypeOptions

            ' Every WhereStatementTypeOptions value matches the same way: the values are read as one
            ' tuple of the foreign key fields per parent row, so the children of every parent row load.
            If Me._ParentRelationship.ForeignKeyField.Length > 1 Then
                operand = WhereStatementTypeOptions.IsInNumericList
            Else
                operand = WhereStatementTypeOptions.Equal
            End If

            queryInfo.WhereStatements.Add(New WhereStatement(Me._ParentRelationship.ForeignKeyField, value, operand))

            reval = Me._DataLayer.GetDataTable(queryInfo, Me._ReceiveQueryNotifications)

            'If the current Me.CurrentDataTable should be overwritten, change the
            'current data table property.
            If ReplaceCurrentDataTable = True Then
                Me.ChangeCurrentDataTable(reval)
            End If

            Return reval
        End Function

        Private Function FillOrGetByPrimaryKey(ByVal PrimaryKeyValues() As Object, ByVal ReplaceCurrentDataTable As Boolean) As DataTable
            'Create the query information
            Dim queryInfo As New QueryInformation()
            queryInfo.QueryType = QueryTypeOptions.Select
            queryInfo.TableName = Me.TableName
            queryInfo.TableSchema = Me.TableSchema
            queryInfo.PrimaryKeyFields = Me.PrimaryKeyFields
            queryInfo.UseStoredProcedure = False
            queryInfo.Fields.AddRange(Me.AllFieldsList.ToArray)
            queryInfo.FieldDbTypes = Me.FieldDbTypes
            queryInfo.FieldLengths = Me.FieldLengths
            queryInfo.FieldNativeDbTypes = Me.FieldNativeDbTypes
            Dim reval As DataTable

            'Create the WHERE information
            Dim value As New ArrayList(PrimaryKeyValues)
            Dim operand As WhereStatementTypeOptions

            If Me.PrimaryKeyFields.Length > 1 Then
                operand = WhereStatementTypeOptions.IsInNumericList
            Else
                operand = WhereStatementTypeOptions.Equal
            End If

            queryInfo.WhereStatements.Add(New WhereStatement(Me.PrimaryKeyFields, value, operand))

            reval = Me._DataLayer.GetDataTable(queryInfo, Me._ReceiveQueryNotifications)

            If ReplaceCurrentDataTable = True Then
                Me.ChangeCurrentDataTable(reval)
            End If

            Return reval
        End Function

        Private Sub FilterChildRecords(ByVal ChildBusinessObject As BusinessLayer)
            Dim currentChildBO As BusinessLayer
            Dim filterString As String = String.Empty
            Dim tempPKList As New List(Of PrimaryKeyValue)
            Dim drvCurrentParentRow As DataRowView
            Dim currentPKVal As PrimaryKeyValue

            'For AutoFilterByParentSelection = AllSelected
            Dim tempFilterStringBld As New StringBuilder(1024)

            'Add the given child business object if given OR add all child business objects
            Dim childBOs As New List(Of BusinessLayer)()
            If ChildBusinessObject Is Nothing Then
                childBOs.AddRange(Me._ChildBusinessObjects)
            Else
                childBOs.Add(ChildBusinessObject)
            End If

            ' Nothing happens when auto-filtering is off or there are no child objects. A Nothing
            ' argument filters every child.
            If Not Me._ChildAutoFilterOption = AutoChildFilterOptions.None AndAlso childBOs.Count <> 0 Then

                ' The parent keys are gathered once, before the child loop, because every child is
                ' filtered against the same visible parent rows.
                If Me._ChildAutoFilterOption = AutoChildFilterOptions.AllSelected Then
                    'Compile the list of parent PKs - used as the PK values of any child records
                    For Each drvCurrentParentRow In Me._CurrentDataTable.DefaultView
                        tempPKList.Add(Me.GetPrimaryKeyValue(drvCurrentParentRow.Row))
                    Next drvCurrentParentRow
                End If

                For Each currentChildBO In childBOs
                    filterString = String.Empty
                    tempFilterStringBld = New StringBuilder(1024)

                    'Filtering looks like this:
                    '   (KeyField1 = `ParentKeyField1`) AND (KeyField2 = `ParentKeyField2`)
                    Dim currentPR As IBusinessParentRelationship = currentChildBO._ParentRelationship

                    Select Case Me._ChildAutoFilterOption
                        Case AutoChildFilterOptions.RecordFocus
                            ' With no current row the child gets "1=0", so it shows no records
                            ' rather than all of them.
                            If Me._CurrentRowIndex > -1 Then
                                For loopPosCounter As Integer = 0 To currentPR.ForeignKeyField.Length - 1
                                    If loopPosCounter > 0 Then
                                        filterString &= " AND "
                                    End If
                                    filterString = filterString & currentPR.ForeignKeyField(loopPosCounter) & "='" & Me.CurrentRow.Item(currentPR.ParentPrimaryKeyField(loopPosCounter)).ToString.Replace("'", "''") & "'"

                                Next loopPosCounter
                            Else
                                filterString = "1=0"
                            End If
                        ' With parent keys 1 and 2 and foreign key ParentID, this builds
                        ' "(ParentID='1') OR (ParentID='2')". A compound key joins its fields with
                        ' AND inside each bracket.
                        Case AutoChildFilterOptions.AllSelected
                            For Each currentPKVal In tempPKList

                                If tempFilterStringBld.Length > 0 Then
                                    tempFilterStringBld.Append(" OR ")
                                End If

                                tempFilterStringBld.Append("(")
                                For loopPosCounter As Integer = 0 To currentPR.ForeignKeyField.Length - 1
                                    If loopPosCounter > 0 Then
                                        tempFilterStringBld.Append(" AND ")
                                    End If

                                    tempFilterStringBld.Append(currentPR.ForeignKeyField(loopPosCounter))
                                    tempFilterStringBld.Append("='")
                                    tempFilterStringBld.Append(currentPKVal(loopPosCounter).ToString.Replace("'", "''"))
                                    tempFilterStringBld.Append("'")
                                Next loopPosCounter

                                tempFilterStringBld.Append(")")

                                ' This is assigned on every pass, so after the loop it holds the
                                ' whole OR list. An empty key list leaves it empty.
                                filterString = tempFilterStringBld.ToString()
                            Next
                    End Select
                    currentPR = Nothing


                    ' An empty parent view always gives the child the "1=0" filter, which matches
                    ' no rows, whatever filter was built above.
                    If Me._CurrentDataTable.DefaultView.Count > 0 Then
                        Try
                            currentChildBO.Filter = filterString
                        Catch ex As SyntaxErrorException
                            Throw New BusinessLayerException("The filter could not be set on the child business object: " & filterString, ex)
                        End Try
                    Else
                        currentChildBO.Filter = "1=0"
                    End If
                Next
            End If
        End Sub

        Private Sub ForceNavigatedAndBoundRefresh(ByVal dataTableRefilled As Boolean)
            If Not Me._SyncObject Is Nothing AndAlso Me._SyncObject.InvokeRequired Then
                ' Called off the UI thread, this moves to the thread of the sync object. Invoke
                ' blocks until the refresh finishes there.
                Me._SyncObject.Invoke(New ForceNavigatedAndBoundRefreshDelegate(AddressOf Me.ForceNavigatedAndBoundRefresh), New Object() {dataTableRefilled})
            Else
                Me.OnNavigated(New NavigatedEventArgs(BusinessNavigatedPosition.RecordFocusChanged, Me._CurrentRowIndex, dataTableRefilled))
            End If
        End Sub

        ''' <param name="FieldName">Can either be a field in the current row or a property of the business object</param>
        Private Function GetDescriptor(ByVal FieldName As String) As FieldPropertyDescriptor
            'Get the property descriptor.
            Dim reval As FieldPropertyDescriptor = Nothing
            Dim propInfo As PropertyInfo = Nothing

            ' A cached reflection descriptor is used only if it can bind to this instance.
            ' Otherwise the lookup goes on to reflection and then to the columns.
            If Me.PropertyDescriptors.TryGetValue(FieldName, Me, reval) Then

                Dim reflectionDescriptor As ReflectionPropertyDescriptor = TryCast(reval, ReflectionPropertyDescriptor)
                If reflectionDescriptor IsNot Nothing Then
                    If reflectionDescriptor.CanBind(Me) Then
                        Return reflectionDescriptor
                    End If
                Else
                    Return reval
                End If
            End If

            ' A failed property lookup is ignored so the name can still resolve as a column.
            Try
                propInfo = TypePropertyCache.GetPropertyInfo(Me, FieldName)

            Catch
            End Try

            If propInfo Is Nothing = False Then
                'If property descriptor was not found for a valid strongly-typed property,
                'create a property descriptor for it.
                reval = New ReflectionPropertyDescriptor(propInfo)
                Me.PropertyDescriptors.Add(FieldName, reval)
                Return reval
            Else
                'If the property info could not be retrieved, assume the field name
                'represents a column name.
                If Me._CurrentDataTable.Columns.Contains(FieldName) Then
                    reval = New TableColumnPropertyDescriptor(FieldName, Me.GetType, Me._CurrentDataTable.Columns(FieldName).DataType)
                    Me.PropertyDescriptors.Add(FieldName, reval)
                    Return reval
                Else
                    ' The name is neither a property nor a column of the current table.
                    Throw New IndexOutOfRangeException("The given item name could not be evaluated.  The item '" & FieldName & "' does not exist on the business object.")
                End If
            End If
        End Function

        Private Function GetIndexOfPrimaryKey(ByVal ParamArray PrimaryKeyValues() As Object) As Integer
            Dim reval As Integer = -1
            Dim colIndex As Integer
            Dim tempRow As DataRow
            Dim seekText As String = String.Empty

            ' Each value pairs with the key field at the same position, so the counts must match.
            If Me.PrimaryKeyFields.Length <> PrimaryKeyValues.Length Then
                Throw New ArgumentException("The number of PrimaryKeyValues passed must match the number of PrimaryKeyFields on the business object.")
            End If

            'Add datarow filtered by index
            Try
                Dim foundRows As DataRow()

                For colIndex = 0 To Me.PrimaryKeyFields.Length - 1
                    If colIndex > 0 Then
                        seekText &= " AND "
                    End If

                    ' Strings have their single quotes doubled. Other values are quoted through
                    ' ToString and left to the expression engine to convert.
                    If PrimaryKeyValues(colIndex).GetType Is GetType(String) Then
                        seekText &= Me.PrimaryKeyFields(colIndex) & "='" & CStr(PrimaryKeyValues(colIndex)).Replace("'", "''") & "'"
                    Else
                        seekText &= Me.PrimaryKeyFields(colIndex) & "='" & PrimaryKeyValues(colIndex).ToString & "'"
                    End If
                Next

                ' The view's sort and row state filter are used so the match is a row the view can
                ' hold. The view's RowFilter is not applied, so a row hidden by it gives -1.
                foundRows = Me._CurrentDataTable.Select(seekText, Me._CurrentDataTable.DefaultView.Sort, Me._CurrentDataTable.DefaultView.RowStateFilter)

                If foundRows.Length > 0 Then
                    tempRow = foundRows(0)
                Else
                    Return reval
                End If

                ' The found row is matched against view positions by reference to turn it into an
                ' index usable with the view.
                For colIndex = 0 To Me.Count - 1
                    If tempRow Is Me._CurrentDataTable.DefaultView.Item(colIndex).Row Then
                        reval = colIndex
                        Exit For
                    End If
                Next
            Catch ex As IndexOutOfRangeException

            End Try

            Return reval
        End Function

        Private Function GetPermissionKey(ByVal FieldName As String) As String
            Dim reval As String = String.Empty

            ' A field with no permission key gets an empty string.
            If Me.FieldPermissionKeys.TryGetValue(FieldName, reval) = False Then
                reval = String.Empty
            End If

            Return reval
        End Function

        ''' <summary>
        ''' Returns the primary key of the current row.
        ''' </summary>
        Public Function GetPrimaryKeyValue() As PrimaryKeyValue
            Return Me.GetPrimaryKeyValue(Me.CurrentRow)
        End Function

        ''' <summary>
        ''' Returns the primary key of the row; a deleted row gives the key it had.
        ''' </summary>
        Public Function GetPrimaryKeyValue(ByVal Row As DataRow) As PrimaryKeyValue
            Dim keyFields As String() = Me.PrimaryKeyFields
            Dim values(keyFields.Length - 1) As Object
            Dim version As DataRowVersion = If(Row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)

            For index As Integer = 0 To keyFields.Length - 1
                values(index) = Row(keyFields(index), version)
            Next
            Return New PrimaryKeyValue(values)
        End Function

        ''' <summary>
        ''' Returns the descriptor of a field; it is the sender of the field's value-changed handlers.
        ''' </summary>
        Private Function GetPropertyDescriptor(ByVal FieldName As String) As PropertyDescriptor
            Return Me.GetDescriptor(FieldName)
        End Function

        ''' <summary>
        ''' Returns the delegates whose target is not SourceBO. A Nothing delegate gives an empty
        ''' array.
        ''' </summary>
        Private Function GetValidInvocationList(ByVal SourceBO As BusinessLayer, ByVal SourceDelegate As [Delegate]) As [Delegate]()
            Dim reval As New List(Of [Delegate])
            Dim tempDelegate As [Delegate]

            If SourceDelegate Is Nothing = False Then

                For Each tempDelegate In SourceDelegate.GetInvocationList
                    If tempDelegate.Target Is SourceBO = False Then
                        reval.Add(tempDelegate)
                    End If
                Next

            End If

            Return reval.ToArray
        End Function

        Protected Sub InitializeObject() Implements UI.IInitOnFormLoad.InitializeObject

            ' The loaded flag is set before the refresh so bound controls see the object as
            ' loaded.
            Me._Loaded = True
            Me.RefreshBoundControls()
        End Sub

        Private Sub InternalGetAdditionalPropertyDescriptors()
            ' Custom descriptors are added only while AreCustomDescriptorsEvaluated is False.
            If Me.PropertyDescriptors Is Nothing = False AndAlso Me.AreCustomDescriptorsEvaluated = False Then
                Me.PropertyDescriptors.AddRange(Me.GetCustomBindablePropertyDescriptors)
            End If
        End Sub

        ''' <summary>
        ''' Returns whether the field is one of the primary key fields, ignoring case as the
        ''' columns do.
        ''' </summary>
        Friend Function IsPrimaryKeyField(ByVal FieldName As String) As Boolean
            For Each keyField As String In Me.PrimaryKeyFields
                If keyField.Equals(FieldName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region '[Methods]
#End Region '[Private]
#End Region 'Methods

    End Class
End Namespace
