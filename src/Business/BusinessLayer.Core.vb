Option Strict On

Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.DataDictionary
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports VelmeNex.StrataFrame.Business
Imports System.Collections.ObjectModel
Imports System.IO
Imports VelmeNex.StrataFrame.ComponentModel
Imports VelmeNex.StrataFrame.Configuration
Imports VelmeNex.StrataFrame.Security
Imports System.Windows.Forms
Imports VelmeNex.StrataFrame.UI
Imports VelmeNex.StrataFrame.UI.Windows.Forms
Imports VelmeNex.StrataFrame.UI.ComponentModel
Imports System.Linq
Imports System.Data.Common
Imports Microsoft.Data.SqlClient

Namespace Business

    Partial Public Class BusinessLayer
        Inherits BusinessLayerBase
        Implements System.ComponentModel.IDataErrorInfo

#Region " Events "
        Protected Overridable Sub OnServerDataChanged(ByVal e As SqlNotificationEventArgs) Handles _InternalDataLayer.ServerDataChanged
            ' Raised the ServerDataChanged Event
            RaiseEvent ServerDataChanged(New ServerDataChangedEventArgs(e))

        End Sub

        <Category("StrataFrame: Events"), Description("here")> _
        Public Custom Event SetDefaultValues As SetDefaultValuesEventHandler
            AddHandler(ByVal value As SetDefaultValuesEventHandler)
                If _Handler_SetDefaultValues IsNot Nothing Then
                    _Handler_SetDefaultValues = CType([Delegate].Combine(_Handler_SetDefaultValues, value), SetDefaultValuesEventHandler)
                    Return
                End If
                _Handler_SetDefaultValues = value

            End AddHandler

            RemoveHandler(ByVal value As SetDefaultValuesEventHandler)
                If _Handler_SetDefaultValues IsNot Nothing Then
                    ' Delegate.Remove returns Nothing once the last handler is removed, which
                    ' brings the field back to the empty state the raise block tests for.
                    _Handler_SetDefaultValues = CType([Delegate].Remove(_Handler_SetDefaultValues, value), SetDefaultValuesEventHandler)
                End If

            End RemoveHandler

            RaiseEvent()
                If _Handler_SetDefaultValues IsNot Nothing Then
                    ' When the sync object reports that a thread switch is needed, the handlers
                    ' are run through InvokeHelper on its thread rather than on the raising
                    ' thread.
                    If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
                        InvokeHelper.Invoke(_SyncObject, _Handler_SetDefaultValues, Nothing)
                        ' This return keeps the handlers from also being invoked a second time on
                        ' the raising thread.
                        Return
                    End If
                    _Handler_SetDefaultValues.Invoke()
                End If

            End RaiseEvent
        End Event

        Protected Overridable Sub OnSetDefaultValues()
            ' Overridable so a derived class can run code before or after the handlers, or
            ' suppress them.
            RaiseEvent SetDefaultValues()

        End Sub

        Protected Overridable Sub OnCheckFieldSecurity(ByVal e As CheckFieldSecurityEventArgsBase)
            ' The base class has no field-security logic. Any derived class on which field
            ' security is checked must override this method, or that check fails with this
            ' exception.
            Throw New NotImplementedException(
                    "A class that derives from BusinessLayer must override the method OnCheckFieldSecurity().")

        End Sub
#End Region

#Region "Identity Properites Private"

