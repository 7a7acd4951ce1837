' Holds the configurable and runtime state of a business object: designer-visible settings for the
' data source, security keys, save, navigation and filtering behaviour, parent/child links and the
' hosting container, plus accessors over the current DataTable. Most properties are thin wrappers
' over backing fields that other parts of the class read. A few have side effects: DataSourceKey
' validates the key once the object is loaded and resets the data layer, ParentBusinessObject
' moves this object between parents' child lists, ParentContainer registers with its container and
' derives the parent form, and Filter and Sort reposition the current row. Row access goes through
' _CurrentDataTable.DefaultView, so Count, CurrentRow, Filter and Sort all work on the filtered,
' sorted and row-state-filtered view rather than on the raw table. In design mode several getters
' ask the designer host for a value instead of relying on the stored field.
Imports System.Reflection
Imports System.IO
Imports System.ComponentModel

Namespace Business
Partial Public Class BusinessLayer
    Inherits BusinessLayerBase

#Region " Private Members "

#Region " Backing Fields "
    ''' <summary>
    ''' Gates the data source check in the DataSourceKey setter. While it is False, any key is
    ''' stored without being looked up in the data source collection.
    ''' </summary>
    Private _Loaded As Boolean

    Private _AddSecurityKey As String
    Private _AllowNullValuesOnNewRow As Boolean
    Private _CheckCurrentRowBeforeNavigate As Boolean
    Private _DataAccessLayerThreads As Integer
    Private _DataSourceKey As String
    Private _EditSecurityKey As String
    Private _ErrorSavingMode As ErrorSavingOptions
    ''' <summary>
    ''' When True, IsDirty reports False without inspecting the table, because the row changes can
    ''' no longer be examined at that point.
    ''' </summary>
    Private _IsSavedOnTransaction As Boolean
    Private _ManageUIReadOnlyState As Boolean
    Private _ManageSecurityReadOnlyState As Boolean
    Private _QuerySecurityKey As String
    Private _ParentRelationship As IBusinessParentRelationship
    Private _RetrieveConcurrencyRowHandler As BusinessLayer.RetrieveConcurrencyRowDelegate
    ''' <summary>
    ''' Written by the Sort setter before the view's Sort is changed, so it holds the last sort
    ''' expression requested through this object.
    ''' </summary>
    Private _SavedSort As String

#End Region

#End Region

#Region " Public Properties "

#Region " DataBasics specific "
    ''' <summary>
    ''' Selects which registered data source the data layer talks to. Setting it both validates the
    ''' key (once loaded) and asks the data layer to reset its data source.
    ''' </summary>
    <Category("StrataFrame: Framework")> _
    <Description("specifies the DataSourceKey of the DbDataSourceItem this busines object will use to communicate with the database.")> _
    <DefaultValue("")> _
    Public Property DataSourceKey As String
        Get
            Return _DataSourceKey
        End Get
        Set(ByVal value As String)
            ' The new key is stored only after this check, so an unknown key leaves the old one in
            ' place. The check runs only once the object is loaded, so any value is accepted
            ' during designer initialization.
            If _Loaded AndAlso Not VelmeNex.StrataFrame.Data.DataLayer.DataSources.ContainsKey(value) Then
                Throw New BusinessLayerException("The specified data source [" & value & "] could not be located in the DataBasics.DataSources collection.")
            End If
            _DataSourceKey = value

            ' A failure while resetting the data layer is swallowed, so the new key stays stored
            ' even if the data layer could not switch to it.
            Try
                _DataLayer.ResetDataSource()
            Catch ex As Exception
                'suppress
            End Try
        End Set
    End Property