#Region " Declarations "
        Private WithEvents _InternalDataLayer As DataLayer
        Private WithEvents _ParentForm As BaseForm

        ' Backing fields of the properties in this piece and of the private infrastructure.
        Private __SyncObject As ISynchronizeInvoke
        Private _CurrentRowIndexInternal As Integer
        Private _DoNotSynchronizeEvents As Boolean
        Private _SharedDataTableKeyExternal As String
        Private _SharedDataTableKeyInternal As String
        Private _SharedDataTableShareRowIndex As Boolean
        Private _AuditDataChanges As Boolean
        Private _NeverAuditDataChanges As Boolean
        Private _FieldsToExcludeFromInsert As String()
        Private _FieldsToExcludeFromUpdate As String()
        Private _CheckSecurityOnFields As CheckFieldSecurityType
        Private _CollisionNotificationType As CollisionNotificationOptions
        Private _IncludeInFormAdd As Boolean
        Private _IncludeInFormDelete As Boolean
        Private _IncludeInFormEdit As Boolean
        Private _IncludeInFormNavigate As Boolean
        Private _IncludeInFormSave As Boolean
        Private _IncludeInFormUndo As Boolean
        Private _PrimaryKeyIsUpdatable As Boolean
        Private _RowVersionOrTimestampColumn As String
        Private _SetDirtyOnEdit As Boolean
        Private _CurrentIsDirty As Boolean
        Private _SavedCurrentRowIndex As Integer
        ''' <summary>
        ''' The business objects saved in each open transaction, by "DataSourceKey|TransactionKey".
        ''' </summary>
        Private Shared _BosOnTransaction As New Dictionary(Of String, List(Of BusinessLayer))

        Private Property _SyncObject() As ISynchronizeInvoke
            Get
                ' With DoNotSynchronizeEvents set, no sync object is reported, so events such as
                ' SetDefaultValues run their handlers on the raising thread rather than being
                ' marshalled.
                If _DoNotSynchronizeEvents Then
                    Return Nothing

                Else
                    Return __SyncObject

                End If

            End Get

            Set(ByVal value As ISynchronizeInvoke)
                __SyncObject = value

            End Set
        End Property
#End Region

#Region " Constructor "

        ''' <summary>
        ''' Creates a business object with no rows and the default settings; it touches no database,
        ''' so the designer and BusinessBindingSource can create one.
        ''' </summary>
        Public Sub New()
            'The collections and locks the business object works with
            _ChildBusinessObjects = New List(Of BusinessLayer)
            _BoundControls = New List(Of IBusinessBindable)
            _BindingEditableFieldsToIgnore = New List(Of String)
            _BrokenRules = New BrokenRulesCollection
            _DependendUponBOs = New BusinessObjectCollection
            _PropertyChangedHandlers = New Dictionary(Of String, EventHandler)
            _ChangedPropertiesDuringSave = New Dictionary(Of String, EventHandler)
            _PrimaryKeyPostPreSaveValues = New PrePostPkValuesDictionary
            _RegisteredForeignKeys = New List(Of ForeignKeyInfo)
            _IgnoreDisposeLock = New Object
            _RequiredFields = New RequiredFieldsCollection
            _FieldsToExcludeFromInsert = New String() {}
            _FieldsToExcludeFromUpdate = New String() {}

            'No current row, no saved row, no shared table
            _CurrentRowIndexInternal = -1
            _SavedCurrentRowIndex = -1
            _SharedDataTableKeyExternal = String.Empty
            _SharedDataTableKeyInternal = String.Empty

            'The values the DefaultValue attributes state
            _DataSourceKey = ""
            _SavedSort = ""
            _AddSecurityKey = ""
            _EditSecurityKey = ""
            _DeleteSecurityKey = ""
            _QuerySecurityKey = ""
            _InsertStoredProcedureName = ""
            _UpdateStoredProcedureName = ""
            _DeleteStoredProcedureName = ""
            _OracleSequenceName = ""
            _RowVersionOrTimestampColumn = ""
            _StoredProcedureParameterPrefix = "@"
            _DataAccessLayerThreads = 1
            _AcceptRowChangesMode = AcceptRowChangesOptions.AcceptAfterRowSaved
            _ErrorSavingMode = ErrorSavingOptions.FailOnError
            _ChildAutoFilterOption = AutoChildFilterOptions.Off
            _AutoNavigateToFirstBrokenRow = True
            _ManageUIReadOnlyState = True
            _ManageSecurityReadOnlyState = True
            _CheckCurrentRowBeforeNavigate = True
            _GetServerValuesOnConcurrencyException = True
            _PrimaryKeyIsAutoIncremented = True
            _UpdateConcurrencyType = ConcurrencyTypeOptions.OptimisticAllFields
            _DeleteConcurrencyType = ConcurrencyTypeOptions.None
            _CheckSecurityOnFields = CheckFieldSecurityType.WhenPermissionKeySet
            _CollisionNotificationType = CollisionNotificationOptions.RaiseEvent
            _IncludeInFormSave = True
            _SetDirtyOnEdit = True
        End Sub

#End Region

#Region " CurrentRowIndex - Private "

        ''' <summary>
        ''' Stores the current row index used by the current instance of the
        ''' BusinessLayer class.
        ''' </summary>
        Private Property _CurrentRowIndex() As Integer

            Get
                ' Reading this property can rewrite the stored index and notify the shared tables;
                ' bIndexChanged limits that notification to reads that actually moved the index,
                ' so a plain read of a valid index has no side effect.
                Dim bIndexChanged As Boolean = False

                'If the current index is less than zero and the _Current
                'DataTable contains rows, then set the current index
                'to the first row (indicated by a value of zero).
                If Count > 0 AndAlso _CurrentRowIndexInternal < 0 Then
                    _CurrentRowIndexInternal = 0
                    bIndexChanged = True
                End If

                'If the _CurrentRowIndexInternal > Me.Count-1, then set the _Current
                'RowIndex to Me.Count-1; which will set the index to position
                'of the last non-deleted row within the _CurrentDataTable.
                If Count > 0 AndAlso _CurrentRowIndexInternal > Count - 1 Then
                    ' Example: with 3 visible rows and a stored index of 7, the index becomes 2,
                    ' the last row.
                    _CurrentRowIndexInternal = Count - 1
                    bIndexChanged = True
                End If

                'Added Code for StrataFrame 4.0.37
                'If _CurrentRowIndex is still >= 0 and the current table is empty,
                'then set the row index to -1.  This is addressing the issue where
                'reloading a shared table from a related table would reset the row
                'index.  In this case, the current row index would be set to zero
                'when the table was filled without TriggerControlChanges being
                'called.
                If _CurrentRowIndexInternal >= 0 AndAlso Me.Count = 0 Then
                    ' The two checks above both need Count > 0, so an empty table is handled only
                    ' here. For example, a stored index of 0 with no rows becomes -1. The order
                    ' matters: running this before the clamps would let an empty table keep an
                    ' index the clamps never see.
                    _CurrentRowIndexInternal = -1
                    bIndexChanged = True
                End If

                'Added code for StrataFrame 4.0.32
                'If the SharedDataTableKey is not set, then
                'there is nothing else to do.  Else, since the CurrentRowIndex
                'was changed, call the ChangeRowIndex method of the shared
                'tables collection to change the row index of all business
                'objects that may be using this current business object's
                'internal data table
                If bIndexChanged AndAlso _SharedDataTableShareRowIndex AndAlso _SharedDataTableKey.Length > 0 Then
                    ' Only moves made by this getter are pushed to the other business objects
                    ' sharing the table, and only when this object opted in through
                    ' SharedDataTableKeyShareRowIndex.
                    _SharedTables.ChangeRowIndex(Me)

                End If

                Return _CurrentRowIndexInternal

            End Get

            Set(ByVal value As Integer)
                'Set the _CurrentRowIndexInternal value
                _CurrentRowIndexInternal = value

                'Added code for StrataFrame 4.0.32
                'If the SharedDataTableKey is not set, then
                'there is nothing else to do.  Else, since the CurrentRowIndex
                'was changed, call the ChangeRowIndex method of the shared
                'tables collection to change the row index of all business
                'objects that may be using this current business object's
                'internal data table
                If _SharedDataTableShareRowIndex AndAlso _SharedDataTableKey.Length > 0 Then
                    ' Unlike the getter, every assignment is pushed to the sharing objects, even
                    ' one that stores the same index again.
                    _SharedTables.ChangeRowIndex(Me)

                End If

            End Set

        End Property

#End Region

#End Region

#Region " CurrentTable - Private"

        ''' <summary>
        ''' Gets or sets the internal data table for the current instance of the
        ''' BusinessLayer class.
        ''' </summary>
        Private Property _CurrentDataTable() As DataTable
            Get
                ' Passing False routes the read through the shared-key lookup below; in design
                ' mode that lookup is skipped.
                Return _CurrentDataTable(False)

            End Get

            Set(ByVal value As DataTable)
                ' Passing False calls ChangeDataTable, so assigning through this parameterless
                ' property hands the new table to the shared tables collection.
                _CurrentDataTable(False) = value

            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the internal data table.
        ''' </summary>
        ''' <param name="IsSharedTable">True to read or write the internal data table
        ''' directly, without going through the shared tables collection.</param>
        Private Property _CurrentDataTable(ByVal IsSharedTable As Boolean) As DataTable
            Get
                'Check to see if the business layer is currently in design mode
                'and if the current instance of the business layer has a
                'non-empty SharedDataTableKey.
                If Not Me.DesignMode AndAlso Not IsSharedTable Then

                    'If the business layer is not currently in design mode so check
                    'to see if the business layer instance contains a SharedDataTableKey
                    'and if so, go to the shared tables collection and retrieve the
                    'instance of the DataTable in the collection that matches
                    'the programmatic and key setting of the SharedDataTableKey
                    'property of the business layer.
                    If _SharedDataTableKey.Length > 0 Then
                        ' The external key takes precedence over the internal one, as in
                        ' _SharedDataTableKey, so a key set in the designer or in code wins over
                        ' one created internally.
                        Return _SharedTables(_SharedDataTableKey)

                    End If

                    'If we did not return a value yet, then no SharedDataTableKey
                    'was set.  If the SharedDataTableKeyInternal contains a value
                    'for the current instance, then this instance has used the
                    'CreateSharedDataTable() method but the table has not been
                    'filled.  In this case, check to see if an instance of the
                    'shared table of the same name existing in the SharedTables
                    'collection.  If so, return that table.
                    If _SharedDataTableKeyInternal.Length > 0 Then
                        ' Here only the internal key is set, and the table registered under it in
                        ' the shared collection is returned instead of the local field.
                        Return _SharedTables(_SharedDataTableKeyInternal)

                    End If

                End If
                'If the business layer is in design mode or no SharedDataTableKey
                'is set, then simply call the _InternalCurrentDataTable field
                'member.  This will return the default data table for most
                'business objects, but it will retrieve table instances that
                'are assigned to the business object manually or use the
                'CreateSharedDataTable() or CreateNonSharedDataTable() methods.
                If _InternalCurrentDataTable Is Nothing Then
                    ' The local table is created only on the first read that finds neither a
                    ' shared key nor an assigned table.
                    Me.CreateInternalTable()

                End If
                Return _InternalCurrentDataTable

            End Get

            Set(ByVal value As DataTable)
                'Set the internal data table.  Note that we are not calling the
                '_InternalCurrentDataTable field member from this method because
                'this property may be set programmatically to switch the internal
                'data table to a table created using the CreateSharedDataTable() or
                'CreateNonSharedDataTable() methods, or another instance of a
                'business layer objects internal table that is assigned to this
                'business object manually.
                Me._InternalCurrentDataTable = value

                'If this business object is not the object that triggered the
                'change event then go and remove any references to this business
                'object within the SharedTables collection.  If other business
                'objects are using the table, they will remain until the object
                'is returned to the SharedTables collection by calling the
                'ChangeDataTable() method of the SharedTables collection; although
                'we should rarely encounter this situation.                
                If Not IsSharedTable Then
                    ' The field is assigned before this call, so the collection is called while
                    ' this object already holds the new table.
                    _SharedTables.ChangeDataTable(Me)

                End If

            End Set

        End Property

#End Region

#Region " DataLayer - Private "
        ''' <summary>
        ''' Represents a data layer.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Private Property _DataLayer() As DataLayer

            Get
                ' The data layer is created once and then cached; assigning _DataLayer replaces
                ' the cached instance.
                If _InternalDataLayer IsNot Nothing Then
                    Return _InternalDataLayer

                End If
                Try
                    'If the business object is not in design mode, try creating the
                    'data conduit from the .config 'file settings. The data conduit
                    'will create the specified data layer based on the provider name in
                    'the .config file when it is instantiated.
                    If Not Me.DesignMode Then
                        ' In design mode no creation is attempted, so the designer never reads
                        ' connection settings.
                        Me.CreateDataLayer()

                    End If

                Catch ex As Exception
                    ' Any failure during creation reaches callers as a DataLayerException, with
                    ' the original exception kept as the inner exception.
                    Throw New DataLayerException("An error occurred while creating a new DataLayer for the business object.", ex)

                End Try
                'If the data conduit object is nothing, then we are probably in
                'design mode.
                If _InternalDataLayer IsNot Nothing Then
                    Return _InternalDataLayer

                Else
                    If Not Me.DesignMode Then
                        ' At run time a data layer that is still missing is an error. Only design
                        ' mode lets this property return Nothing.
                        Throw New BusinessLayerException("The Internal DataLayer could was not initialized.")

                    End If
                    'If we are in design mode, return a nothing object
                    Return Nothing

                End If

            End Get
            Set(ByVal value As DataLayer)
                Me._InternalDataLayer = value

            End Set
        End Property