#Region " InitializationPriority "
    'this property is used to ensure that the business objects are constructed in an order set by the designer.
    Private _InitializationPriority As Integer
    ''' <summary>
    ''' The value is only stored here. Ordering by it is left to whatever enumerates the objects
    ''' registered for form-load initialization, which the ParentContainer setter does through
    ''' AddObjectToInitOnLoad.
    ''' </summary>
    Public Property InitializationPriority As Integer Implements UI.IInitOnFormLoad.InitializationPriority
        Get
            Return _InitializationPriority
        End Get
        Set(ByVal value As Integer)
            _InitializationPriority = value
        End Set
    End Property
#End Region


#End Region

#Region " DataLayer "

    ''' <summary>
    ''' Stored only; the data access layer reads it to decide how many threads persist changes
    ''' during a save.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Indicates how many threads will be used by the internal data access layer to persist changes within this business object to the database during a save.")> _
    <DefaultValue(1)> _
    Public Property DataAccessLayerThreads As Integer
        Get
            Return _DataAccessLayerThreads
        End Get
        Set(ByVal value As Integer)
            _DataAccessLayerThreads = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses when saved rows have AcceptChanges applied. This setting matters for IsDirty, which
    ''' can only detect changes that have not yet been accepted.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Determines when the changes to a saved DataRow will be accepted.")> _
    <DefaultValue(GetType(AcceptRowChangesOptions), "AcceptAfterRowSaved")> _
    Public Property AcceptRowChangesMode As AcceptRowChangesOptions
        Get
            Return _AcceptRowChangesMode
        End Get
        Set(ByVal value As AcceptRowChangesOptions)
            _AcceptRowChangesMode = value
        End Set
    End Property

    <Category("StrataFrame: Security")> _
    <Description("The permission key used to determine whether the current user has permission to add new records to this business object.")> _
    <DefaultValue("")> _
    <Editor("VelmeNex.StrataFrame.Extensibility.SecurityKeyTypeEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property AddSecurityKey As String
        Get
            Return _AddSecurityKey
        End Get
        Set(ByVal value As String)
            _AddSecurityKey = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses between failing on the first save error and continuing. The value is only stored
    ''' here and read by the save logic.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Determines how the business object will proceed when an error has occurred while saving records to the database.")> _
    <DefaultValue(GetType(ErrorSavingOptions), "FailOnError")> _
    Public Property ErrorSavingMode As ErrorSavingOptions
        Get
            Return _ErrorSavingMode
        End Get
        Set(ByVal value As ErrorSavingOptions)
            _ErrorSavingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the field's list itself rather than a copy, so changes made through it are seen
    ''' directly by this object. It is hidden from the designer because the list is filled at run
    ''' time by the ParentBusinessObject setter on the children.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ChildBusinessObjects As List(Of BusinessLayer)
        Get
            Return _ChildBusinessObjects
        End Get
    End Property

    <Category("StrataFrame: Business Layer")> _
    <Description("Indicates how this business object will automatically filter child business objects to synchronize the records visible within the relationship.")> _
    <DefaultValue(GetType(AutoChildFilterOptions), "Off")> _
    Public Property ChildAutoFilterOption As AutoChildFilterOptions
        Get
            Return _ChildAutoFilterOption
        End Get
        Set(value As AutoChildFilterOptions)
            ' The children are re-filtered on every assignment, even when the new option equals
            ' the old one.
            _ChildAutoFilterOption = value

            'Something just changed here - we have to re-filter the Child Records
            Call FilterChildRecords()
        End Set
    End Property

    ''' <summary>
    ''' Kept so existing assignments still compile. The getter always returns Nothing and the setter
    ''' discards its value, so setting it has no effect on serialization.
    ''' </summary>
    <Obsolete("CustomInternalDataTableFormatter is no longer used. DataTable serialization uses WriteXml/ReadXml.")> _
    Public Shared Property CustomInternalDataTableFormatter As Object
        Get
            Return Nothing
        End Get
        Set(value As Object)
            'Old versions of BusinessLayer would serialize the contents
            'of the _CurrentDataTable using BinaryFormatter or a CustomInternalDataTableFormatter.
            'The new version will serialize using the DataTable WriteXml/ReadXml.
        End Set
    End Property

    ''' <summary>
    ''' Only stored here. As the description says, this key drives auditing of queries and does not
    ''' restrict them.
    ''' </summary>
    <Category("StrataFrame: Security")> _
    <Description("The permission key used to determine whether audit records should be generated when queryies are processed through this business object.  NOTE: this business object will not limit queries through this permission, but only audit them.")> _
    <DefaultValue("")> _
    <Editor("VelmeNex.StrataFrame.Extensibility.SecurityKeyTypeEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property QuerySecurityKey As String
        Get
            Return _QuerySecurityKey
        End Get
        Set(ByVal value As String)
            _QuerySecurityKey = value
        End Set
    End Property

#End Region

#Region " Parent Business Object "

    <Category("StrataFrame: Business Layer")> _
    <Description("The business object that will be this business object's parent business object.")> _
    <DefaultValue(CType(Nothing, BusinessLayer))> _
    <Editor("VelmeNex.StrataFrame.Extensibility.ParentBusinessObjectTypeEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property ParentBusinessObject As BusinessLayer
        Get
            Return _ParentBusinessObject
        End Get
        Set(ByVal Value As BusinessLayer)
            ' Any exception from detaching, attaching or the event handler is swallowed. In that
            ' case the change event may not be raised, and the parent field may already hold the
            ' new value.
            Try
                Dim oldBusinessObject As BusinessLayer
                ' At design time, neither parent's child list is touched and oldBusinessObject
                ' stays Nothing, so the change event reports Nothing as the old parent.
                If Not Me.DesignMode Then
                    oldBusinessObject = _ParentBusinessObject
                    If Not _ParentBusinessObject Is Nothing Then
                        ' The object is removed from the old parent before the new one is stored.
                        ' Reassigning the same parent therefore removes the object and then adds
                        ' it back, which moves it to wherever AddChildBusinessObject places it.
                        _ParentBusinessObject.RemoveChildBusinessObject(Me)
                    End If
                End If
                ' The field is updated before the new parent is notified, so the new parent sees
                ' this object already pointing at it during AddChildBusinessObject.
                _ParentBusinessObject = Value
                If Not Value Is Nothing Then
                    If Not Me.DesignMode Then
                        Value.AddChildBusinessObject(Me)
                    End If
                End If

                ' The event is raised after both detaching and attaching, and even when the new
                ' value is Nothing, so handlers see the final state.
                OnParentBusinessObjectChanged(New ParentBusinessObjectChangedEventArgs(oldBusinessObject, _ParentBusinessObject))

            Catch ex As Exception
                'supress
            End Try
        End Set
    End Property
    Private _ParentBusinessObject As BusinessLayer
    Private _ChildBusinessObjects As List(Of BusinessLayer)
    Private _ParentContainer As VelmeNex.StrataFrame.UI.Windows.Forms.IContainerControl
    Private _AcceptRowChangesMode As AcceptRowChangesOptions
    Private _ChildAutoFilterOption As AutoChildFilterOptions
#End Region

    ''' <summary>
    ''' Describes how this object's type relates to its parent's type. It overrides the base
    ''' property and is only stored here; the designer edits it through the custom editor and type
    ''' converter named in the attributes.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("The BusinessParentRelationship object that defines the relationship between this business object type and the parent business object type.")> _
    <Editor("VelmeNex.StrataFrame.Extensibility.BusinessParentRelationshipEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    <TypeConverter("VelmeNex.StrataFrame.Extensibility.BusinessParentRelationshipTypeConverter, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7")> _
    Public Overrides Property ParentRelationship() As IBusinessParentRelationship
        Get
            Return _ParentRelationship
        End Get
        Set(ByVal value As IBusinessParentRelationship)
            _ParentRelationship = value
        End Set
    End Property

#Region " BusinessLayer specific properties "

    ''' <summary>
    ''' When True, a rules check that finds broken rules moves CurrentRowIndex to the first
    ''' offending row. The value is only stored here.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Dtermines whether the business object will Navigate() the CurrentRowIndex to the first record within the business object that has broken rules after a rules check.")> _
    <DefaultValue(True)> _
    Public Property AutoNavigateToFirstBrokenRow As Boolean
        Get
            Return _AutoNavigateToFirstBrokenRow
        End Get
        Set(ByVal value As Boolean)
            _AutoNavigateToFirstBrokenRow = value
        End Set
    End Property

    ''' <summary>
    ''' The Content serialization setting makes the designer write out the items of the collection
    ''' instead of assigning a new collection object.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("The RequiredFieldsCollection that defines the fields within the business object that are required.  If a required field is not populated, then a broken rule will be automatically added to the business object.")> _
    <Editor("VelmeNex.StrataFrame.Extensibility.RequiredFieldsEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Overridable Property RequiredFields As RequiredFieldsCollection

    ''' <summary>
    ''' Hidden from the designer because a delegate cannot be persisted there. It must be assigned
    ''' in code.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property RetrieveConcurrencyRowHandler As RetrieveConcurrencyRowDelegate
        Get
            Return _RetrieveConcurrencyRowHandler
        End Get
        Set(ByVal value As RetrieveConcurrencyRowDelegate)
            _RetrieveConcurrencyRowHandler = value
        End Set
    End Property


    'Note:  by using this Shadows here, the designer properly persists the values to the designer
    'file, and we no longer have to persist them at design time.
    <Category("StrataFrame: Non-Editable")> _
    <Description("The SQL server table name.")> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable ReadOnly Property TableName() As String
        Get
            ' Each derived business object must override this; the base getter always throws.
            ' TableNameAndSchema and the CurrentRow error message call it, so they fail too
            ' without an override.
            Throw New NotImplementedException("The class [" & Me.GetType.FullName & "] must override the property 'TableName' since it derives from VelmeNex.StrataFrame.Business.BusinessLayer.")
        End Get
    End Property

    <Category("StrataFrame: Non-Editable")> _
    <Description("The SQL server table schema.")> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable ReadOnly Property TableSchema() As String
        Get
            Throw New NotImplementedException("A class derived from " & GetType(BusinessLayer).FullName & " must override the property 'TableSchema'")
        End Get
    End Property

    <Category("StrataFrame: Non-Editable")> _
    <Description("The table name and schema in the format of [schema].[tablename]")> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property TableNameAndSchema() As String
        Get
            ' Builds a bracketed two-part name from the overridden properties. For example, schema
            ' dbo and table Customers give [dbo].[Customers]. Any brackets inside the names are
            ' not escaped.
            Return "[" & TableSchema & "].[" & TableName & "]"
        End Get
    End Property

    <Category("StrataFrame: Non-Editable")> _
    <Description("The SQL server database name.")> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable ReadOnly Property Database() As String
        Get
            ' Like TableName and TableSchema, this must be overridden; the base getter always
            ' throws.
            Throw New NotImplementedException("A class derived from " & GetType(BusinessLayer).FullName & " must override the property 'Database'")
        End Get
    End Property

    <Category("StrataFrame: Non-Editable")> _
    <Description("The field name of the primary key in the SQL server table associated with this business object. (Can only be changed in the partial class).")> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides ReadOnly Property PrimaryKeyFields() As String()
        Get
            ' This overrides the base class property but still throws. Sort and PrimaryKeyField
            ' both rely on a derived override that returns at least one field.
            Throw New NotImplementedException("A class derived from " & GetType(BusinessLayer).FullName & " must override the property 'PrimaryKeyFields'")
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property PrimaryKeyField As String
        Get
            'NOTE: since this is now a string array
            'we should always have 1 value
            If Me.PrimaryKeyFields.Length = 1 Then
                Return Me.PrimaryKeyFields(0)
            Else
                Throw New BusinessLayerException("The PrimaryKeyFields property must have exactly 1 field to use the PrimaryKeyField property.")

            End If


        End Get

    End Property


    ''' <summary>
    ''' Only stored here; the data access code decides whether to request change notifications for
    ''' the current select.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Indicates if notifications should be received from the SQL server when the data associated with the current select statement changes for any reason.")> _
    <DefaultValue(False)> _
    Public Property ReceiveQueryNotifications As Boolean
        Get
            Return _ReceiveQueryNotifications
        End Get
        Set(ByVal value As Boolean)
            _ReceiveQueryNotifications = value
        End Set
    End Property
#End Region

#Region " Internal/Private "

    Private _ReceiveQueryNotifications As Boolean

#End Region
#End Region

#Region " Private Members "
    Private _ShowDeletedRows As Boolean
#End Region

#Region " Public Properties "
#Region " BusinessLayer Specific "

    ''' <summary>
    ''' Switches the default view's RowStateFilter between current rows only and current plus
    ''' deleted rows. Count, CurrentRow, Filter and navigation are therefore affected, because they
    ''' all read DefaultView.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Determines whether or not the exposed data includes the deleted rows in the underlying data table.")> _
    <DefaultValue(False)> _
    Public Property ShowDeletedRows As Boolean
        Get
            Return _ShowDeletedRows
        End Get
        Set(ByVal value As Boolean)
            ' With no table yet, only the flag is stored. The view is not changed until some other
            ' code applies the flag.
            Try
                If Not _CurrentDataTable Is Nothing Then
                    If value Then
                        _CurrentDataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows Or DataViewRowState.Deleted
                    Else
                        _CurrentDataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
                    End If
                End If

            Catch ex As Exception
                'Suppress if for some reason we cannot set it because data is not bound or ever will be
            End Try

            ' The flag is stored even when applying the filter failed, so the field and the view's
            ' actual RowStateFilter can disagree.
            _ShowDeletedRows = value

        End Set

    End Property

    ''' <summary>
    ''' Only stored here; NewRow reads it when it initializes new rows.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("When True, the NewRow() function will automatically initialze the row to prevent any DBNull values from occurring.")> _
    <DefaultValue(False)> _
    Public Property AllowNullValuesOnNewRow As Boolean
        Get
            Return _AllowNullValuesOnNewRow
        End Get
        Set(ByVal value As Boolean)
            _AllowNullValuesOnNewRow = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored here. Together with ManageSecurityReadOnlyState, the binding logic uses it to
    ''' decide whether bound controls become editable.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Allows the forms editing state to determine of the controls bound to the business object are in edit or read only state.")> _
    <DefaultValue(True)> _
    Public Property ManageUIReadOnlyState As Boolean
        Get
            Return _ManageUIReadOnlyState
        End Get
        Set(ByVal value As Boolean)
            _ManageUIReadOnlyState = value
        End Set
    End Property

    <Category("StrataFrame: Business Layer")> _
    <Description("Used in associated with Role-Based Security.  When True, if a BO field is denied access, and the ManageUIReadonlyState is set to false, this property will make the determining decision as to whether or not the BindingEditable property will be set.  In short, set this property to True to always prevent access to a field if the security permission denies access.")> _
    <DefaultValue(True)> _
    Public Property ManageSecurityReadOnlyState As Boolean
        Get
            Return _ManageSecurityReadOnlyState
        End Get
        Set(ByVal value As Boolean)
            _ManageSecurityReadOnlyState = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Navigate checks the rules on the current row before moving. The value is only
    ''' stored here.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("If true, the business object will check the rules on the current row before attempting to navigate when Navigate() is called")> _
    <DefaultValue(True)> _
    Public Property CheckCurrentRowBeforeNavigate As Boolean
        Get
            Return _CheckCurrentRowBeforeNavigate
        End Get
        Set(ByVal value As Boolean)
            _CheckCurrentRowBeforeNavigate = value
        End Set
    End Property


    'We want to offer a default property called "Item"
    Default Public Property Item(ByVal FieldName As String) As Object
        Get
            'Get the PropertyDescriptor
            Dim descriptor As PropertyDescriptor
            ' Field access by name goes through the object's property descriptors, so reads and
            ' writes pass through the same typed properties that data binding uses rather than
            ' touching the DataRow directly.
            descriptor = Me.GetDescriptor(FieldName)

            'Return the value from GetValue
            Return descriptor.GetValue(Me)
        End Get
        Set(ByVal value As Object)
            'Get the PropertyDescriptor
            Dim descriptor As PropertyDescriptor
            ' Writing uses the same descriptor, so any logic in the matching property setter runs,
            ' just as it would when assigning the property directly.
            descriptor = Me.GetDescriptor(FieldName)

            'call SetValue
            descriptor.SetValue(Me, value)
        End Set
    End Property

    ''' <summary>
    ''' Read-only to callers; the state changes only through InternalEditingState or by direct
    ''' assignment to _EditingState within the class.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property EditingState As BusinessEditingState
        Get
            Return _EditingState
        End Get
    End Property

    <Category("StrataFrame: Security")> _
    <Description("The permission key used to determine whether the current user has permission to edit records within this business object.")> _
    <DefaultValue("")> _
    <Editor("VelmeNex.StrataFrame.Extensibility.SecurityKeyTypeEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property EditSecurityKey As String
        Get
            Return _EditSecurityKey
        End Get
        Set(ByVal value As String)
            _EditSecurityKey = value
        End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public WriteOnly Property InternalEditingState As BusinessEditingState
        Set(ByVal value As BusinessEditingState)
            ' Write-only counterpart of EditingState. It lets code outside the class set the
            ' editing state without exposing a public setter on EditingState.
            _EditingState = value
        End Set
    End Property

#End Region

    Private _EditingState As BusinessEditingState

    ''' <summary>
    ''' The base class always answers False; derived classes can override it to return True.
    ''' </summary>
    Public Overridable ReadOnly Property ShouldNativeDbTypesBeConverted As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Because Count reads the default view, an object whose rows are all filtered out, or
            ' all deleted while ShowDeletedRows is False, reports empty even if the table holds
            ' rows.
            Return Count = 0

        End Get
    End Property


#Region " Figure out how to blend.......  Can probably leave here for now "

#Region " Parent Container "

    ''' <summary>
    ''' At design time the getter finds the container from the design surface. At run time it only
    ''' returns what the setter stored.
    ''' </summary>
    <Browsable(False)> _
    Public Shadows Property ParentContainer As VelmeNex.StrataFrame.UI.Windows.Forms.IContainerControl
        Get
            ' Any failure during the designer lookup is swallowed, and the stored value (possibly
            ' Nothing) is returned.
            Try
                'try to find it from the design surface
                If _ParentContainer Is Nothing AndAlso Me.DesignMode Then
                    Dim designerHost As System.ComponentModel.Design.IDesignerHost = Me.GetService(GetType(System.ComponentModel.Design.IDesignerHost))
                    Dim oForm As UI.Windows.Forms.BaseForm = Nothing

                    If designerHost IsNot Nothing Then
                        'if the root of the design surface is another Business Object, then we cannot do this!
                        If System.Array.IndexOf(designerHost.RootComponent.GetType.GetInterfaces, GetType(UI.Windows.Forms.IContainerControl)) > -1 OrElse designerHost.RootComponent Is Me Then
                            If Not designerHost.RootComponent Is Me Then
                                _ParentContainer = CType(designerHost.RootComponent, UI.Windows.Forms.IContainerControl)

                                'Set the PrimaryBusinessObject designer property
                                Try
                                    ' The cast throws when the container is not a BaseForm, and
                                    ' that is swallowed. This object becomes the form's
                                    ' PrimaryBusinessObject only if the form has none yet, so the
                                    ' first business object looked up this way on a form wins.
                                    oForm = CType(_ParentContainer, UI.Windows.Forms.BaseForm)
                                    If oForm.PrimaryBusinessObject Is Nothing Then
                                        oForm.PrimaryBusinessObject = Me
                                    End If
                                Catch ex As Exception
                                    'Supress - ParentContainer was not a BaseForm
                                End Try


                            Else
                                _ParentContainer = Nothing
                            End If
                        Else
                            ' The designer user is warned through a message box. Because the field
                            ' stays Nothing, the warning appears again on each later read at
                            ' design time.
                            MsgBox("The object that the business object has been dropped on must implement " & vbCrLf & _
                                    "VelmeNex.StrataFrame.UI.Windows.Forms.IContainerControl.", MsgBoxStyle.Exclamation, "Invalid StrataFrame Container")
                            _ParentContainer = Nothing

                        End If


                    End If
                End If
            Catch ex As Exception
                'suppress;
            End Try
            Return _ParentContainer
        End Get
        Set(ByVal value As VelmeNex.StrataFrame.UI.Windows.Forms.IContainerControl)
            ' At run time, assigning a container registers this object with it, both as a business
            ' object and for form-load initialization. This happens on every assignment, including
            ' reassigning the same container, and assigning Nothing does not unregister from the
            ' old one.
            If Not Me.DesignMode AndAlso Not value Is Nothing Then
                value.AddBusinessObject(Me)
                value.AddObjectToInitOnLoad(Me)
            End If

            _ParentContainer = value

            ' The parent form is resolved right away. It is the container itself when it is a
            ' BaseForm, otherwise the ParentForm of a ContainerControl if that is a BaseForm, and
            ' Nothing in every other case.
            Dim oForm As UI.Windows.Forms.BaseForm = TryCast(_ParentContainer, UI.Windows.Forms.BaseForm)
            Dim oContainer As System.Windows.Forms.ContainerControl
            If oForm IsNot Nothing Then
                _ParentForm = oForm
            Else
                oContainer = TryCast(_ParentContainer, System.Windows.Forms.ContainerControl)
                If oContainer IsNot Nothing Then
                    _ParentForm = TryCast(oContainer.ParentForm, UI.Windows.Forms.BaseForm)
                Else
                    _ParentForm = Nothing
                End If
            End If
        End Set
    End Property

#End Region

    <Browsable(False)> _
    Public ReadOnly Property ParentForm As UI.Windows.Forms.BaseForm
        Get
            Try
                ' The form is resolved lazily only when it is still unknown and a container
                ' exists, so a value found once is kept until the ParentContainer setter changes
                ' it.
                If _ParentForm Is Nothing AndAlso Not _ParentContainer Is Nothing Then
                    'Return the ParentContainer if it is a BaseForm
                    'otherwise return the ParentForm of the ParentContainer.
                    'If the ParentContainer is a form, this still works 
                    'because forms don't have a ParentForm

                    If _ParentContainer.GetType Is GetType(UI.Windows.Forms.BaseForm) OrElse _ParentContainer.GetType.IsSubclassOf(GetType(UI.Windows.Forms.BaseForm)) Then
                        _ParentForm = CType(_ParentContainer, UI.Windows.Forms.BaseForm)
                    Else
                        _ParentForm = CType(CType(_ParentContainer, System.Windows.Forms.ContainerControl).ParentForm, UI.Windows.Forms.BaseForm)
                    End If

                End If
            Catch ex As Exception
                _ParentForm = Nothing
            End Try
            Return _ParentForm

        End Get
    End Property

#End Region

    ''' <summary>
    ''' The value is used to marshal calls back to the UI thread. At design time, when none is set,
    ''' the designer root is used if it implements ISynchronizeInvoke.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overloads Property SynchronizingObject As ISynchronizeInvoke
        Get
            Try
                If _SyncObject Is Nothing Then

                    If Me.DesignMode Then
                        Dim designerHost As System.ComponentModel.Design.IDesignerHost = Me.GetService(GetType(System.ComponentModel.Design.IDesignerHost))


                        If designerHost IsNot Nothing Then
                            Try
                                ' The cast throws when the root does not implement
                                ' ISynchronizeInvoke; that is swallowed, and Nothing is returned.
                                _SyncObject = CType(designerHost.RootComponent, ISynchronizeInvoke)
                            Catch ex As Exception
                                ' Supress
                            End Try
                        End If
                    End If

                End If

            Catch ex As Exception
                'suppress
            End Try
            Return _SyncObject
        End Get
        Set(ByVal value As ISynchronizeInvoke)
            ' The value is stored on the business object first, so it keeps the new value even if
            ' passing it on to the data layer fails.
            _SyncObject = value

            Try
                'Set the DataLayer's SyncObject to the same value as the BO
                _DataLayer.SyncObject = value

            Catch ex As Exception
                'supress
            End Try

        End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CurrentDataTable As DataTable
        Get
            Return _CurrentDataTable
        End Get
    End Property

    ''' <summary>
    ''' Returns the row behind the current position in the default view, not a position in the raw
    ''' table, so the row depends on the active sort and filter.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CurrentRow As DataRow
        Get
            ' Only -1 is checked. For example, with Count 3 and CurrentRowIndex -1, the message
            ' reports both values; an index at or beyond Count fails in the DataView indexer
            ' instead.
            If _CurrentRowIndex = -1 Then
                Throw New BusinessLayerException("The CurrentRow for table '" & TableNameAndSchema & "' could not be evaluated because the CurrentRowIndex is out of range.  Business object record count: " & Count & ".  CurrentRowIndex: " & _CurrentRowIndex & ".")
            End If
            Return _CurrentDataTable.DefaultView(_CurrentRowIndex).Row
        End Get
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CurrentView As DataView
        Get
            ' This requires _CurrentDataTable to be set, like Count, Filter and Sort.
            Return _CurrentDataTable.DefaultView

        End Get
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CurrentRowIndex As Integer
        Get
            Return _CurrentRowIndex
        End Get
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property BindingEditableFieldsToIgnore As List(Of String)
        Get
            Return _BindingEditableFieldsToIgnore
        End Get
        Set(ByVal value As List(Of String))
            _BindingEditableFieldsToIgnore = value
        End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property BoundControls As List(Of UI.Windows.Forms.IBusinessBindable)
        Get
            Return _BoundControls
        End Get
    End Property


    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property BrokenRules As BrokenRulesCollection
        Get
            Return _BrokenRules
        End Get
    End Property


    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Count As Integer
        Get
            ' This counts the rows visible in the default view after RowFilter and RowStateFilter,
            ' not Rows.Count of the table.
            Return _CurrentDataTable.DefaultView.Count
        End Get
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property Filter As String
        Get
            Return _CurrentDataTable.DefaultView.RowFilter
        End Get
        Set(ByVal Value As String)
            ' The comparison ignores case only when the table does, so there a filter that differs
            ' only in letter case is not applied again, and no event or navigation happens.
            If Value.Equals(_CurrentDataTable.DefaultView.RowFilter, If(_CurrentDataTable.CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) = False Then
                _CurrentDataTable.DefaultView.RowFilter = Value
                ' Children are re-filtered here only for the OnCurrentRowChanged option. With
                ' other options they keep their previous filter after this object's filter
                ' changes.
                If _ChildAutoFilterOption = AutoChildFilterOptions.OnCurrentRowChanged Then
                    'filter the children if necessary
                    FilterChildRecords()
                End If

                ' The current row moves to the first row of the newly filtered view before the
                ' FilterChanged event, so handlers see the new position.
                Me.Navigate(BusinessNavigationDirection.First)
                OnFilterChanged(System.EventArgs.Empty)
            End If
        End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property Sort As String
        Get
            Return _CurrentDataTable.DefaultView.Sort
        End Get
        Set(ByVal Value As String)

            ' Primary key values of the current row are captured before sorting, so the same
            ' record can be found again. With Count 0 the array stays filled with Nothing and is
            ' not used.
            Dim originalValues(0 To PrimaryKeyFields.Length - 1) As Object
            If Me.Count > 0 Then
                For index As Integer = 0 To originalValues.Length - 1
                    originalValues(index) = Me.CurrentRow(PrimaryKeyFields(index))
                Next
            End If

            'Set the Sort - this will discard the Current Row, by the time the sort is set, the CurrentRowIndex will be -1
            _SavedSort = Value
            ' Because the view is resorted, positions change. Without the capture and restore, the
            ' object would be left with no current row.
            _CurrentDataTable.DefaultView.Sort = Value

            'NavigateToPrimaryKey method will capture the new primary key
            If Me.Count > 0 Then
                ' The current row moves back to the record that was current before the sort. For
                ' example, if key 42 was at position 0 and a descending sort puts it at position
                ' 5, CurrentRowIndex becomes 5.
                Me.NavigateToPrimaryKey(originalValues)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reports pending changes in the current table, as decided by ChangesExistOnCurrentDataTable.
    ''' Once rows have been saved on a transaction, it always reports False.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property IsDirty As Boolean
        Get
            'If the rows have already been accepted - we cannot check
            Return If(_IsSavedOnTransaction, False, ChangesExistOnCurrentDataTable())

        End Get
    End Property

    ''' <summary>
    ''' Only stored here; the save logic reads it to decide whether the pre- and post-save primary
    ''' key values are cleared before a save.
    ''' </summary>
    <Category("StrataFrame: Business Layer")> _
    <Description("Prior to a business object saving, the pre and post values are reset so that they can be re-captured.  However, there are times, such as a conversion where primary keys may change over many saves, that you want to keep the primary keys for reference.  In this scenario, set this property to True and the values will not be reset")> _
    <DefaultValue(False)> _
    Public Property KeepPreAndPostPrimaryKeyValuesBetweenSaves As Boolean
        Get
            Return _KeepPreAndPostPrimaryKeyValuesBetweenSaves
        End Get
        Set(ByVal value As Boolean)
            If _KeepPreAndPostPrimaryKeyValuesBetweenSaves <> value Then
                _KeepPreAndPostPrimaryKeyValuesBetweenSaves = value
            End If
        End Set
    End Property

#End Region

#Region " Private Variables "
    Private _AutoNavigateToFirstBrokenRow As Boolean
    Private _BrokenRules As BrokenRulesCollection
    Private _BoundControls As List(Of UI.Windows.Forms.IBusinessBindable)
    Private _BindingEditableFieldsToIgnore As List(Of String)
    Private _KeepPreAndPostPrimaryKeyValuesBetweenSaves As Boolean
#End Region

    ''' <summary>
    ''' Binds a control property to a field of this business object through a standard Binding whose
    ''' data source is this object. The control must implement IBusinessBindable, otherwise each
    ''' CType throws InvalidCastException.
    ''' </summary>
    Private Sub AddBinding(ByVal ControlToRefresh As System.Windows.Forms.Control, PropertyName As String, ByVal FieldName As String)

        Dim oBinding As New System.Windows.Forms.Binding(PropertyName, Me, FieldName)
        ' Formatting is enabled only when the control supplies a non-empty BindingFormat. For
        ' example, "C2" turns on formatting with that format string, and an empty string leaves
        ' the raw value.
        oBinding.FormattingEnabled = CType(ControlToRefresh, UI.Windows.Forms.IBusinessBindable).BindingFormat.Length > 0
        oBinding.FormatString = CType(ControlToRefresh, UI.Windows.Forms.IBusinessBindable).BindingFormat

        'Set the UpdateModes on the binding
        oBinding.DataSourceUpdateMode = CType(ControlToRefresh, UI.Windows.Forms.IBusinessBindable).DataSourceUpdateMode
        oBinding.ControlUpdateMode = CType(ControlToRefresh, UI.Windows.Forms.IBusinessBindable).ControlSourceUpdateMode

        ' Adding the binding to the control's DataBindings is what activates it. If a binding for
        ' the same control property already exists, the add fails.
        ControlToRefresh.DataBindings.Add(oBinding)
    End Sub

End Class
End Namespace