#End Region

#Region "SharedDataTable Properties - Private"
        ''' <summary>
        ''' Represents an internal value for the SharedDataTableKey
        ''' that was created only for internal use.
        ''' </summary>
        ''' <remarks>Do not use SharedDataTableKeyInternal, use _SharedDataTableKey</remarks>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Friend Property SharedDataTableKeyInternal() As String
            Get
                Return _SharedDataTableKeyInternal

            End Get
            Set(ByVal value As String)
                _SharedDataTableKeyInternal = value

            End Set
        End Property

        'Added to read shared table key without checking "design mode".
        Private ReadOnly Property _SharedDataTableKey() As String
            Get
                ' The external key, set through SharedDataTableKey, wins over the internal one.
                ' When neither is set the result is an empty string, which every caller treats as
                ' "not shared".
                If _SharedDataTableKeyExternal.Length > 0 Then
                    Return _SharedDataTableKeyExternal

                ElseIf _SharedDataTableKeyInternal.Length > 0 Then
                    Return _SharedDataTableKeyInternal

                End If
                Return String.Empty

            End Get
        End Property


#End Region

#Region " IDataErrorInfo Implementation "

        Private ReadOnly Property IDataErrorInfo_Error() As String Implements System.ComponentModel.IDataErrorInfo.Error
            Get
                ' Any exception while reading the row error is reported as no error, so a control
                ' asking about errors never receives an exception.
                Try
                    'If the current row index is set to -1, then the user does not have
                    'any rows displayed, so an empty string is returned.
                    '
                    'Also, if the current row index is beyond the last row, an empty
                    'string will be returned.
                    If _CurrentRowIndex <> -1 AndAlso _CurrentRowIndex < Count Then
                        ' _CurrentRowIndex is read twice in the condition above, and each read may
                        ' clamp the stored index before the row is fetched.
                        Return CurrentRow.RowError

                    Else
                        Return String.Empty

                    End If

                Catch ex As Exception
                    'If an error is encountered, simply return nothing
                    Return String.Empty

                End Try
            End Get
        End Property


        Private ReadOnly Property IDataErrorInfo_Item(ByVal columnName As String) As String _
                Implements System.ComponentModel.IDataErrorInfo.Item
            Get
                ' Broken rules are checked before the column error of the DataRow. A column with
                ' both therefore shows only the description of the broken rule.
                Try
                    'added code for 4.0.31.  Broken rules take precidence over error information 
                    If BrokenRules.Contains(Me.CurrentRowIndex, columnName) Then
                        Return BrokenRules(Me.CurrentRowIndex, columnName).Description

                    End If
                    'If the column name does not exist in the current table, then
                    'return an empty string.
                    If Me.CurrentDataTable.Columns.Contains(columnName) Then
                        ' Asking about a name that is not a column of the current table returns an
                        ' empty string rather than throwing.
                        Return Me.CurrentRow.GetColumnError(columnName)

                    Else
                        Return String.Empty

                    End If

                Catch ex As Exception
                    'If an error is thrown for any reason, simply return an empty string.
                    Return String.Empty

                End Try
            End Get
        End Property


#End Region

#Region " Properties "

        ''' <summary>
        ''' The base class always throws here. A derived class must supply the list of field names.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Protected Overridable ReadOnly Property AllFieldNames() As String
            Get
                Throw New NotImplementedException("A class derived from " & GetType(BusinessLayer).FullName & " must override the property 'AllFieldNames'")

            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property ErrorProviderBlinkRate() As Integer
            Get
                ' When no error-provider host is found for the parent container, the
                ' null-conditional yields Nothing and the fallback applies; here that is a blink
                ' rate of 150.
                Return If(BusinessBasics.GetIErrorProviderHost(TryCast(ParentContainer, Control))?.ErrorProviderBlinkRate, 150)

            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property ErrorProviderBlinkStyle() As ErrorBlinkStyle
            Get
                ' The same fallback rule applies: with no host, the blink style is
                ' BlinkIfDifferentError.
                Return If(BusinessBasics.GetIErrorProviderHost(TryCast(ParentContainer, Control))?.ErrorProviderBlinkStyle, ErrorBlinkStyle.BlinkIfDifferentError)

            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property ErrorProviderIcon() As System.Drawing.Icon
            Get
                ' With no host, the icon falls back to the error_provider_16 resource.
                Return If(BusinessBasics.GetIErrorProviderHost(TryCast(ParentContainer, Control))?.ErrorProviderIcon, My.Resources.error_provider_16)

            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property ErrorProviderIconAlignment() As ErrorIconAlignment
            Get
                Return If(BusinessBasics.GetIErrorProviderHost(TryCast(ParentContainer, Control))?.ErrorProviderIconAlignment, ErrorIconAlignment.MiddleRight)

            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property ErrorProviderIconPadding() As Integer
            Get
                ' With no host, the padding is -9, which places the icon 9 pixels toward the
                ' control.
                Return If(BusinessBasics.GetIErrorProviderHost(TryCast(ParentContainer, Control))?.ErrorProviderIconPadding, -9)

            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property ErrorProviderRequiredFieldDesc() As String
            Get
                ' With no host, the description for a required field falls back to this fixed
                ' English text.
                Return If(BusinessBasics.GetIErrorProviderHost(TryCast(ParentContainer, Control))?.ErrorProviderRequiredFieldDesc, "This field requires entry.")

            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property UseErrorProvider() As Boolean
            Get
                ' With no host, the error provider is off.
                Return If(BusinessBasics.GetIErrorProviderHost(TryCast(ParentContainer, Control))?.UseErrorProvider, False)

            End Get
        End Property

        Friend ReadOnly Property DependentUponBOs() As BusinessObjectCollection
            Get
                Return _DependendUponBOs

            End Get
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Friend Property IsAddedRecord() As Boolean
            Get
                Return _IsAddedRecord

            End Get
            Set(ByVal value As Boolean)
                _IsAddedRecord = value

            End Set
        End Property

        ''' <summary>
        ''' This is a Shared property, so every BusinessLayer instance uses the same collection.
        ''' Keys must therefore be unique across all business objects, not just within one form.
        ''' </summary>
        Friend Shared ReadOnly Property SharedDataTables() As SharedDataTableCollection
            Get
                Return _SharedTables

            End Get
        End Property

        <Category("StrataFrame: Auditing"), DefaultValue(False),
            Description("Determines whether changes to the data in this business object should be audited.  Updates and deletes are audited when this property is set to True.")>
        Public Property AuditDataChanges() As Boolean
            Get
                Return _AuditDataChanges

            End Get
            Set(ByVal value As Boolean)
                _AuditDataChanges = value

            End Set
        End Property

        <Category("StrataFrame: Auditing"), DefaultValue(False),
            Description("Determines whether changes to the data in this business object should never be audited.  This property overrides the AuditDataChanges property of the business object as well as the AuditDataChanges property of the CurrentUser.")>
        Public Property NeverAuditDataChanges() As Boolean
            Get
                Return _NeverAuditDataChanges

            End Get
            Set(ByVal value As Boolean)
                _NeverAuditDataChanges = value

            End Set
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
            EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Property DoNotSynchronizeEvents() As Boolean
            Get
                Return _DoNotSynchronizeEvents

            End Get
            Set(ByVal value As Boolean)
                _DoNotSynchronizeEvents = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"),
            Description("The String[] containing the fields that should be excluded from inserts."),
            DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public Property FieldsToExcludeFromInsert() As String()
            Get
                Return _FieldsToExcludeFromInsert

            End Get
            Set(ByVal value As String())
                _FieldsToExcludeFromInsert = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"),
            Description("The String[] containing the fields that should be excluded from updates."),
            DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public Property FieldsToExcludeFromUpdate() As String()
            Get
                Return _FieldsToExcludeFromUpdate

            End Get
            Set(ByVal value As String())
                _FieldsToExcludeFromUpdate = value

            End Set
        End Property

        Public ReadOnly Property AreChangedEventsPaused() As Boolean
            Get
                Return _AreChangedEventsPaused

            End Get
        End Property

        Public ReadOnly Property PrimaryKeyPostPreSaveValues() As PrePostPkValuesDictionary
            Get
                Return _PrimaryKeyPostPreSaveValues

            End Get
        End Property

        <Category("StrataFrame: Business Layer"), DefaultValue(""),
            Description("The key that will be used to share the DataTable within this business object with other business objects.")>
        Public Property SharedDataTableKey() As String
            Get
                Return _SharedDataTableKeyExternal

            End Get
            Set(ByVal value As String)
                ' Nothing clears sharing the same as an empty string.
                If value Is Nothing Then value = String.Empty
                ' The comparison is against the effective key, which includes the internal key, so
                ' assigning the internal key that is already in use changes nothing.
                If Not _SharedDataTableKey.Equals(value) Then
                    If Not Me.DesignMode Then
                        ' References are removed while the old key is still in effect, before the
                        ' key changes, because the collection locates this object by its current
                        ' key.
                        _SharedTables.RemoveReferencesToBusinessObject(Me)

                    End If
                    _SharedDataTableKeyExternal = value

                    If Not String.IsNullOrEmpty(value) Then
                        If Not Me.DesignMode Then
                            ' Registration happens only after the new key is stored, so the
                            ' collection files this object under the new key.
                            _SharedTables.AddBusinessObjectTable(Me)
                            ' The table in use has just been swapped, so listeners are told to
                            ' treat it as refilled.
                            OnCurrentDataTableRefilled()

                        End If

                    Else
                        ' Clearing the key also raises the refill notification, and does so in
                        ' design mode as well, because reads now fall back to the internal or
                        ' local table.
                        OnCurrentDataTableRefilled()

                    End If

                End If

            End Set
        End Property

        <Category("StrataFrame: Business Layer"), DefaultValue(False),
            Description("Determines whether this business object will share it's current row index with the other business objects that are sharing the same internal data table.")>
        Public Property SharedDataTableKeyShareRowIndex() As Boolean
            Get
                Return _SharedDataTableShareRowIndex

            End Get
            Set(ByVal value As Boolean)
                _SharedDataTableShareRowIndex = value
                If value Then
                    ' Turning sharing on takes the row index of the shared table right away.
                    ' Turning it off only stops future index changes from being pushed to the
                    ' others.
                    _SharedTables.SetCurrentRowIndexIfAvailable(Me)

                End If

            End Set
        End Property

        <Category("StrataFrame: Business Layer"), DefaultValue(GetType(CheckFieldSecurityType), "WhenPermissionKeySet"),
            Description("Indicates when the business object should check field-level security.")>
        Public Property CheckSecurityOnFields() As CheckFieldSecurityType
            Get
                Return _CheckSecurityOnFields

            End Get
            Set(ByVal value As CheckFieldSecurityType)
                _CheckSecurityOnFields = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(GetType(CollisionNotificationOptions), "RaiseEvent"),
            Description("Indicates whether to throw an exception or raise an event when a concurrency exception is reached while saving.")>
        Public Property CollisionNotificationType() As CollisionNotificationOptions
            Get
                Return _CollisionNotificationType

            End Get
            Set(ByVal value As CollisionNotificationOptions)
                _CollisionNotificationType = value

            End Set
        End Property

        <Category("StrataFrame: Form Include"), DefaultValue(False),
            Description("Determines whether this business object's Add() method will be called when Add() is called on the business object's parent form and the form's IncludeInFormAddType is set to DeterminedByBusinessObject.")>
        Public Property IncludeInFormAdd() As Boolean
            Get
                Return _IncludeInFormAdd

            End Get
            Set(ByVal value As Boolean)
                _IncludeInFormAdd = value

            End Set
        End Property

        <Category("StrataFrame: Form Include"), DefaultValue(False),
            Description("Determines whether this business object's DeleteCurrentRow() method will be called when Delete() is called on the business object's parent form and the form's IncludeInFormDeleteType is set to DeterminedByBusinessObject.")>
        Public Property IncludeInFormDelete() As Boolean
            Get
                Return _IncludeInFormDelete

            End Get
            Set(ByVal value As Boolean)
                _IncludeInFormDelete = value

            End Set
        End Property

        <Category("StrataFrame: Form Include"), DefaultValue(False),
            Description("Determines whether this business object's Edit() method will be called when Edit() is called on the business object's parent form and the form's IncludeInFormEditType is set to DeterminedByBusinessObject.")>
        Public Property IncludeInFormEdit() As Boolean
            Get
                Return _IncludeInFormEdit

            End Get
            Set(ByVal value As Boolean)
                _IncludeInFormEdit = value

            End Set
        End Property

        <Category("StrataFrame: Form Include"), DefaultValue(False),
            Description("Determines whether this business object's Navigate() method will be called when Navigate() is called on the business object's parent form and the form's IncludeInFormNavigateType is set to DeterminedByBusinessObject.")>
        Public Property IncludeInFormNavigate() As Boolean
            Get
                Return _IncludeInFormNavigate

            End Get
            Set(ByVal value As Boolean)
                _IncludeInFormNavigate = value

            End Set
        End Property

        <Category("StrataFrame: Form Include"), DefaultValue(True),
            Description("Determines whether this business object's Save() method will be called when Save() is called on the business object's parent form and the form's IncludeInFormSaveType is set to DeterminedByBusinessObject.")>
        Public Property IncludeInFormSave() As Boolean
            Get
                Return _IncludeInFormSave

            End Get
            Set(ByVal value As Boolean)
                _IncludeInFormSave = value

            End Set
        End Property

        <Category("StrataFrame: Form Include"), DefaultValue(False),
            Description("Determines whether this business object's Undo() method will be called when Undo() is called on the business object's parent form and the form's IncludeInFormUndoType is set to DeterminedByBusinessObject.")>
        Public Property IncludeInFormUndo() As Boolean
            Get
                Return _IncludeInFormUndo

            End Get
            Set(ByVal value As Boolean)
                _IncludeInFormUndo = value

            End Set
        End Property

        ''' <summary>
        ''' This property and the field metadata properties that follow always throw in the base
        ''' class. A derived class must override each one that is read.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Overridable ReadOnly Property FieldLengths() As Dictionary(Of String, Integer)
            Get
                Throw New NotImplementedException("A class that inherits from VelmeNex.StrataFrame.BusinessLayer must implement the FieldLengths property.")

            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Overridable ReadOnly Property FieldDbTypes() As Dictionary(Of String, DbType)
            Get
                Throw New NotImplementedException("A class that inherits from VelmeNex.StrataFrame.BusinessLayer must implement the FieldDbTypes property.")

            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Overridable ReadOnly Property FieldEnums() As BusinessLayerFieldEnumDictionary
            Get
                Throw New NotImplementedException("A class that inherits from VelmeNex.StrataFrame.BusinessLayer must implement the FieldEnums property.")

            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Overridable ReadOnly Property FieldNativeDbTypes() As Dictionary(Of String, Integer)
            Get
                Throw New NotImplementedException("A class that inherits from VelmeNex.StrataFrame.BusinessLayer must implement the FieldNativeDbTypes property.")

            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Overridable ReadOnly Property FieldPermissionKeys() As Dictionary(Of String, String)
            Get
                Throw New NotImplementedException("A class that inherits from VelmeNex.StrataFrame.BusinessLayer must implement the FieldPermissionKeys property.")

            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Overridable ReadOnly Property AllFieldsList() As List(Of String)
            Get
                Throw New NotImplementedException("A class that inherits from VelmeNex.StrataFrame.BusinessLayer must implement the AllFieldsList property.")

            End Get
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(GetType(ConcurrencyTypeOptions), "Off"),
            Description("Indicates what type of concurrency this business object will use for DELETE commands.")>
        Public Property DeleteConcurrencyType() As ConcurrencyTypeOptions
            Get
                Return _DeleteConcurrencyType

            End Get
            Set(ByVal value As ConcurrencyTypeOptions)
                _DeleteConcurrencyType = value

            End Set
        End Property

        <Category("StrataFrame: Security"), DefaultValue(""),
            Description("The permission key used to determine whether the current user has permission to delete records from this business object."),
            Editor("VelmeNex.StrataFrame.Extensibility.SecurityKeyTypeEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(UITypeEditor))>
        Public Property DeleteSecurityKey() As String
            Get
                Return _DeleteSecurityKey

            End Get
            Set(ByVal value As String)
                _DeleteSecurityKey = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(""),
            Description("The name of the stored procedure that will be used by this business object for DELETE commands.  If this value is not set, then ""Tablename_Delete"" will be assumed.")>
        Public Property DeleteStoredProcedureName() As String
            Get
                Return _DeleteStoredProcedureName

            End Get
            Set(ByVal value As String)
                _DeleteStoredProcedureName = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(False),
            Description("Determines whether records from this business object will be deleted from the data source using stored procedures.")>
        Public Property DeleteUsingStoredProcedure() As Boolean
            Get
                Return _DeleteUsingStoredProcedure

            End Get
            Set(ByVal value As Boolean)
                _DeleteUsingStoredProcedure = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(True),
            Description("Determines whether the server values for a record will be retrieved for comparision agains the local values if a concurrency exception is encountered.")>
        Public Property GetServerValuesOnConcurrencyException() As Boolean
            Get
                Return _GetServerValuesOnConcurrencyException

            End Get
            Set(ByVal value As Boolean)
                _GetServerValuesOnConcurrencyException = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(""),
            Description("The name of the stored procedure that will be used by this business object for INSERT commands.  If this value is not set, then ""Tablename_Insert"" is assumed.")>
        Public Property InsertStoredProcedureName() As String
            Get
                Return _InsertStoredProcedureName

            End Get
            Set(ByVal value As String)
                _InsertStoredProcedureName = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(False),
            Description("Determines whether stored procedures will be used by this business object for INSERT commands.")>
        Public Property InsertUsingStoredProcedure() As Boolean
            Get
                Return _InsertUsingStoredProcedure

            End Get
            Set(ByVal value As Boolean)
                _InsertUsingStoredProcedure = value

            End Set
        End Property

        Public ReadOnly Property IsCheckingRules() As Boolean
            Get
                Return _IsCheckingRules

            End Get
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(""),
            Description("The name of the Oracle sequence that is used for the primary key of the table.  If this value is not set, then the name ""TableName_Sequence"" will be used.")>
        Public Property OracleSequenceName() As String
            Get
                Return _OracleSequenceName

            End Get
            Set(ByVal value As String)
                _OracleSequenceName = value

            End Set
        End Property

        ''' <summary>
        ''' This is Overridable, so a derived class can fix the value regardless of what the
        ''' designer stored.
        ''' </summary>
        <Category("StrataFrame: CRUD"), DefaultValue(True),
            Description("Determines whether the primary key for this business object is auto-incremented within the data source (assigned by the database rather than by the client).")>
        Public Overridable Property PrimaryKeyIsAutoIncremented() As Boolean
            Get
                Return _PrimaryKeyIsAutoIncremented

            End Get
            Set(ByVal value As Boolean)
                _PrimaryKeyIsAutoIncremented = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(False),
            Description("Determines if the primary key field is updatable.  This property allows primary key fields that are not auto-incrementing to be used while preventing an update error if the field is not updatable (i.e. Guid Primary Keys).")>
        Public Overridable Property PrimaryKeyIsUpdatable() As Boolean
            Get
                Return _PrimaryKeyIsUpdatable

            End Get
            Set(ByVal value As Boolean)
                _PrimaryKeyIsUpdatable = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(""),
            Description("The field within this business object that represent the row version or timestamp of the row.")>
        Public Property RowVersionOrTimestampColumn() As String
            Get
                Return _RowVersionOrTimestampColumn

            End Get
            Set(ByVal value As String)
                _RowVersionOrTimestampColumn = value

            End Set
        End Property

        <Category("StrataFrame: Business Layer"), DefaultValue(True),
            Description("Determines whether the business object will be set to dirty immediately upon a call to Edit().")>
        Public Property SetDirtyOnEdit() As Boolean
            Get
                Return _SetDirtyOnEdit

            End Get
            Set(ByVal value As Boolean)
                _SetDirtyOnEdit = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue("@"),
            Description("The value that will be prepended to the names of fields to form the values for the stored procedure parameters.")>
        Public Property StoredProcedureParameterPrefix() As String
            Get
                Return _StoredProcedureParameterPrefix

            End Get
            Set(ByVal value As String)
                _StoredProcedureParameterPrefix = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(GetType(ConcurrencyTypeOptions), "OptimisticAllFields"),
            Description("Indicates what type of concurrency this business object will use for UPDATE commands.")>
        Public Property UpdateConcurrencyType() As ConcurrencyTypeOptions
            Get
                Return _UpdateConcurrencyType

            End Get
            Set(ByVal value As ConcurrencyTypeOptions)
                _UpdateConcurrencyType = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(""),
            Description("The name of the stored procedure that will be used by this business object for UPDATE commands.  If this value is not set, ""Tablename_Update"" will be assumed.")>
        Public Property UpdateStoredProcedureName() As String
            Get
                Return _UpdateStoredProcedureName

            End Get
            Set(ByVal value As String)
                _UpdateStoredProcedureName = value

            End Set
        End Property

        <Category("StrataFrame: CRUD"), DefaultValue(False),
            Description("Determines whether this business object will use stored procedures for UPDATE commands.")>
        Public Property UpdateUsingStoredProcedure() As Boolean
            Get
                Return _UpdateUsingStoredProcedure

            End Get
            Set(ByVal value As Boolean)
                _UpdateUsingStoredProcedure = value

            End Set
        End Property

#End Region

    End Class

End Namespace
