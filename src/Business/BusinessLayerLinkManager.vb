' Keeps three BusinessLayer instances in step as a designer component: Table1, Table2, and a
' TableLink that joins them through foreign keys. Assigning a table property subscribes the
' manager to that table's save, refill, move, navigate, filter and default-value events. Each
' handler carries the change across to the other side, so a refill, row move or filter on Table1
' or Table2 is mirrored onto TableLink and back, as the public option properties allow. The nine
' _IsIn flags are the shared state that stops a propagated change from echoing back to the table
' it came from. Public methods also refill, filter, build join tables and create missing link rows
' on demand.
Imports System.ComponentModel
Imports System.Text
Imports VelmeNex.StrataFrame.Data

Namespace Business
    ''' <summary>
    ''' Serves as a controller to coordinate the activities of three BusinessLayers in a relationship.
    ''' </summary>
    <System.Drawing.ToolboxBitmapAttribute(GetType(VelmeNex.StrataFrame.IconFinder), "LinkManager.bmp")> _
    Public Class BusinessLayerLinkManager
        Inherits System.ComponentModel.Component

#Region " Private Properties  "
        ''' <summary>
        ''' Checked each time Table1 raises SetDefaultValues. When True, a TableLink row is added at
        ''' that moment, and its key values come from HandleTableLinkSetDefaultValues. The Table2
        ''' flag below works the same way from Table2's side.
        ''' </summary>
        Private _AddNewLinkRowOnTable1Add As Boolean
        Private _AddNewLinkRowOnTable2Add As Boolean
        ''' <summary>
        ''' Passed as the CheckTable1 argument of FillTableLink when Table2 is refilled. True
        ''' narrows the link refill to rows that match the loaded keys of both tables. The Table2
        ''' flag is passed the same way when Table1 is refilled.
        ''' </summary>
        Private _CheckTable1OnLinkAutoFill As Boolean
        Private _CheckTable2OnLinkAutoFill As Boolean
        ''' <summary>
        ''' Gate the automatic TableLink refill that follows a Table1 or Table2 refill; they are
        ''' read in HandleTable1CurrentDataTableRefilled and HandleTable2CurrentDataTableRefilled.
        ''' </summary>
        Private _FillLinkOnTable1Fill As Boolean
        Private _FillLinkOnTable2Fill As Boolean
        ''' <summary>
        ''' Gate the reverse direction: when TableLink is refilled,
        ''' HandleTableLinkCurrentDataTableRefilled refills Table1 and/or Table2 through FillTable1
        ''' and FillTable2. With both pairs True, a refill on either side ripples to the other, and
        ''' the _IsIn fill flags keep that from looping.
        ''' </summary>
        Private _FillTable1OnLinkFill As Boolean
        Private _FillTable2OnLinkFill As Boolean
        ''' <summary>
        ''' The two FilterLink values are passed together to FilterTableLink whenever Table1 or
        ''' Table2 changes its filter. The two FilterTable values decide separately whether Table1
        ''' and Table2 are re-filtered when TableLink's filter changes. None turns a direction off.
        ''' </summary>
        Private _FilterLinkOnTable1Filter As LinkManagerFilterTypeOptions
        Private _FilterLinkOnTable2Filter As LinkManagerFilterTypeOptions
        Private _FilterTable1OnLinkFilter As LinkManagerFilterTypeOptions
        Private _FilterTable2OnLinkFilter As LinkManagerFilterTypeOptions
        ''' <summary>
        ''' Key column names, paired by position: ForeignKeyToTable1(i) in TableLink holds the value
        ''' of PrimaryKeyOnTable1(i) in Table1, and likewise for Table2. Loops index one array with
        ''' the other's counter, so each pair must have the same length and order.
        ''' ValidateProperties checks only that each array is set and non-empty.
        ''' </summary>
        Private _ForeignKeyToTable1 As String()
        Private _ForeignKeyToTable2 As String()
        Private _PrimaryKeyOnTable1 As String()
        Private _PrimaryKeyOnTable2 As String()
        ''' <summary>
        ''' Read by the CurrentRowIndexMoved and Navigated handlers; each flag controls one
        ''' direction of position syncing, and all four start True in the constructor.
        ''' </summary>
        Private _SyncLinkOnTable1Navigate As Boolean
        Private _SyncLinkOnTable2Navigate As Boolean
        Private _SyncTable1OnLinkNavigate As Boolean
        Private _SyncTable2OnLinkNavigate As Boolean
        ''' <summary>
        ''' Assigned only through the Table1, Table2 and TableLink setters, so that event
        ''' subscriptions and TableLink's DependentUponBOs list stay matched to the current
        ''' instances.
        ''' </summary>
        Private _Table1 As BusinessLayer
        Private _Table2 As BusinessLayer
        Private _TableLink As BusinessLayer


        ' Used for handling recurring events.
        Private _IsInTable1Fill As Boolean = False
        ''' <summary>
        ''' Each fill flag is True only while the manager is refilling in response to that table's
        ''' refill event, and handlers for the other tables test it and stand down. For example, a
        ''' Table1 refill that refills TableLink does not lead to FillTable1 running again if
        ''' TableLink raises its own refill event.
        ''' </summary>
        Private _IsInTable2Fill As Boolean = False
        Private _IsInTableLinkFill As Boolean = False
        ''' <summary>
        ''' Set while a handler is moving another table to match the one that moved. The counterpart
        ''' handlers check them, so the move is not mirrored back and does not bounce between the
        ''' tables.
        ''' </summary>
        Private _IsInTable1Navigate As Boolean = False
        Private _IsInTable2Navigate As Boolean = False
        Private _IsInTableLinkNavigate As Boolean = False
        ''' <summary>
        ''' Set while a FilterChanged handler is running FilterTableLink, FilterTable1 or
        ''' FilterTable2. The filter change this causes on the other table is then not answered with
        ''' another filter pass.
        ''' </summary>
        Private _IsInTable1Filter As Boolean = False
        Private _IsInTable2Filter As Boolean = False
        Private _IsInTableLinkFilter As Boolean = False

#End Region

#Region " Initialization  "
        ''' <summary>
        ''' Initializes a new instance of the BusinessLayerLinkManager class.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            ' These start values must match the DefaultValue attributes on the properties. The
            ' designer writes out only values that differ from the declared default, so a mismatch
            ' would load a different value from the one shown at design time.
            _AddNewLinkRowOnTable1Add = False
            _AddNewLinkRowOnTable2Add = False
            _CheckTable1OnLinkAutoFill = False
            _CheckTable2OnLinkAutoFill = False
            _FillLinkOnTable1Fill = True
            _FillLinkOnTable2Fill = True
            _FillTable1OnLinkFill = True
            _FillTable2OnLinkFill = True
            _FilterLinkOnTable1Filter = LinkManagerFilterTypeOptions.None
            _FilterLinkOnTable2Filter = LinkManagerFilterTypeOptions.None
            _FilterTable1OnLinkFilter = LinkManagerFilterTypeOptions.None
            _FilterTable2OnLinkFilter = LinkManagerFilterTypeOptions.None
            _SyncLinkOnTable1Navigate = True
            _SyncLinkOnTable2Navigate = True
            _SyncTable1OnLinkNavigate = True
            _SyncTable2OnLinkNavigate = True

        End Sub


        ''' <summary>
        ''' Initializes a new instance of the BusinessLayerLinkManager class.
        ''' </summary>
        ''' <param name="components">The System.ComponentModel.IContainer that will contain the BusinessLayerLinkManager.</param>
        Public Sub New(ByVal components As IContainer)
            ' MyClass.New runs this class's own parameterless constructor, so the option defaults
            ' are in place before the component is added to the container.
            MyClass.New()

            'Required for Windows.Forms Class Composition Designer support
            components.Add(Me)
        End Sub


#End Region

#Region " Public Properties  "
        ''' <summary>
        ''' Gets or sets whether a new record will be added to TableLink when a record is added to Table1 to tie the new record in Table1 to the current record in Table2.
        ''' </summary>
        <DefaultValue(False), Description("Determines whether a new record will be added to TableLink when a record is added to Table1 to tie the new record in Table1 to the current record in Table2.")> _
        Public Property AddNewLinkRowOnTable1Add() As Boolean
            Get
                Return _AddNewLinkRowOnTable1Add
            End Get
            Set(ByVal Value As Boolean)
                ' The option setters only store the value. Nothing is re-synced, refilled or
                ' re-filtered when an option changes; the new value is read the next time the
                ' matching event arrives.
                _AddNewLinkRowOnTable1Add = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether a new record will be added to TableLink when a record is added to Table2 to tie the new record in Table2 to the current record in Table1.
        ''' </summary>
        <DefaultValue(False), Description("Determines whether a new record will be added to TableLink when a record is added to Table2 to tie the new record in Table2 to the current record in Table1.")> _
        Public Property AddNewLinkRowOnTable2Add() As Boolean
            Get
                Return _AddNewLinkRowOnTable2Add
            End Get
            Set(ByVal Value As Boolean)
                _AddNewLinkRowOnTable2Add = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether TableLink will check Table1 when auto-filling in response to a Table2 fill and gather records that match both tables.
        ''' </summary>
        ''' <remarks>True to gather records that match both tables, False to gather records that only match Table2.</remarks>
        <DefaultValue(False), Description("Determines whether TableLink will check Table1 when auto-filling in response to a Table2 fill and gather records that match both tables. True to gather records that match both tables, False to gather records that only match Table2.")> _
        Public Property CheckTable1OnLinkAutoFill() As Boolean
            Get
                Return _CheckTable1OnLinkAutoFill
            End Get
            Set(ByVal Value As Boolean)
                _CheckTable1OnLinkAutoFill = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether TableLink will check Table2 when auto-filling in response to a Table1 fill and gather records that match both tables.
        ''' </summary>
        ''' <remarks>True to gather records that match both tables, False to gather records that only match Table1.</remarks>
        <DefaultValue(False), Description("Determines whether TableLink will check Table2 when auto-filling in response to a Table1 fill and gather records that match both tables. True to gather records that match both tables, False to gather records that only match Table1.")> _
        Public Property CheckTable2OnLinkAutoFill() As Boolean
            Get
                Return _CheckTable2OnLinkAutoFill
            End Get
            Set(ByVal Value As Boolean)
                _CheckTable2OnLinkAutoFill = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether the LinkManager will automatically fill TableLink with the records from the database that match Table1 when Table1 is refilled.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FillTable1OnLinkFill property to ensure that the records in TableLink match the records in Table1.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will automatically fill TableLink with the records from the database that match Table1 when Table1 is refilled.")> _
        Public Property FillLinkOnTable1Fill() As Boolean
            Get
                Return _FillLinkOnTable1Fill
            End Get
            Set(ByVal Value As Boolean)
                _FillLinkOnTable1Fill = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether the LinkManager will automatically fill TableLink with the records from the database that match Table2 when Table2 is refilled.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FillTable2OnLinkFill property to ensure that the records in TableLink match the records in Table2.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will automatically fill TableLink with the records from the database that match Table2 when Table2 is refilled.")> _
        Public Property FillLinkOnTable2Fill() As Boolean
            Get
                Return _FillLinkOnTable2Fill
            End Get
            Set(ByVal Value As Boolean)
                _FillLinkOnTable2Fill = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether the LinkManager will automatically fill Table1 with the records from the database that match TableLink when TableLink is refilled.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FillLinkOnTable1Fill property to ensure that the records in TableLink match the records in Table1.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will automatically fill Table1 with the records from the database that match TableLink when TableLink is refilled.")> _
        Public Property FillTable1OnLinkFill() As Boolean
            Get
                Return _FillTable1OnLinkFill
            End Get
            Set(ByVal Value As Boolean)
                _FillTable1OnLinkFill = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether the LinkManager will automatically fill Table2 with the records from the database that match TableLink when TableLink is refilled.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FillLinkOnTable2Fill property to ensure that the records in TableLink match the records in Table2.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will automatically fill Table2 with the records from the database that match TableLink when TableLink is refilled.")> _
        Public Property FillTable2OnLinkFill() As Boolean
            Get
                Return _FillTable2OnLinkFill
            End Get
            Set(ByVal Value As Boolean)
                _FillTable2OnLinkFill = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the way TableLink will be automatically filtered when Table1 is filtered.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FilterTable1OnLinkFilter property to ensure that the records in TableLink match the records in Table1.</remarks>
        <DefaultValue(GetType(LinkManagerFilterTypeOptions), "None"), Description("Determines how TableLink will be automatically filtered when Table1 is filtered.")> _
        Public Property FilterLinkOnTable1Filter() As LinkManagerFilterTypeOptions
            Get
                Return _FilterLinkOnTable1Filter
            End Get
            Set(ByVal Value As LinkManagerFilterTypeOptions)
                _FilterLinkOnTable1Filter = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the way TableLink will be automatically filtered when Table2 is filtered.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FilterTable2OnLinkFilter property to ensure that the records in TableLink match the records in Table2.</remarks>
        <DefaultValue(GetType(LinkManagerFilterTypeOptions), "None"), Description("Determines how TableLink will be automatically filtered when Table2 is filtered.")> _
        Public Property FilterLinkOnTable2Filter() As LinkManagerFilterTypeOptions
            Get
                Return _FilterLinkOnTable2Filter
            End Get
            Set(ByVal Value As LinkManagerFilterTypeOptions)
                _FilterLinkOnTable2Filter = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the way Table1 will be automatically filtered when TableLink is filtered.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FilterLinkOnTable1Filter property to ensure that the records in TableLink match the records in Table1.</remarks>
        <DefaultValue(GetType(LinkManagerFilterTypeOptions), "None"), Description("Determines how Table1 will be automatically filtered when TableLink is filtered.")> _
        Public Property FilterTable1OnLinkFilter() As LinkManagerFilterTypeOptions
            Get
                Return _FilterTable1OnLinkFilter
            End Get
            Set(ByVal Value As LinkManagerFilterTypeOptions)
                _FilterTable1OnLinkFilter = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the way Table2 will be automatically filtered when TableLink is filtered.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the FilterLinkOnTable2Filter property to ensure that the records in TableLink match the records in Table2.</remarks>
        <DefaultValue(GetType(LinkManagerFilterTypeOptions), "None"), Description("Determines how Table2 will be automatically filtered when TableLink is filtered.")> _
        Public Property FilterTable2OnLinkFilter() As LinkManagerFilterTypeOptions
            Get
                Return _FilterTable2OnLinkFilter
            End Get
            Set(ByVal Value As LinkManagerFilterTypeOptions)
                _FilterTable2OnLinkFilter = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the array of field names that define the foreign key within TableLink that points to the PrimaryKeyOnTable1.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the PrimaryKeyOnTable1 property to define the relationship between TableLink and Table1.</remarks>
        <DefaultValue(CType(Nothing, Object)), Description("The array of field names that define the foreign key within TableLink that points to the PrimaryKeyOnTable1.")> _
        Public Property ForeignKeyToTable1() As String()
            Get
                Return _ForeignKeyToTable1
            End Get
            Set(ByVal Value As String())
                ' The array reference is kept as given, so later changes to its elements change
                ' the key the manager uses without any setter running.
                _ForeignKeyToTable1 = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the array of field names that define the foreign key within TableLink that points to the PrimaryKeyOnTable2.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the PrimaryKeyOnTable2 property to define the relationship between TableLink and Table2.</remarks>
        <DefaultValue(CType(Nothing, Object)), Description("The array of field names that define the foreign key within TableLink that points to the PrimaryKeyOnTable2.")> _
        Public Property ForeignKeyToTable2() As String()
            Get
                Return _ForeignKeyToTable2
            End Get
            Set(ByVal Value As String())
                _ForeignKeyToTable2 = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the array of field names that define the primary key on Table1 that links to the ForeignKeyToTable1 on TableLink.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the ForeignKeyToTable1 property to define the relationship between TableLink and Table1.</remarks>
        <DefaultValue(CType(Nothing, Object)), Description("The array of field names that define the primary key on Table1 that links to the ForeignKeyToTable1 on TableLink.")> _
        Public Property PrimaryKeyOnTable1() As String()
            Get
                Return _PrimaryKeyOnTable1
            End Get
            Set(ByVal Value As String())
                _PrimaryKeyOnTable1 = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the array of field names that define the primary key on Table2 that links to the ForeignKeyToTable2 on TableLink.
        ''' </summary>
        ''' <remarks>Use this property in conjunction with the ForeignKeyToTable2 property to define the relationship between TableLink and Table2.</remarks>
        <DefaultValue(CType(Nothing, Object)), Description("The array of field names that define the primary key on Table2 that links to the ForeignKeyToTable2 on TableLink.")> _
        Public Property PrimaryKeyOnTable2() As String()
            Get
                Return _PrimaryKeyOnTable2
            End Get
            Set(ByVal Value As String())
                _PrimaryKeyOnTable2 = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether the LinkManager will Navigate or Move the CurrentRowIndex of TableLink to keep it in sync with Table1 when Table1 is Navigated or Moved.
        ''' </summary>
        ''' <remarks>This property affects both the Move and Navigate methods of all BusinessLayers.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will Navigate or Move the CurrentRowIndex of TableLink to keep it in sync with Table1 when Table1 is Navigated or Moved.")> _
        Public Property SyncLinkOnTable1Navigate() As Boolean
            Get
                Return _SyncLinkOnTable1Navigate
            End Get
            Set(ByVal Value As Boolean)
                _SyncLinkOnTable1Navigate = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether the LinkManager will Navigate or Move the CurrentRowIndex of TableLink to keep it in sync with Table2 when Table2 is Navigated or Moved.
        ''' </summary>
        ''' <remarks>This property affects both the Move and Navigate methods of all BusinessLayers.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will Navigate or Move the CurrentRowIndex of TableLink to keep it in sync with Table2 when Table2 is Navigated or Moved.")> _
        Public Property SyncLinkOnTable2Navigate() As Boolean
            Get
                Return _SyncLinkOnTable2Navigate
            End Get
            Set(ByVal Value As Boolean)
                _SyncLinkOnTable2Navigate = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the LinkManager will Navigate or Move the CurrentRowIndex of Table1 to keep it in sync with TableLink when TableLink is Navigated or Moved.
        ''' </summary>
        ''' <remarks>This property affects both the Move and Navigate methods of all BusinessLayers.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will Navigate or Move the CurrentRowIndex of Table1 to keep it in sync with TableLink when TableLink is Navigated or Moved.")> _
        Public Property SyncTable1OnLinkNavigate() As Boolean
            Get
                Return _SyncTable1OnLinkNavigate
            End Get
            Set(ByVal Value As Boolean)
                _SyncTable1OnLinkNavigate = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the LinkManager will Navigate or Move the CurrentRowIndex of Table2 to keep it in sync with TableLink when TableLink is Navigated or Moved.
        ''' </summary>
        ''' <remarks>This property affects both the Move and Navigate methods of all BusinessLayers.</remarks>
        <DefaultValue(True), Description("Determines whether the LinkManager will Navigate or Move the CurrentRowIndex of Table2 to keep it in sync with TableLink when TableLink is Navigated or Moved.")> _
        Public Property SyncTable2OnLinkNavigate() As Boolean
            Get
                Return _SyncTable2OnLinkNavigate
            End Get
            Set(ByVal Value As Boolean)
                _SyncTable2OnLinkNavigate = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the first table in the relationship.
        ''' </summary>
        ''' <remarks>When setting this property, you can simply call the BusinessLayer class constructor that specifies the connection instance name to get an instance of the BusinessLayer.</remarks>
        <Description("The first table in the relationship."), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Property Table1() As BusinessLayer
            Get
                ' The Hidden serialization attribute keeps the designer from writing this property
                ' into generated code, so Table1 is assigned in code at run time.
                Return _Table1
            End Get
            Set(ByVal Value As BusinessLayer)
                ' Old handlers are detached before new ones are attached. Reassigning the same
                ' instance therefore leaves one subscription per event, and assigning Nothing
                ' leaves no table subscribed.
                If _Table1 IsNot Nothing Then
                    RemoveTable1Handlers(_Table1)
                End If
                If Value IsNot Nothing Then
                    AddTable1Handlers(Value)
                End If
                ' DependentUponBOs is moved from the old Table1 to the new one only when TableLink
                ' is already set. If TableLink is assigned later, its setter adds Table1 itself,
                ' so either assignment order gives the same list.
                If _Table1 IsNot Nothing AndAlso _TableLink IsNot Nothing Then
                    _TableLink.DependentUponBOs.Remove(_Table1)
                End If

                If Value IsNot Nothing AndAlso _TableLink IsNot Nothing Then
                    _TableLink.DependentUponBOs.Add(Value)
                End If

                ' The field is written last because the steps above use _Table1 as the outgoing
                ' instance.
                _Table1 = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the second table in the relationship.
        ''' </summary>
        ''' <remarks>When setting this property, you can simply call the BusinessLayer class constructor that specifies the connection instance name to get an instance of the BusinessLayer.</remarks>
        <Description("The Second table in the relationship."), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Property Table2() As BusinessLayer
            Get
                Return _Table2
            End Get
            Set(ByVal Value As BusinessLayer)
                ' Same sequence as the Table1 setter: swap the event subscriptions, then swap
                ' Table2's entry in TableLink's DependentUponBOs, then store the field.
                If _Table2 IsNot Nothing Then
                    RemoveTable2Handlers(_Table2)
                End If
                If Value IsNot Nothing Then
                    AddTable2Handlers(Value)
                End If
                If _Table2 IsNot Nothing AndAlso _TableLink IsNot Nothing Then
                    _TableLink.DependentUponBOs.Remove(_Table2)
                End If

                If Value IsNot Nothing AndAlso _TableLink IsNot Nothing Then
                    _TableLink.DependentUponBOs.Add(Value)
                End If

                _Table2 = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the link table in the relationship.
        ''' </summary>
        ''' <remarks>When setting this property, you can simply call the BusinessLayer class constructor that specifies the connection instance name to get an instance of the BusinessLayer.</remarks>
        <Description("The link table in the relationship."), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Property TableLink() As BusinessLayer
            Get
                Return _TableLink
            End Get
            Set(ByVal Value As BusinessLayer)
                ' As with Table1 and Table2, the old link's handlers are removed before the new
                ' link's are added.
                If _TableLink IsNot Nothing Then
                    RemoveTableLinkHandlers(_TableLink)
                End If
                If Value IsNot Nothing Then
                    AddTableLinkHandlers(Value)
                End If

                ' Table1 and Table2 are taken off the old link's DependentUponBOs and put on the
                ' new one's, so only the current TableLink lists them. A table that is still
                ' Nothing is skipped here and is added later by its own setter.
                If _TableLink IsNot Nothing Then
                    If _Table1 IsNot Nothing Then
                        _TableLink.DependentUponBOs.Remove(_Table1)
                    End If
                    If _Table2 IsNot Nothing Then
                        _TableLink.DependentUponBOs.Remove(_Table2)
                    End If
                End If

                If Value IsNot Nothing Then
                    If _Table1 IsNot Nothing Then
                        Value.DependentUponBOs.Add(_Table1)
                    End If
                    If _Table2 IsNot Nothing Then
                        Value.DependentUponBOs.Add(_Table2)
                    End If
                End If

                _TableLink = Value
            End Set
        End Property

#End Region

#Region " Private Methods  "
        ''' <summary>
        ''' AddressOf Me binds to the Overridable handlers, so overrides in a subclass are the ones
        ''' subscribed. RemoveTable1Handlers lists the same six pairs to undo this.
        ''' </summary>
        Private Sub AddTable1Handlers(ByVal Table1 As BusinessLayer)
            AddHandler Table1.AfterSave, AddressOf Me.HandleTable1AfterSave
            AddHandler Table1.CurrentDataTableRefilled, AddressOf Me.HandleTable1CurrentDataTableRefilled
            AddHandler Table1.CurrentRowIndexMoved, AddressOf Me.HandleTable1CurrentRowIndexMoved
            AddHandler Table1.FilterChanged, AddressOf Me.HandleTable1FilterChanged
            AddHandler Table1.Navigated, AddressOf Me.HandleTable1Navigated
            AddHandler Table1.SetDefaultValues, AddressOf Me.HandleTable1SetDefaultValues
        End Sub


        Private Sub AddTable2Handlers(ByVal Table2 As BusinessLayer)
            AddHandler Table2.AfterSave, AddressOf Me.HandleTable2AfterSave
            AddHandler Table2.CurrentDataTableRefilled, AddressOf Me.HandleTable2CurrentDataTableRefilled
            AddHandler Table2.CurrentRowIndexMoved, AddressOf Me.HandleTable2CurrentRowIndexMoved
            AddHandler Table2.FilterChanged, AddressOf Me.HandleTable2FilterChanged
            AddHandler Table2.Navigated, AddressOf Me.HandleTable2Navigated
            AddHandler Table2.SetDefaultValues, AddressOf Me.HandleTable2SetDefaultValues
        End Sub


        ''' <summary>
        ''' TableLink's AfterSave is not subscribed; key remapping after a save is driven only by
        ''' Table1 and Table2.
        ''' </summary>
        Private Sub AddTableLinkHandlers(ByVal TableLink As BusinessLayer)
            AddHandler TableLink.CurrentDataTableRefilled, AddressOf Me.HandleTableLinkCurrentDataTableRefilled
            AddHandler TableLink.CurrentRowIndexMoved, AddressOf Me.HandleTableLinkCurrentRowIndexMoved
            AddHandler TableLink.FilterChanged, AddressOf Me.HandleTableLinkFilterChanged
            AddHandler TableLink.Navigated, AddressOf Me.HandleTableLinkNavigated
            AddHandler TableLink.SetDefaultValues, AddressOf Me.HandleTableLinkSetDefaultValues
        End Sub

        ''' <summary>
        ''' Builds the schema for the join tables: one column per column of Table1, then TableLink,
        ''' then Table2, each named TableName.ColumnName with the source data type. For example, a
        ''' Table1 named Orders with column ID gives Orders.ID. The three TableName values must
        ''' differ, or adding the columns to a DataTable fails on a duplicate name. New DataColumns
        ''' accept DBNull, which the outer join relies on for a side with no match.
        ''' </summary>
        Private Function CreateJoinColumns() As DataColumn()
            Dim JoinColumns As New List(Of DataColumn)
            Dim CurrentColumn As DataColumn

            For Each CurrentColumn In _Table1.CurrentDataTable.Columns
                JoinColumns.Add(New DataColumn(_Table1.TableName & "." & CurrentColumn.ColumnName, CurrentColumn.DataType))
            Next
            For Each CurrentColumn In _TableLink.CurrentDataTable.Columns
                JoinColumns.Add(New DataColumn(_TableLink.TableName & "." & CurrentColumn.ColumnName, CurrentColumn.DataType))
            Next
            For Each CurrentColumn In _Table2.CurrentDataTable.Columns
                JoinColumns.Add(New DataColumn(_Table2.TableName & "." & CurrentColumn.ColumnName, CurrentColumn.DataType))
            Next

            Return JoinColumns.ToArray()
        End Function


        ''' <summary>
        ''' After Table1 saves, link rows that still hold pre-save Table1 keys are pointed at the
        ''' keys assigned on save. GetPostSavePrimaryKeyValue is given the key a link row holds and
        ''' returns the replacement. When it returns Nothing, the row is left alone. Only the first
        ''' foreign key column is read and written.
        ''' </summary>
        Protected Overridable Sub HandleTable1AfterSave(ByVal e As AfterSaveUndoEventArgs)
            Dim CurrentRow As DataRow
            Dim PotentialPK As Object

            ValidateProperties(True, False, True, "Retrieving of server assigned PK values from Table1")

            ' Remapping is skipped entirely unless Table1 reports an auto-incremented key.
            If _Table1.PrimaryKeyIsAutoIncremented = True Then
                ' The table's rows are walked whatever the view shows, so link rows hidden by a
                ' filter are remapped too; rows marked deleted are skipped, as they cannot be read.
                For Each CurrentRow In _TableLink.CurrentDataTable.Select(Nothing, Nothing, DataViewRowState.CurrentRows)
                    ' For example, if a link row's first foreign key holds -1 and Table1 returns
                    ' 1005 for that value, the row's foreign key becomes 1005.
                    PotentialPK = _Table1.GetPostSavePrimaryKeyValue(CurrentRow.Item(Me._ForeignKeyToTable1(0)))
                    If PotentialPK IsNot Nothing Then
                        CurrentRow.Item(Me._ForeignKeyToTable1(0)) = PotentialPK
                    End If
                Next
            End If
        End Sub


        ''' <summary>
        ''' Refills TableLink after Table1 was refilled, unless that refill was itself caused by
        ''' TableLink (then _IsInTableLinkFill is True). Table1 always takes part in the search;
        ''' Table2 takes part only when CheckTable2OnLinkAutoFill is set. _IsInTable1Fill is held
        ''' True across the call, so a TableLink refill event raised inside it does not refill
        ''' Table1 again.
        ''' </summary>
        Protected Overridable Sub HandleTable1CurrentDataTableRefilled()
            If _IsInTableLinkFill = False Then
                If _FillLinkOnTable1Fill = True Then
                    _IsInTable1Fill = True
                    FillTableLink(True, _CheckTable2OnLinkAutoFill)
                    _IsInTable1Fill = False
                End If
            End If
        End Sub


        ''' <summary>
        ''' When SyncLinkOnTable1Navigate is True, moves TableLink to the first link row whose
        ''' foreign keys equal Table1's current primary key. It stands down while TableLink is
        ''' filling, navigating or filtering, because the Table1 move then came from TableLink
        ''' itself.
        ''' </summary>
        Protected Overridable Sub HandleTable1CurrentRowIndexMoved(ByVal sender As Object, ByVal e As EventArgs)
            Dim RowFilter As New StringBuilder(1024)
            Dim CurrentRow As DataRow
            Dim Counter As Integer
            Dim Index As Integer

            If _IsInTableLinkFill = False AndAlso _IsInTableLinkNavigate = False AndAlso _IsInTableLinkFilter = False Then
                If Me._SyncLinkOnTable1Navigate = True Then
                    ' Missing keys or tables throw from here, before the Try, so they reach the
                    ' caller instead of being caught below.
                    ValidateProperties(True, False, True, "Automatic Moving of TableLink.CurrentRowIndex")
                    _IsInTable1Navigate = True
                    Try
                        ' Builds a DataTable expression with every value quoted as text. For
                        ' example, ForeignKeyToTable1 {CustomerID} with Table1's current
                        ' CustomerID 42 gives CustomerID='42'. Composite keys join their parts
                        ' with AND.
                        For Counter = 0 To _ForeignKeyToTable1.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            RowFilter.Append(_ForeignKeyToTable1(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_Table1.Item(_PrimaryKeyOnTable1(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _TableLink.CurrentDataTable
                            ' Select uses the default view's sort and row-state filter, so when
                            ' several link rows match, the first in view order is taken. No match
                            ' gives an empty array; indexing it throws, and the empty Catch leaves
                            ' TableLink where it was.
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        ' The matching row is located by reference among the default view's rows.
                        ' The index passed to MoveAbsolute is therefore a position in that view,
                        ' bounded by TableLink.Count.
                        For Counter = 0 To _TableLink.Count - 1
                            If CurrentRow Is _TableLink.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _TableLink.MoveAbsolute(Index)

                    Catch
                    End Try
                    ' Cleared after the Try; because the Catch takes every error from the lookup
                    ' or move, the flag is reset either way.
                    _IsInTable1Navigate = False
                End If
            End If

        End Sub


        ''' <summary>
        ''' Re-filters TableLink whenever Table1's filter changes, applying both FilterLinkOn
        ''' options together, so the link filter reflects Table1 and Table2 at once. It is skipped
        ''' when the change came from TableLink's own filtering or navigation.
        ''' </summary>
        Protected Overridable Sub HandleTable1FilterChanged(ByVal e As System.EventArgs)
            If _IsInTableLinkFilter = False AndAlso _IsInTableLinkNavigate = False Then
                ' If both options are None, TableLink's existing filter is left as it is; it is
                ' not cleared.
                If _FilterLinkOnTable1Filter <> LinkManagerFilterTypeOptions.None OrElse _FilterLinkOnTable2Filter <> LinkManagerFilterTypeOptions.None Then
                    _IsInTable1Filter = True
                    FilterTableLink(_FilterLinkOnTable1Filter, _FilterLinkOnTable2Filter)
                    _IsInTable1Filter = False
                End If
            End If
        End Sub


        ''' <summary>
        ''' Same key lookup as HandleTable1CurrentRowIndexMoved, but TableLink is positioned with
        ''' Navigate(Absolute) instead of MoveAbsolute, so a Navigate on Table1 is answered with a
        ''' Navigate on TableLink.
        ''' </summary>
        Protected Overridable Sub HandleTable1Navigated(ByVal e As NavigatedEventArgs)
            Dim RowFilter As New StringBuilder(1024)
            Dim CurrentRow As DataRow
            Dim Counter As Integer
            Dim Index As Integer

            If _IsInTableLinkFill = False AndAlso _IsInTableLinkNavigate = False AndAlso _IsInTableLinkFilter = False Then
                If Me._SyncLinkOnTable1Navigate = True Then
                    ValidateProperties(True, False, True, "Automatic TableLink.Navigate()")
                    _IsInTable1Navigate = True
                    Try
                        For Counter = 0 To _ForeignKeyToTable1.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            RowFilter.Append(_ForeignKeyToTable1(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_Table1.Item(_PrimaryKeyOnTable1(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _TableLink.CurrentDataTable
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        For Counter = 0 To _TableLink.Count - 1
                            If CurrentRow Is _TableLink.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _TableLink.Navigate(BusinessNavigationDirection.Absolute, Index)

                    Catch
                    End Try
                    _IsInTable1Navigate = False
                End If
            End If

        End Sub


        ''' <summary>
        ''' When AddNewLinkRowOnTable1Add is True, a Table1 add also adds a TableLink row. All three
        ''' tables are validated because the new link row needs both keys.
        ''' HandleTableLinkSetDefaultValues copies those keys from the current Table1 and Table2
        ''' rows when TableLink raises SetDefaultValues.
        ''' </summary>
        Protected Overridable Sub HandleTable1SetDefaultValues()
            If _AddNewLinkRowOnTable1Add = True Then
                ValidateProperties(True, True, True, "Add new row to TableLink")
                ' If Table1's key is auto-incremented, the key copied into the link row is the
                ' pre-save value. HandleTable1AfterSave swaps in the saved value once Table1
                ' saves.
                _TableLink.NewRow()
            End If
        End Sub


        ''' <summary>
        ''' Mirror of HandleTable1AfterSave for Table2. The first ForeignKeyToTable2 column of every
        ''' current link row is rewritten to the key Table2 assigned on save, whatever the link
        ''' table's view filter.
        ''' </summary>
        Protected Overridable Sub HandleTable2AfterSave(ByVal e As AfterSaveUndoEventArgs)
            Dim CurrentRow As DataRow
            Dim PotentialPK As Object

            ValidateProperties(False, True, True, "Retrieving of server assigned PK values from Table2")

            If _Table2.PrimaryKeyIsAutoIncremented = True Then
                For Each CurrentRow In _TableLink.CurrentDataTable.Select(Nothing, Nothing, DataViewRowState.CurrentRows)
                    PotentialPK = _Table2.GetPostSavePrimaryKeyValue(CurrentRow.Item(Me._ForeignKeyToTable2(0)))
                    If PotentialPK IsNot Nothing Then
                        CurrentRow.Item(Me._ForeignKeyToTable2(0)) = PotentialPK
                    End If
                Next
            End If

        End Sub


        ''' <summary>
        ''' Mirror of the Table1 refill handler: Table2 always takes part in the search, and Table1
        ''' only when CheckTable1OnLinkAutoFill is True.
        ''' </summary>
        Protected Overridable Sub HandleTable2CurrentDataTableRefilled()
            If _IsInTableLinkFill = False Then
                If _FillLinkOnTable2Fill = True Then
                    _IsInTable2Fill = True
                    FillTableLink(_CheckTable1OnLinkAutoFill, True)
                    _IsInTable2Fill = False
                End If
            End If
        End Sub


        ''' <summary>
        ''' Table2 counterpart of HandleTable1CurrentRowIndexMoved, gated by
        ''' SyncLinkOnTable2Navigate and _IsInTable2Navigate. If TableLink's move raises its own
        ''' event, that handler finds _IsInTable2Navigate set and does not move Table2 back, though
        ''' it may still move Table1.
        ''' </summary>
        Protected Overridable Sub HandleTable2CurrentRowIndexMoved(ByVal sender As Object, ByVal e As EventArgs)
            Dim RowFilter As New StringBuilder(1024)
            Dim CurrentRow As DataRow
            Dim Counter As Integer
            Dim Index As Integer

            If _IsInTableLinkFill = False AndAlso _IsInTableLinkNavigate = False AndAlso _IsInTableLinkFilter = False Then
                If Me._SyncLinkOnTable2Navigate = True Then
                    ValidateProperties(False, True, True, "TableLink Move()")
                    _IsInTable2Navigate = True
                    Try
                        For Counter = 0 To _ForeignKeyToTable2.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            RowFilter.Append(_ForeignKeyToTable2(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_Table2.Item(_PrimaryKeyOnTable2(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _TableLink.CurrentDataTable
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        For Counter = 0 To _TableLink.Count - 1
                            If CurrentRow Is _TableLink.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _TableLink.MoveAbsolute(Index)

                    Catch
                    End Try
                    _IsInTable2Navigate = False
                End If
            End If

        End Sub


        ''' <summary>
        ''' Same as the Table1 filter handler: a Table2 filter change re-applies both FilterLinkOn
        ''' options to TableLink, so the Table1 part of the link filter is rebuilt as well.
        ''' </summary>
        Protected Overridable Sub HandleTable2FilterChanged(ByVal e As System.EventArgs)
            If _IsInTableLinkFilter = False AndAlso _IsInTableLinkNavigate = False Then
                If _FilterLinkOnTable1Filter <> LinkManagerFilterTypeOptions.None OrElse _FilterLinkOnTable2Filter <> LinkManagerFilterTypeOptions.None Then
                    _IsInTable2Filter = True
                    FilterTableLink(_FilterLinkOnTable1Filter, _FilterLinkOnTable2Filter)
                    _IsInTable2Filter = False
                End If
            End If
        End Sub


        ''' <summary>
        ''' Navigate counterpart for Table2. The action names passed to ValidateProperties differ,
        ''' but the keys, lookup and guards match HandleTable2CurrentRowIndexMoved.
        ''' </summary>
        Protected Overridable Sub HandleTable2Navigated(ByVal e As NavigatedEventArgs)
            Dim RowFilter As New StringBuilder(1024)
            Dim CurrentRow As DataRow
            Dim Counter As Integer
            Dim Index As Integer

            If _IsInTableLinkFill = False AndAlso _IsInTableLinkNavigate = False AndAlso _IsInTableLinkFilter = False Then
                If Me._SyncLinkOnTable2Navigate = True Then
                    ValidateProperties(False, True, True, "TableLink.Navigate()")
                    _IsInTable2Navigate = True
                    Try
                        For Counter = 0 To _ForeignKeyToTable2.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            RowFilter.Append(_ForeignKeyToTable2(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_Table2.Item(_PrimaryKeyOnTable2(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _TableLink.CurrentDataTable
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        For Counter = 0 To _TableLink.Count - 1
                            If CurrentRow Is _TableLink.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _TableLink.Navigate(BusinessNavigationDirection.Absolute, Index)

                    Catch
                    End Try
                    _IsInTable2Navigate = False
                End If
            End If

        End Sub


        ''' <summary>
        ''' Validates all three tables like the Table1 version. The added link row's key values come
        ''' from HandleTableLinkSetDefaultValues, not from here.
        ''' </summary>
        Protected Overridable Sub HandleTable2SetDefaultValues()
            If _AddNewLinkRowOnTable2Add = True Then
                ValidateProperties(True, True, True, "Add new row to TableLink")
                _TableLink.NewRow()
            End If
        End Sub


        ''' <summary>
        ''' When TableLink is refilled, refills Table1 and/or Table2 to the rows it references. A
        ''' table is skipped if its own refill started the chain (its _IsIn fill flag is True) or if
        ''' its FillTableOnLinkFill option is False. For example, a Table1 refill with
        ''' FillLinkOnTable1Fill True refills TableLink, and this handler then refills only Table2.
        ''' </summary>
        Protected Overridable Sub HandleTableLinkCurrentDataTableRefilled()
            If (_IsInTable1Fill = False AndAlso _FillTable1OnLinkFill = True) OrElse (_IsInTable2Fill = False AndAlso _FillTable2OnLinkFill = True) Then
                ' Raised before either fill, so if refilling Table1 or Table2 raises their refill
                ' events, those handlers do not refill TableLink again.
                _IsInTableLinkFill = True
                If _IsInTable1Fill = False AndAlso _FillTable1OnLinkFill = True Then
                    FillTable1()
                End If
                If _IsInTable2Fill = False AndAlso _FillTable2OnLinkFill = True Then
                    FillTable2()
                End If
                _IsInTableLinkFill = False
            End If
        End Sub

        ''' <summary>
        ''' Moves Table1 and Table2 to the rows the current link row points at. Each table is moved
        ''' only if its sync option is on and its own fill, move or filter did not start this. Each
        ''' side has its own Try, so a failure on the Table1 side does not stop Table2 from syncing.
        ''' </summary>
        Protected Overridable Sub HandleTableLinkCurrentRowIndexMoved(ByVal sender As Object, ByVal e As EventArgs)
            Dim RowFilter As New StringBuilder(1024)
            Dim CurrentRow As DataRow
            Dim Counter As Integer
            Dim Index As Integer

            ' The outer test is the two inner tests joined by OrElse, so _IsInTableLinkNavigate is
            ' raised only when at least one side will be synced.
            If (_IsInTable1Fill = False AndAlso _IsInTable1Navigate = False AndAlso _IsInTable1Filter = False AndAlso _SyncTable1OnLinkNavigate = True) _
            OrElse (_IsInTable2Fill = False AndAlso _IsInTable2Navigate = False AndAlso _IsInTable2Filter = False AndAlso _SyncTable2OnLinkNavigate = True) Then
                _IsInTableLinkNavigate = True

                If _IsInTable1Fill = False AndAlso _IsInTable1Navigate = False AndAlso _IsInTable1Filter = False AndAlso _SyncTable1OnLinkNavigate = True Then
                    ValidateProperties(True, False, True, "Table1 Move()")

                    Try
                        For Counter = 0 To _PrimaryKeyOnTable1.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            ' Here the comparison runs the other way: Table1's primary key columns
                            ' are compared with the link row's foreign key values. For example,
                            ' PrimaryKeyOnTable1 {ID} and a link CustomerID of 42 give ID='42'.
                            RowFilter.Append(_PrimaryKeyOnTable1(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_TableLink.Item(_ForeignKeyToTable1(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _Table1.CurrentDataTable
                            ' If the link row's key is not among Table1's loaded rows, Select
                            ' returns nothing, indexing throws, and the Catch leaves Table1 where
                            ' it was.
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        For Counter = 0 To _Table1.Count - 1
                            If CurrentRow Is _Table1.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _Table1.MoveAbsolute(Index)

                    Catch
                    End Try
                End If

                ' The builder and index are reset because the Table2 pass reuses them after the
                ' Table1 pass.
                RowFilter = New StringBuilder(1024)
                Index = 0

                If _IsInTable2Fill = False AndAlso _IsInTable2Navigate = False AndAlso _IsInTable2Filter = False AndAlso _SyncTable2OnLinkNavigate = True Then
                    ValidateProperties(False, True, True, "Table2 Move()")

                    Try
                        For Counter = 0 To _PrimaryKeyOnTable2.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            RowFilter.Append(_PrimaryKeyOnTable2(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_TableLink.Item(_ForeignKeyToTable2(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _Table2.CurrentDataTable
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        For Counter = 0 To _Table2.Count - 1
                            If CurrentRow Is _Table2.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _Table2.MoveAbsolute(Index)

                    Catch
                    End Try
                End If

                _IsInTableLinkNavigate = False
            End If
        End Sub


        ''' <summary>
        ''' When TableLink's filter changes, re-filters Table1 and/or Table2 to the rows the link
        ''' now shows, using FilterTable1OnLinkFilter and FilterTable2OnLinkFilter. A side is
        ''' skipped if its option is None or if its own filter or navigation started this. So a
        ''' Table1 filter change that re-filters TableLink does not re-filter Table1 in turn.
        ''' </summary>
        Protected Overridable Sub HandleTableLinkFilterChanged(ByVal e As System.EventArgs)
            If (_IsInTable1Filter = False AndAlso _IsInTable1Navigate = False AndAlso _FilterTable1OnLinkFilter <> LinkManagerFilterTypeOptions.None) _
            OrElse (_IsInTable2Filter = False AndAlso _IsInTable2Navigate = False AndAlso _FilterTable2OnLinkFilter <> LinkManagerFilterTypeOptions.None) Then
                ' Raised across both calls, so Table1's and Table2's filter events, if raised by
                ' FilterTable1 or FilterTable2, do not re-filter TableLink.
                _IsInTableLinkFilter = True
                If _IsInTable1Filter = False AndAlso _IsInTable1Navigate = False AndAlso _FilterTable1OnLinkFilter <> LinkManagerFilterTypeOptions.None Then
                    FilterTable1(_FilterTable1OnLinkFilter)
                End If
                If _IsInTable2Filter = False AndAlso _IsInTable2Navigate = False AndAlso _FilterTable2OnLinkFilter <> LinkManagerFilterTypeOptions.None Then
                    FilterTable2(_FilterTable2OnLinkFilter)
                End If
                _IsInTableLinkFilter = False
            End If
        End Sub


        ''' <summary>
        ''' Navigate twin of HandleTableLinkCurrentRowIndexMoved: same guards and the same key
        ''' lookup in each table, but each table is positioned with Navigate(Absolute) rather than
        ''' MoveAbsolute.
        ''' </summary>
        Protected Overridable Sub HandleTableLinkNavigated(ByVal e As NavigatedEventArgs)
            Dim RowFilter As New StringBuilder(1024)
            Dim CurrentRow As DataRow
            Dim Counter As Integer
            Dim Index As Integer

            If (_IsInTable1Fill = False AndAlso _IsInTable1Navigate = False AndAlso _IsInTable1Filter = False AndAlso _SyncTable1OnLinkNavigate = True) _
            OrElse (_IsInTable2Fill = False AndAlso _IsInTable2Navigate = False AndAlso _IsInTable2Filter = False AndAlso _SyncTable2OnLinkNavigate = True) Then
                _IsInTableLinkNavigate = True

                If _IsInTable1Fill = False AndAlso _IsInTable1Navigate = False AndAlso _IsInTable1Filter = False AndAlso _SyncTable1OnLinkNavigate = True Then
                    ValidateProperties(True, False, True, "Table1 Navigate()")

                    Try
                        For Counter = 0 To _PrimaryKeyOnTable1.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            RowFilter.Append(_PrimaryKeyOnTable1(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_TableLink.Item(_ForeignKeyToTable1(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _Table1.CurrentDataTable
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        For Counter = 0 To _Table1.Count - 1
                            If CurrentRow Is _Table1.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _Table1.Navigate(BusinessNavigationDirection.Absolute, Index)

                    Catch
                    End Try
                End If

                RowFilter = New StringBuilder(1024)
                Index = 0

                If _IsInTable2Fill = False AndAlso _IsInTable2Navigate = False AndAlso _IsInTable2Filter = False AndAlso _SyncTable2OnLinkNavigate = True Then
                    ValidateProperties(False, True, True, "Table2 Navigate()")

                    Try
                        For Counter = 0 To _PrimaryKeyOnTable2.Length - 1
                            If RowFilter.Length > 0 Then
                                RowFilter.Append(" AND ")
                            End If
                            RowFilter.Append(_PrimaryKeyOnTable2(Counter))
                            RowFilter.Append("='")
                            RowFilter.Append(_TableLink.Item(_ForeignKeyToTable2(Counter)).ToString())
                            RowFilter.Append("'")
                        Next

                        With _Table2.CurrentDataTable
                            CurrentRow = .Select(RowFilter.ToString(), .DefaultView.Sort, .DefaultView.RowStateFilter)(0)
                        End With

                        For Counter = 0 To _Table2.Count - 1
                            If CurrentRow Is _Table2.CurrentDataTable.DefaultView(Counter).Row Then
                                Index = Counter
                                Exit For
                            End If
                        Next

                        _Table2.Navigate(BusinessNavigationDirection.Absolute, Index)

                    Catch
                    End Try
                End If

                _IsInTableLinkNavigate = False
            End If
        End Sub


        ''' <summary>
        ''' Fills the foreign key columns of a TableLink row from the current Table1 and Table2
        ''' rows. Validation covers all three tables on every call, so adding a link row throws
        ''' unless both key pairs and both tables are set. Any error while copying is rethrown as a
        ''' BusinessLayerException with the cause attached.
        ''' </summary>
        Protected Overridable Sub HandleTableLinkSetDefaultValues()
            ValidateProperties(True, True, True, "Setting FK values on TableLink new row")

            Try
                Dim Counter As Integer

                For Counter = 0 To _PrimaryKeyOnTable1.Length - 1
                    ' Bounded by the primary key length, with the foreign key array indexed by the
                    ' same counter. For example, PrimaryKeyOnTable1 {ID} and ForeignKeyToTable1
                    ' {OrderID} with Table1's current ID 7 set the link row's OrderID to 7.
                    _TableLink.Item(_ForeignKeyToTable1(Counter)) = _Table1.Item(_PrimaryKeyOnTable1(Counter))
                Next
                For Counter = 0 To _PrimaryKeyOnTable2.Length - 1
                    _TableLink.Item(_ForeignKeyToTable2(Counter)) = _Table2.Item(_PrimaryKeyOnTable2(Counter))
                Next

            Catch ex As Exception
                Throw New BusinessLayerException("An error occurred while setting the appropriate values on the new TableLink row.", ex)
            End Try

        End Sub


        ''' <summary>
        ''' Lists the same event and handler pairs as AddTable1Handlers; the Table1 setter uses it
        ''' to detach an outgoing Table1.
        ''' </summary>
        Private Sub RemoveTable1Handlers(ByVal Table1 As BusinessLayer)
            RemoveHandler Table1.AfterSave, AddressOf Me.HandleTable1AfterSave
            RemoveHandler Table1.CurrentDataTableRefilled, AddressOf Me.HandleTable1CurrentDataTableRefilled
            RemoveHandler Table1.CurrentRowIndexMoved, AddressOf Me.HandleTable1CurrentRowIndexMoved
            RemoveHandler Table1.FilterChanged, AddressOf Me.HandleTable1FilterChanged
            RemoveHandler Table1.Navigated, AddressOf Me.HandleTable1Navigated
            RemoveHandler Table1.SetDefaultValues, AddressOf Me.HandleTable1SetDefaultValues
        End Sub


        Private Sub RemoveTable2Handlers(ByVal Table2 As BusinessLayer)
            RemoveHandler Table2.AfterSave, AddressOf Me.HandleTable2AfterSave
            RemoveHandler Table2.CurrentDataTableRefilled, AddressOf Me.HandleTable2CurrentDataTableRefilled
            RemoveHandler Table2.CurrentRowIndexMoved, AddressOf Me.HandleTable2CurrentRowIndexMoved
            RemoveHandler Table2.FilterChanged, AddressOf Me.HandleTable2FilterChanged
            RemoveHandler Table2.Navigated, AddressOf Me.HandleTable2Navigated
            RemoveHandler Table2.SetDefaultValues, AddressOf Me.HandleTable2SetDefaultValues
        End Sub


        Private Sub RemoveTableLinkHandlers(ByVal TableLink As BusinessLayer)
            RemoveHandler TableLink.CurrentDataTableRefilled, AddressOf Me.HandleTableLinkCurrentDataTableRefilled
            RemoveHandler TableLink.CurrentRowIndexMoved, AddressOf Me.HandleTableLinkCurrentRowIndexMoved
            RemoveHandler TableLink.FilterChanged, AddressOf Me.HandleTableLinkFilterChanged
            RemoveHandler TableLink.Navigated, AddressOf Me.HandleTableLinkNavigated
            RemoveHandler TableLink.SetDefaultValues, AddressOf Me.HandleTableLinkSetDefaultValues
        End Sub


        ''' <summary>
        ''' Precondition check shared by handlers and public methods. Each flag selects which
        ''' table's settings must be present. For Table1 and Table2 the checks run in order primary
        ''' key, foreign key, then table, and the first gap throws a BusinessLayerException naming
        ''' the action, for example: The action [Table1 Fill] could not be performed because Table1
        ''' has not been set. TableLink needs only the instance. Key array lengths are not compared.
        ''' </summary>
        Protected Overridable Sub ValidateProperties(ByVal IsTable1Action As Boolean, ByVal IsTable2Action As Boolean, ByVal IsTableLinkAction As Boolean, ByVal ActionName As String)
            If IsTable1Action = True Then
                If Me._PrimaryKeyOnTable1 Is Nothing OrElse Me._PrimaryKeyOnTable1.Length = 0 Then
                    Throw New BusinessLayerException("The action [" & ActionName & "] could not be performed because the PrimaryKeyOnTable1 property has not been set.")
                ElseIf Me._ForeignKeyToTable1 Is Nothing OrElse Me._ForeignKeyToTable1.Length = 0 Then
                    Throw New BusinessLayerException("The action [" & ActionName & "] could not be performed because the ForeignKeyToTable1 property has not been set.")
                ElseIf _Table1 Is Nothing Then
                    Throw New BusinessLayerException("The action [" & ActionName & "] could not be performed because Table1 has not been set.")
                End If
            End If

            If IsTable2Action = True Then
                If Me._PrimaryKeyOnTable2 Is Nothing OrElse Me._PrimaryKeyOnTable2.Length = 0 Then
                    Throw New BusinessLayerException("The action [" & ActionName & "] could not be performed because the PrimaryKeyOnTable2 property has not been set.")
                ElseIf Me._ForeignKeyToTable2 Is Nothing OrElse Me._ForeignKeyToTable2.Length = 0 Then
                    Throw New BusinessLayerException("The action [" & ActionName & "] could not be performed because the ForeignKeyToTable2 property has not been set.")
                ElseIf _Table2 Is Nothing Then
                    Throw New BusinessLayerException("The action [" & ActionName & "] could not be performed because Table2 has not been set.")
                End If
            End If

            If IsTableLinkAction = True AndAlso _TableLink Is Nothing Then
                Throw New BusinessLayerException("The action [" & ActionName & "] could not be performed because TableLink has not been set.")
            End If
        End Sub

#End Region

#Region " Public Methods  "

        ''' <summary>
        ''' Clears the filters that have been set on Table1, Table2 and TableLink.
        ''' </summary>
        Public Overridable Sub ClearFilters()
            ' Clears Table1, then Table2, then TableLink. If clearing a table's filter raises
            ' FilterChanged with a link filter option set, TableLink may be re-filtered. Clearing
            ' TableLink last removes any filter put back that way.
            ClearFilterTable1()
            ClearFilterTable2()
            ClearFilterTableLink()
        End Sub


        ''' <summary>
        ''' Clears the filter that has been set on Table1 by setting the Filter property to String.Empty.
        ''' </summary>
        ''' <remarks>Use this method to remove the filter that is set on Table1.</remarks>
        Public Overridable Sub ClearFilterTable1()
            Try
                ' A Table1 of Nothing surfaces as a NullReferenceException and is reported as a
                ' NotSupportedException. Any other failure in the assignment, including one from
                ' handlers it may trigger, is wrapped in a plain Exception.
                _Table1.Filter = String.Empty

            Catch ex As NullReferenceException
                Throw New NotSupportedException("This method can only be called when Table1 is not null.", ex)
            Catch ex As Exception
                Throw New Exception("An error occurred while setting the filter to System.String.Empty.", ex)

            End Try
        End Sub


        ''' <summary>
        ''' Clears the filter that has been set on Table2 by setting the Filter property to String.Empty.
        ''' </summary>
        ''' <remarks>Use this method to remove the filter that is set on Table2.</remarks>
        Public Overridable Sub ClearFilterTable2()
            Try
                _Table2.Filter = String.Empty

            Catch ex As NullReferenceException
                Throw New NotSupportedException("This method can only be called when Table2 is not null.", ex)
            Catch ex As Exception
                Throw New Exception("An error occurred while setting the filter to System.String.Empty.", ex)

            End Try
        End Sub


        ''' <summary>
        ''' Clears the filter that has been set on TableLink by setting the Filter property to String.Empty.
        ''' </summary>
        ''' <remarks>Use this method to remove the filter that is set on TableLink.</remarks>
        Public Overridable Sub ClearFilterTableLink()
            Try
                ' Same error mapping as ClearFilterTable1, for TableLink.
                _TableLink.Filter = String.Empty

            Catch ex As NullReferenceException
                Throw New NotSupportedException("This method can only be called when TableLink is not null.", ex)
            Catch ex As Exception
                Throw New Exception("An error occurred while setting the filter to System.String.Empty.", ex)

            End Try
        End Sub


        ''' <summary>
        ''' Adds new records to TableLink for each combination of Table1 and Table2 records that do not already form a relationship.
        ''' </summary>
        ''' <remarks>Use this method to generate records for all rows that have not yet been set up to form a relationship between Table1 and Table2.  This method will only add one new record to TableLink, even if there are multiple occurrences of the same relationship.  This method changes the position within Table1 and Table2 during execution.</remarks>
        Public Overridable Sub CreateAllMissingLinkRecords()
            ' Pairs every Table1 row with every Table2 row.
            CreateAllMissingLinkRecords(LinkManagerFilterTypeOptions.All, LinkManagerFilterTypeOptions.All)
        End Sub

        ''' <summary>
        ''' Adds new records to TableLink for each combination of Table1 and Table2 records that do not already form a relationship.
        ''' </summary>
        ''' <param name="Table1Records">Specifies which records from Table1 to create new link records for.</param>
        ''' <param name="Table2Records">Specifies which records from Table2 to create new link records for.</param>
        ''' <remarks>
        ''' <para>Use this method to generate records for all rows that have not yet been set up to form a relationship between Table1 and Table2.  This method will only add one new record to TableLink, even if there are multiple occurrences of the same relationship.  This method changes the position within Table1 and Table2 during execution.</para>
        ''' <para>If LinkManagerFilterTypeOptions.CurrentRecord is passed in as the Table1Records or Table2Records argument, only the current record of that table is used.</para>
        ''' </remarks>
        Public Overridable Sub CreateAllMissingLinkRecords(ByVal Table1Records As LinkManagerFilterTypeOptions, ByVal Table2Records As LinkManagerFilterTypeOptions)
            Dim SearchFilter As New StringBuilder(256)
            Dim Table1CurrentRecordIndex As Integer = _Table1.CurrentRowIndex
            Dim Table2CurrentRecordIndex As Integer = _Table2.CurrentRowIndex
            Dim Index As Integer

            ' Table1Records and Table2Records each select All or CurrentRecord. Any other value on
            ' either side forms no pairs and adds nothing. With All on both sides, m Table1 rows
            ' and n Table2 rows give m times n searches; for example, 3 and 4 rows give 12.
            If Table1Records = LinkManagerFilterTypeOptions.All Then
                If _Table1.MoveFirst() Then
                    Do
                        If Table2Records = LinkManagerFilterTypeOptions.All Then
                            If _Table2.MoveFirst() Then
                                Do
                                    ' Setting Length to 0 empties the builder, so each pair starts
                                    ' a fresh expression.
                                    SearchFilter.Length = 0
                                    For Index = 0 To _PrimaryKeyOnTable1.Length - 1
                                        If Index > 0 Then
                                            SearchFilter.Append(" AND ")
                                        End If
                                        SearchFilter.Append(_ForeignKeyToTable1(Index))
                                        SearchFilter.Append("='")
                                        SearchFilter.Append(_Table1.Item(_PrimaryKeyOnTable1(Index)))
                                        SearchFilter.Append("'")
                                    Next

                                    ' Joins the Table1 part and the Table2 part. For example,
                                    ' Table1 key 4 and Table2 key 9 with foreign keys CustomerID
                                    ' and ProductID give CustomerID='4' AND ProductID='9'.
                                    SearchFilter.Append(" AND ")

                                    For Index = 0 To _PrimaryKeyOnTable2.Length - 1
                                        If Index > 0 Then
                                            SearchFilter.Append(" AND ")
                                        End If
                                        SearchFilter.Append(_ForeignKeyToTable2(Index))
                                        SearchFilter.Append("='")
                                        SearchFilter.Append(_Table2.Item(_PrimaryKeyOnTable2(Index)))
                                        SearchFilter.Append("'")
                                    Next

                                    ' Seek with the built expression is the existence test, and a
                                    ' row is added only when it returns False. The new row's
                                    ' foreign keys are not set here. If NewRow raises TableLink's
                                    ' SetDefaultValues event, HandleTableLinkSetDefaultValues
                                    ' copies the current Table1 and Table2 keys, so the positions
                                    ' reached by MoveFirst and MoveNext decide what the row links.
                                    If _TableLink.Seek(SearchFilter.ToString()) = False Then
                                        _TableLink.NewRow()
                                    End If
                                Loop While _Table2.MoveNext()
                            End If

                        ElseIf Table2Records = LinkManagerFilterTypeOptions.CurrentRecord Then
                            ' CurrentRecord for Table2: Table2 is not moved, so each Table1 row is
                            ' paired only with Table2's current row.
                            SearchFilter.Length = 0
                            For Index = 0 To _PrimaryKeyOnTable1.Length - 1
                                If Index > 0 Then
                                    SearchFilter.Append(" AND ")
                                End If
                                SearchFilter.Append(_ForeignKeyToTable1(Index))
                                SearchFilter.Append("='")
                                SearchFilter.Append(_Table1.Item(_PrimaryKeyOnTable1(Index)))
                                SearchFilter.Append("'")
                            Next

                            SearchFilter.Append(" AND ")

                            For Index = 0 To _PrimaryKeyOnTable2.Length - 1
                                If Index > 0 Then
                                    SearchFilter.Append(" AND ")
                                End If
                                SearchFilter.Append(_ForeignKeyToTable2(Index))
                                SearchFilter.Append("='")
                                SearchFilter.Append(_Table2.Item(_PrimaryKeyOnTable2(Index)))
                                SearchFilter.Append("'")
                            Next

                            If _TableLink.Seek(SearchFilter.ToString()) = False Then
                                _TableLink.NewRow()
                            End If

                        End If

                    Loop While _Table1.MoveNext()
                End If

            ElseIf Table1Records = LinkManagerFilterTypeOptions.CurrentRecord Then
                ' Table1 stays on its current row while every Table2 row is paired with it.
                If Table2Records = LinkManagerFilterTypeOptions.All Then
                    If _Table2.MoveFirst() Then
                        Do
                            SearchFilter.Length = 0
                            For Index = 0 To _PrimaryKeyOnTable1.Length - 1
                                If Index > 0 Then
                                    SearchFilter.Append(" AND ")
                                End If
                                SearchFilter.Append(_ForeignKeyToTable1(Index))
                                SearchFilter.Append("='")
                                SearchFilter.Append(_Table1.Item(_PrimaryKeyOnTable1(Index)))
                                SearchFilter.Append("'")
                            Next

                            SearchFilter.Append(" AND ")

                            For Index = 0 To _PrimaryKeyOnTable2.Length - 1
                                If Index > 0 Then
                                    SearchFilter.Append(" AND ")
                                End If
                                SearchFilter.Append(_ForeignKeyToTable2(Index))
                                SearchFilter.Append("='")
                                SearchFilter.Append(_Table2.Item(_PrimaryKeyOnTable2(Index)))
                                SearchFilter.Append("'")
                            Next

                            If _TableLink.Seek(SearchFilter.ToString()) = False Then
                                _TableLink.NewRow()
                            End If
                        Loop While _Table2.MoveNext()
                    End If

                ElseIf Table2Records = LinkManagerFilterTypeOptions.CurrentRecord Then
                    ' Both sides CurrentRecord: a single check for the current pair, adding at
                    ' most one link row.
                    SearchFilter.Length = 0
                    For Index = 0 To _PrimaryKeyOnTable1.Length - 1
                        If Index > 0 Then
                            SearchFilter.Append(" AND ")
                        End If
                        SearchFilter.Append(_ForeignKeyToTable1(Index))
                        SearchFilter.Append("='")
                        SearchFilter.Append(_Table1.Item(_PrimaryKeyOnTable1(Index)))
                        SearchFilter.Append("'")
                    Next

                    SearchFilter.Append(" AND ")

                    For Index = 0 To _PrimaryKeyOnTable2.Length - 1
                        If Index > 0 Then
                            SearchFilter.Append(" AND ")
                        End If
                        SearchFilter.Append(_ForeignKeyToTable2(Index))
                        SearchFilter.Append("='")
                        SearchFilter.Append(_Table2.Item(_PrimaryKeyOnTable2(Index)))
                        SearchFilter.Append("'")
                    Next

                    If _TableLink.Seek(SearchFilter.ToString()) = False Then
                        _TableLink.NewRow()
                    End If

                End If
            End If
        End Sub


        ''' <summary>
        ''' Builds a detached DataTable from the three tables' loaded rows. It holds one row per
        ''' TableLink row whose Table1 or Table2 key is found. When asked, it also holds link rows
        ''' with no match on either side, Table1 rows no link matched, and Table2 rows no link
        ''' matched. Columns for a side with no match hold DBNull. The positions of all three tables
        ''' are restored at the end.
        ''' </summary>
        Public Overridable Function CreateFullOuterJoinTable(ByVal IncludeAllTable1Records As Boolean, ByVal IncludeAllTable2Records As Boolean, ByVal IncludeAllTableLinkRecords As Boolean) As DataTable
            Dim JoinTable As New DataTable
            Dim TableLinkCurrentIndex As Integer
            Dim Table1CurrentIndex As Integer
            Dim Table2CurrentIndex As Integer
            Dim Counter As Integer
            Dim Table1SearchFilter As New StringBuilder(256)
            Dim Table2SearchFilter As New StringBuilder(256)
            Dim NewRow As DataRow
            Dim TableName As String
            Dim Table1MoveSucceeded As Boolean
            Dim Table2MoveSucceeded As Boolean
            Dim LinkedTable1Rows As New List(Of DataRow)
            Dim LinkedTable2Rows As New List(Of DataRow)

            ValidateProperties(True, True, True, "Create FULL OUTER JOIN")
            ' Schema from CreateJoinColumns: Table1 columns, then TableLink columns, then Table2
            ' columns, all prefixed with their table name.
            JoinTable.Columns.AddRange(CreateJoinColumns())

            ' Start positions are saved because the scan moves all three tables with MoveFirst,
            ' MoveNext and Seek.
            TableLinkCurrentIndex = _TableLink.CurrentRowIndex
            Table1CurrentIndex = _Table1.CurrentRowIndex
            Table2CurrentIndex = _Table2.CurrentRowIndex

            If _TableLink.MoveFirst() Then
                Do
                    ' The search expressions run from the link row to the parents. For example, a
                    ' link CustomerID of 4 gives ID='4' against Table1's primary key ID.
                    Table1SearchFilter.Length = 0
                    For Counter = 0 To _PrimaryKeyOnTable1.Length - 1
                        If Counter > 0 Then
                            Table1SearchFilter.Append(" AND ")
                        End If
                        Table1SearchFilter.Append(_PrimaryKeyOnTable1(Counter))
                        Table1SearchFilter.Append("='")
                        Table1SearchFilter.Append(_TableLink.Item(_ForeignKeyToTable1(Counter)))
                        Table1SearchFilter.Append("'")
                    Next

                    Table2SearchFilter.Length = 0
                    For Counter = 0 To _PrimaryKeyOnTable2.Length - 1
                        If Counter > 0 Then
                            Table2SearchFilter.Append(" AND ")
                        End If
                        Table2SearchFilter.Append(_PrimaryKeyOnTable2(Counter))
                        Table2SearchFilter.Append("='")
                        Table2SearchFilter.Append(_TableLink.Item(_ForeignKeyToTable2(Counter)))
                        Table2SearchFilter.Append("'")
                    Next

                    ' Both seeks run for every link row, because each side is reported on its own.
                    ' Only a table whose seek succeeded is copied from, so a failed seek's
                    ' position is never read.
                    Table1MoveSucceeded = _Table1.Seek(Table1SearchFilter.ToString())
                    Table2MoveSucceeded = _Table2.Seek(Table2SearchFilter.ToString())

                    ' With IncludeAllTableLinkRecords False, a link row whose keys match neither
                    ' table is left out.
                    If Table1MoveSucceeded = True OrElse Table2MoveSucceeded = True OrElse IncludeAllTableLinkRecords = True Then
                        NewRow = JoinTable.NewRow()

                        TableName = _TableLink.TableName & "."
                        For Counter = 0 To _TableLink.CurrentDataTable.Columns.Count - 1
                            ' The target column is addressed by its prefixed name and the source
                            ' value by column index, both walking the same table's column
                            ' collection.
                            NewRow.Item(TableName & _TableLink.CurrentDataTable.Columns(Counter).ColumnName) = _TableLink.CurrentRow.Item(Counter)
                        Next
                        If Table1MoveSucceeded = True Then
                            TableName = _Table1.TableName & "."
                            For Counter = 0 To _Table1.CurrentDataTable.Columns.Count - 1
                                NewRow.Item(TableName & _Table1.CurrentDataTable.Columns(Counter).ColumnName) = _Table1.CurrentRow.Item(Counter)
                            Next
                            ' Matched parent rows are remembered so that the later Table1 and
                            ' Table2 passes add only rows no link pointed at. Contains compares
                            ' DataRow references and scans the whole list on each check, so the
                            ' cost grows with matches times rows.
                            LinkedTable1Rows.Add(_Table1.CurrentRow)
                        End If
                        If Table2MoveSucceeded = True Then
                            TableName = _Table2.TableName & "."
                            For Counter = 0 To _Table2.CurrentDataTable.Columns.Count - 1
                                NewRow.Item(TableName & _Table2.CurrentDataTable.Columns(Counter).ColumnName) = _Table2.CurrentRow.Item(Counter)
                            Next
                            LinkedTable2Rows.Add(_Table2.CurrentRow)
                        End If

                        JoinTable.Rows.Add(NewRow)
                    End If
                Loop While _TableLink.MoveNext()
            End If

            ' AndAlso keeps MoveFirst from running when IncludeAllTable1Records is False, so
            ' Table1 is not moved. An empty Table1 adds nothing.
            If IncludeAllTable1Records = True AndAlso _Table1.MoveFirst() Then
                Do
                    ' A Table1 row reached by several link rows was added once per link above and
                    ' is skipped here. An unlinked row gets a join row with only its Table1
                    ' columns filled.
                    If LinkedTable1Rows.Contains(_Table1.CurrentRow) = False Then
                        NewRow = JoinTable.NewRow()

                        TableName = _Table1.TableName & "."
                        For Counter = 0 To _Table1.CurrentDataTable.Columns.Count - 1
                            NewRow.Item(TableName & _Table1.CurrentDataTable.Columns(Counter).ColumnName) = _Table1.CurrentRow.Item(Counter)
                        Next

                        JoinTable.Rows.Add(NewRow)
                    End If
                Loop While _Table1.MoveNext()
            End If

            If IncludeAllTable2Records = True AndAlso _Table2.MoveFirst() Then
                Do
                    If LinkedTable2Rows.Contains(_Table2.CurrentRow) = False Then
                        NewRow = JoinTable.NewRow()

                        TableName = _Table2.TableName & "."
                        For Counter = 0 To _Table2.CurrentDataTable.Columns.Count - 1
                            NewRow.Item(TableName & _Table2.CurrentDataTable.Columns(Counter).ColumnName) = _Table2.CurrentRow.Item(Counter)
                        Next

                        JoinTable.Rows.Add(NewRow)
                    End If
                Loop While _Table2.MoveNext()
            End If

            ' Marks all added rows Unchanged, so the returned table carries no pending additions.
            JoinTable.AcceptChanges()

            ' Each table is moved back only if its index changed, which avoids a move, and any
            ' events it raises, when the position is already right.
            If Table1CurrentIndex <> _Table1.CurrentRowIndex Then
                _Table1.MoveAbsolute(Table1CurrentIndex)
            End If
            If Table2CurrentIndex <> _Table2.CurrentRowIndex Then
                _Table2.MoveAbsolute(Table2CurrentIndex)
            End If
            If TableLinkCurrentIndex <> _TableLink.CurrentRowIndex Then
                _TableLink.MoveAbsolute(TableLinkCurrentIndex)
            End If

            Return JoinTable
        End Function


        ''' <summary>
        ''' Like CreateFullOuterJoinTable, but keeps only link rows whose Table1 and Table2 keys are
        ''' both found. AndAlso short-circuits, so Table2 is not searched when Table1 has no match.
        ''' Each join row is filled while Table1 and Table2 sit on the rows the seeks found.
        ''' </summary>
        Public Overridable Function CreateInnerJoinTable() As DataTable
            Dim JoinTable As New DataTable
            Dim TableLinkCurrentIndex As Integer
            Dim Table1CurrentIndex As Integer
            Dim Table2CurrentIndex As Integer
            Dim Counter As Integer
            Dim Table1SearchFilter As New StringBuilder(256)
            Dim Table2SearchFilter As New StringBuilder(256)

            ValidateProperties(True, True, True, "Create INNER JOIN")
            JoinTable.Columns.AddRange(CreateJoinColumns())

            TableLinkCurrentIndex = _TableLink.CurrentRowIndex
            Table1CurrentIndex = _Table1.CurrentRowIndex
            Table2CurrentIndex = _Table2.CurrentRowIndex

            If _TableLink.MoveFirst() Then
                Do
                    Table1SearchFilter.Length = 0
                    For Counter = 0 To _PrimaryKeyOnTable1.Length - 1
                        If Counter > 0 Then
                            Table1SearchFilter.Append(" AND ")
                        End If
                        Table1SearchFilter.Append(_PrimaryKeyOnTable1(Counter))
                        Table1SearchFilter.Append("='")
                        Table1SearchFilter.Append(_TableLink.Item(_ForeignKeyToTable1(Counter)))
                        Table1SearchFilter.Append("'")
                    Next

                    Table2SearchFilter.Length = 0
                    For Counter = 0 To _PrimaryKeyOnTable2.Length - 1
                        If Counter > 0 Then
                            Table2SearchFilter.Append(" AND ")
                        End If
                        Table2SearchFilter.Append(_PrimaryKeyOnTable2(Counter))
                        Table2SearchFilter.Append("='")
                        Table2SearchFilter.Append(_TableLink.Item(_ForeignKeyToTable2(Counter)))
                        Table2SearchFilter.Append("'")
                    Next

                    If _Table1.Seek(Table1SearchFilter.ToString()) = True AndAlso _Table2.Seek(Table2SearchFilter.ToString()) = True Then
                        Dim NewRow As DataRow
                        Dim TableName As String

                        NewRow = JoinTable.NewRow()

                        TableName = _Table1.TableName & "."
                        For Counter = 0 To _Table1.CurrentDataTable.Columns.Count - 1
                            NewRow.Item(TableName & _Table1.CurrentDataTable.Columns(Counter).ColumnName) = _Table1.CurrentRow.Item(Counter)
                        Next

                        TableName = _Table2.TableName & "."
                        For Counter = 0 To _Table2.CurrentDataTable.Columns.Count - 1
                            NewRow.Item(TableName & _Table2.CurrentDataTable.Columns(Counter).ColumnName) = _Table2.CurrentRow.Item(Counter)
                        Next

                        TableName = _TableLink.TableName & "."
                        For Counter = 0 To _TableLink.CurrentDataTable.Columns.Count - 1
                            NewRow.Item(TableName & _TableLink.CurrentDataTable.Columns(Counter).ColumnName) = _TableLink.CurrentRow.Item(Counter)
                        Next

                        JoinTable.Rows.Add(NewRow)
                    End If
                Loop While _TableLink.MoveNext()
            End If

            JoinTable.AcceptChanges()

            ' Positions are restored as in the full outer join, each table only if it ended
            ' elsewhere.
            If Table1CurrentIndex <> _Table1.CurrentRowIndex Then
                _Table1.MoveAbsolute(Table1CurrentIndex)
            End If
            If Table2CurrentIndex <> _Table2.CurrentRowIndex Then
                _Table2.MoveAbsolute(Table2CurrentIndex)
            End If
            If TableLinkCurrentIndex <> _TableLink.CurrentRowIndex Then
                _TableLink.MoveAbsolute(TableLinkCurrentIndex)
            End If

            Return JoinTable
        End Function


        ''' <summary>
        ''' Refills Table1 with the rows that match the current records in TableLink.
        ''' </summary>
        Public Overridable Sub FillTable1()
            ' Reloads Table1 from the database with the rows whose primary key appears in any
            ' TableLink row. The distinct foreign key tuples are gathered while walking TableLink,
            ' flattened into one IN clause on PrimaryKeyOnTable1, and passed to
            ' Table1.FillDataTable. An empty TableLink clears Table1 instead of querying, and
            ' TableLink's position is put back afterwards.
            Dim Query As QueryInformation
            Dim WhereClause As WhereStatement
            Dim CurrentRowIndex As Integer
            Dim GatheredPKValues As New List(Of PrimaryKeyValue)
            Dim CurrentPK As PrimaryKeyValue
            Dim PKValue As PrimaryKeyValue
            Dim Counter2 As Integer

            ValidateProperties(True, False, True, "Table1 Fill")

            CurrentRowIndex = _TableLink.CurrentRowIndex

            ' MoveFirst returns False when TableLink has no rows, and the Else branch then clears
            ' Table1 rather than building a query with an empty IN list.
            If _TableLink.MoveFirst() Then
                ' The query copies Table1's field list, field types, lengths, table name and
                ' schema, so the result has the same layout as Table1's own fills.
                Query = New QueryInformation
                Query.Fields.AddRange(_Table1.AllFieldsList.ToArray())
                Query.FieldDbTypes = _Table1.FieldDbTypes
                Query.FieldLengths = _Table1.FieldLengths
                Query.FieldNativeDbTypes = _Table1.FieldNativeDbTypes
                Query.QueryType = QueryTypeOptions.Select
                Query.TableName = _Table1.TableName
                Query.TableSchema = _Table1.TableSchema

                WhereClause = New WhereStatement(_PrimaryKeyOnTable1, New ArrayList, WhereStatementTypeOptions.In)

                Do
                    ' One PrimaryKeyValue per link row, sized by the foreign key length and filled
                    ' in foreign key order. That order must match PrimaryKeyOnTable1's order in
                    ' the where clause.
                    PKValue = New PrimaryKeyValue(_ForeignKeyToTable1.Length)

                    For Counter2 = 0 To _ForeignKeyToTable1.Length - 1
                        PKValue.Item(Counter2) = _TableLink.Item(_ForeignKeyToTable1(Counter2))
                    Next

                    ' FindIndex with PKValue.Equals as the predicate detects a tuple already
                    ' gathered, so each key tuple enters the query once. For example, link rows
                    ' with foreign keys 5, 7 and 5 gather 5 and 7. The search is linear, so the
                    ' work grows with the square of the distinct count.
                    If GatheredPKValues.FindIndex(AddressOf PKValue.Equals) = -1 Then
                        GatheredPKValues.Add(PKValue)
                    End If

                Loop While _TableLink.MoveNext()

                ' Values are appended one tuple after another. A two-column key with tuples (1,2)
                ' and (3,4) gives the value list 1, 2, 3, 4 under the two key columns.
                For Each CurrentPK In GatheredPKValues
                    WhereClause.Values.AddRange(CurrentPK.GetValues())
                Next

                Query.WhereStatements.Add(WhereClause)

                _Table1.FillDataTable(Query)
            Else
                _Table1.Clear()
            End If

            ' Restored because gathering the keys left TableLink on its last row.
            If CurrentRowIndex <> _TableLink.CurrentRowIndex Then
                _TableLink.MoveAbsolute(CurrentRowIndex)
            End If
        End Sub


        ''' <summary>
        ''' Refills Table2 with the rows that match the current records in TableLink.
        ''' </summary>
        Public Overridable Sub FillTable2()
            ' Same as FillTable1 with Table2's keys and field metadata: the distinct
            ' ForeignKeyToTable2 tuples from TableLink become an IN clause on PrimaryKeyOnTable2,
            ' and an empty TableLink clears Table2.
            Dim Query As QueryInformation
            Dim WhereClause As WhereStatement
            Dim CurrentRowIndex As Integer
            Dim GatheredPKValues As New List(Of PrimaryKeyValue)
            Dim CurrentPK As PrimaryKeyValue
            Dim PKValue As PrimaryKeyValue
            Dim Counter2 As Integer

            ValidateProperties(False, True, True, "Table2 Fill")

            CurrentRowIndex = _TableLink.CurrentRowIndex

            If _TableLink.MoveFirst() Then
                Query = New QueryInformation
                Query.Fields.AddRange(_Table2.AllFieldsList.ToArray())
                Query.FieldDbTypes = _Table2.FieldDbTypes
                Query.FieldLengths = _Table2.FieldLengths
                Query.FieldNativeDbTypes = _Table2.FieldNativeDbTypes
                Query.QueryType = QueryTypeOptions.Select
                Query.TableName = _Table2.TableName
                Query.TableSchema = _Table2.TableSchema

                WhereClause = New WhereStatement(_PrimaryKeyOnTable2, New ArrayList, WhereStatementTypeOptions.In)

                Do
                    PKValue = New PrimaryKeyValue(_ForeignKeyToTable2.Length)

                    For Counter2 = 0 To _ForeignKeyToTable2.Length - 1
                        PKValue.Item(Counter2) = _TableLink.Item(_ForeignKeyToTable2(Counter2))
                    Next

                    If GatheredPKValues.FindIndex(AddressOf PKValue.Equals) = -1 Then
                        GatheredPKValues.Add(PKValue)
                    End If

                Loop While _TableLink.MoveNext()

                For Each CurrentPK In GatheredPKValues
                    WhereClause.Values.AddRange(CurrentPK.GetValues())
                Next

                Query.WhereStatements.Add(WhereClause)

                _Table2.FillDataTable(Query)
            Else
                _Table2.Clear()
            End If

            If CurrentRowIndex <> _TableLink.CurrentRowIndex Then
                _TableLink.MoveAbsolute(CurrentRowIndex)
            End If
        End Sub


        ''' <summary>
        ''' Refills TableLink with the rows that have a relationship with the current Table1 and/or Table2 records.
        ''' </summary>
        ''' <param name="CheckTable1">Specifies whether Table1 will be used in the search.</param>
        ''' <param name="CheckTable2">Specifies whether Table2 will be used in the search.</param>
        ''' <remarks>The function of this method used for automatically refilling TableLink when one of the related tables is refilled is controlled by either the FillLinkOnTable1Fill or FillLinkOnTable2Fill property.  This method can also be used for manually refilling TableLink as well.  When both CheckTable1 and CheckTable2 are set to True, and there is not a current record in one of the tables, those tables values will not add anything to the search.</remarks>
        Public Overridable Sub FillTableLink(ByVal CheckTable1 As Boolean, ByVal CheckTable2 As Boolean)
            ' Reloads TableLink from the database with the rows whose foreign keys match the keys
            ' of all loaded rows in Table1, Table2 or both, as CheckTable1 and CheckTable2 choose.
            ' A table with no rows is dropped from the search. If neither table is left, or the
            ' chosen table yields no first row, TableLink is cleared and no query runs. Table1 and
            ' Table2 positions are restored at the end.
            Dim Column As String
            Dim Query As QueryInformation
            Dim CurrentTable1RowIndex As Integer
            Dim CurrentTable2RowIndex As Integer
            Dim CheckWithTable1 As Boolean
            Dim CheckWithTable2 As Boolean
            Dim CheckWithTwoTables As Boolean
            Dim WhereClause As WhereStatement
            Dim ColumnList As New List(Of String)
            Dim ClearTableLink As Boolean = False

            ' All three tables are validated even when only one of them takes part in the search.
            ValidateProperties(True, True, True, "Automatic TableLink Fill")

            ' CheckWithTable1 is True when Table1 takes part in the search.
            CheckWithTable1 = CheckTable1 AndAlso _Table1.Count > 0
            ' A requested table with Count 0 drops out, so asking for both with an empty Table2
            ' searches by Table1 alone.
            CheckWithTable2 = CheckTable2 AndAlso _Table2.Count > 0

            CheckWithTwoTables = CheckWithTable1 AndAlso CheckWithTable2

            ' The query reuses TableLink's field list and metadata, so the refilled rows keep
            ' TableLink's own column layout.
            Query = New QueryInformation
            Query.QueryType = QueryTypeOptions.Select
            Query.Fields.AddRange(TableLink.AllFieldsList.ToArray())
            Query.TableName = _TableLink.TableName
            Query.TableSchema = _TableLink.TableSchema
            Query.FieldDbTypes = _TableLink.FieldDbTypes
            Query.FieldNativeDbTypes = _TableLink.FieldNativeDbTypes
            Query.FieldLengths = _TableLink.FieldLengths

            CurrentTable1RowIndex = _Table1.CurrentRowIndex
            CurrentTable2RowIndex = _Table2.CurrentRowIndex

            ' Columns of the IN clause: the ForeignKeyToTable1 columns, followed by the
            ' ForeignKeyToTable2 columns when both tables are searched. The values below are
            ' appended in the same order.
            If CheckWithTwoTables = True Then
                ColumnList.AddRange(_ForeignKeyToTable1)
                ColumnList.AddRange(_ForeignKeyToTable2)
            ElseIf CheckWithTable1 = True Then
                ColumnList.AddRange(_ForeignKeyToTable1)
            ElseIf CheckWithTable2 = True Then
                ColumnList.AddRange(_ForeignKeyToTable2)
            Else
                ' No table is left to search from, so TableLink is emptied and ClearTableLink
                ' stops the query from running later.
                _TableLink.Clear()
                ClearTableLink = True
            End If

            WhereClause = New WhereStatement(ColumnList.ToArray(), New ArrayList, WhereStatementTypeOptions.In)

            ' With both tables, every Table1 row is paired with every Table2 row, and each pair
            ' adds Table1's key values, then Table2's. For example, 2 Table1 rows and 3 Table2
            ' rows with single-column keys give 6 pairs and 12 values, so the query grows with the
            ' product of the row counts.
            If CheckWithTwoTables = True Then
                If _Table1.MoveFirst() = True Then
                    Do
                        If _Table2.MoveFirst() = True Then
                            Do
                                For Each Column In _PrimaryKeyOnTable1
                                    WhereClause.Values.Add(_Table1.Item(Column))
                                Next
                                For Each Column In _PrimaryKeyOnTable2
                                    WhereClause.Values.Add(_Table2.Item(Column))
                                Next
                            Loop While _Table2.MoveNext()

                        Else
                            For Each Column In _PrimaryKeyOnTable1
                                WhereClause.Values.Add(_Table1.Item(Column))
                            Next
                        End If
                    Loop While _Table1.MoveNext()

                Else
                    _TableLink.Clear()
                    ClearTableLink = True
                End If

            ElseIf CheckWithTable1 = True Then
                ' Table1 only: each Table1 row adds its PrimaryKeyOnTable1 values. For example,
                ' rows with ID 1 and 2 give the values 1, 2 under ForeignKeyToTable1.
                If _Table1.MoveFirst() = True Then
                    Do
                        For Each Column In _PrimaryKeyOnTable1
                            WhereClause.Values.Add(_Table1.Item(Column))
                        Next
                    Loop While _Table1.MoveNext()

                Else
                    _TableLink.Clear()
                    ClearTableLink = True
                End If

            ElseIf CheckWithTable2 = True Then
                If _Table2.MoveFirst() = True Then
                    Do
                        For Each Column In _PrimaryKeyOnTable2
                            WhereClause.Values.Add(_Table2.Item(Column))
                        Next
                    Loop While _Table2.MoveNext()

                Else
                    _TableLink.Clear()
                    ClearTableLink = True
                End If
            End If


            ' The query runs only when no branch above cleared TableLink.
            If ClearTableLink = False Then
                Query.WhereStatements.Add(WhereClause)
                _TableLink.FillDataTable(Query)
            End If

            ' Restored because the key-gathering loops leave Table1 and Table2 on their last rows.
            If CurrentTable1RowIndex <> _Table1.CurrentRowIndex Then
                _Table1.MoveAbsolute(CurrentTable1RowIndex)
            End If

            If CurrentTable2RowIndex <> _Table2.CurrentRowIndex Then
                _Table2.MoveAbsolute(CurrentTable2RowIndex)
            End If
        End Sub


        ''' <summary>
        ''' Applies a filter to Table1 based on which records are related to the TableLink records.
        ''' </summary>
        ''' <param name="MatchTableLinkType">Specifies the records to match within TableLink when applying the filter to Table1.</param>
        Public Overridable Sub FilterTable1(ByVal MatchTableLinkType As LinkManagerFilterTypeOptions)
            ' Sets Table1's in-memory Filter to the rows TableLink references. CurrentRecord
            ' matches only the current link row, All matches every link row the walk visits, and
            ' None clears Table1's filter. Any other value leaves the filter untouched.
            Dim Filter As New StringBuilder(1024)
            Dim CurrentRowIndex As Integer
            Dim Counter As Integer

            Select Case MatchTableLinkType
                Case LinkManagerFilterTypeOptions.CurrentRecord
                    ' An empty TableLink gives 1=0, an expression no row satisfies, so Table1
                    ' shows nothing rather than every row.
                    If _TableLink.Count > 0 Then
                        For Counter = 0 To _PrimaryKeyOnTable1.Length - 1
                            If Counter > 0 Then
                                Filter.Append(" AND ")
                            End If
                            Filter.Append(_PrimaryKeyOnTable1(Counter))
                            Filter.Append("='")
                            Filter.Append(_TableLink.Item(_ForeignKeyToTable1(Counter)).ToString())
                            Filter.Append("'")
                        Next

                        _Table1.Filter = Filter.ToString()
                    Else
                        _Table1.Filter = "1=0"
                    End If

                Case LinkManagerFilterTypeOptions.All
                    ' TableLink's position is saved because building the All expression walks it
                    ' from the first row to the last.
                    CurrentRowIndex = _TableLink.CurrentRowIndex

                    If _TableLink.MoveFirst() = True Then
                        ' Builds an OR of one bracketed group per link row. For link keys 5 and 7
                        ' on primary key ID, the walk writes ((ID='5') OR (ID='7') OR followed by
                        ' a space. The trim then removes the trailing separator, and the closing
                        ' bracket gives ((ID='5') OR (ID='7')).
                        Filter.Append("(")
                        Do
                            Filter.Append("(")
                            For Counter = 0 To _PrimaryKeyOnTable1.Length - 1
                                If Counter > 0 Then
                                    Filter.Append(" AND ")
                                End If
                                Filter.Append(_PrimaryKeyOnTable1(Counter))
                                Filter.Append("='")
                                Filter.Append(_TableLink.Item(_ForeignKeyToTable1(Counter)))
                                Filter.Append("'")
                            Next
                            Filter.Append(") OR ")
                        Loop While _TableLink.MoveNext()
                        ' Removes the four characters of the last space-OR-space separator. The
                        ' loop ran at least once in this branch, so there is always one to remove.
                        Filter.Length -= 4
                        Filter.Append(")")
                    Else
                        Filter.Append("1=0")
                    End If

                    ' TableLink is put back on its saved row before the filter is applied, even
                    ' when it had no rows to walk.
                    _TableLink.MoveAbsolute(CurrentRowIndex)
                    _Table1.Filter = Filter.ToString()

                Case LinkManagerFilterTypeOptions.None
                    ' None goes through ClearFilterTable1, so a missing Table1 surfaces as its
                    ' NotSupportedException.
                    ClearFilterTable1()
            End Select
        End Sub


        ''' <summary>
        ''' Applies a filter to Table2 based on which records are related to the TableLink records.
        ''' </summary>
        ''' <param name="MatchTableLinkType">Specifies the records to match within TableLink when applying the filter to Table2.</param>
        Public Overridable Sub FilterTable2(ByVal MatchTableLinkType As LinkManagerFilterTypeOptions)
            ' Table2 counterpart of FilterTable1: PrimaryKeyOnTable2 is compared with the link's
            ' ForeignKeyToTable2 values, and the same 1=0 and OR-group rules apply.
            Dim Filter As New StringBuilder(1024)
            Dim CurrentRowIndex As Integer
            Dim Counter As Integer

            Select Case MatchTableLinkType
                Case LinkManagerFilterTypeOptions.CurrentRecord
                    If _TableLink.Count > 0 Then
                        For Counter = 0 To _PrimaryKeyOnTable2.Length - 1
                            If Counter > 0 Then
                                Filter.Append(" AND ")
                            End If
                            Filter.Append(_PrimaryKeyOnTable2(Counter))
                            Filter.Append("='")
                            Filter.Append(_TableLink.Item(_ForeignKeyToTable2(Counter)).ToString())
                            Filter.Append("'")
                        Next

                        _Table2.Filter = Filter.ToString()
                    Else
                        _Table2.Filter = "1=0"
                    End If

                Case LinkManagerFilterTypeOptions.All
                    CurrentRowIndex = _TableLink.CurrentRowIndex

                    If _TableLink.MoveFirst() = True Then
                        Filter.Append("(")
                        Do
                            Filter.Append("(")
                            For Counter = 0 To _PrimaryKeyOnTable2.Length - 1
                                If Counter > 0 Then
                                    Filter.Append(" AND ")
                                End If
                                Filter.Append(_PrimaryKeyOnTable2(Counter))
                                Filter.Append("='")
                                Filter.Append(_TableLink.Item(_ForeignKeyToTable2(Counter)))
                                Filter.Append("'")
                            Next
                            Filter.Append(") OR ")
                        Loop While _TableLink.MoveNext()
                        Filter.Length -= 4
                        Filter.Append(")")
                    Else
                        Filter.Append("1=0")
                    End If

                    _TableLink.MoveAbsolute(CurrentRowIndex)
                    _Table2.Filter = Filter.ToString()

                Case LinkManagerFilterTypeOptions.None
                    ClearFilterTable2()
            End Select
        End Sub


        ''' <summary>
        ''' Applies a filter to TableLink based on which records are related to the Table1 and Table2 records.
        ''' </summary>
        ''' <param name="MatchTable1Type">Specifies the records to match within Table1 when applying the filter to TableLink.</param>
        ''' <param name="MatchTable2Type">Specifies the records to match within Table2 when applying the filter to TableLink.</param>
        Public Overridable Sub FilterTableLink(ByVal MatchTable1Type As LinkManagerFilterTypeOptions, ByVal MatchTable2Type As LinkManagerFilterTypeOptions)
            ' Builds one expression for TableLink from a Table1 part and a Table2 part joined by
            ' AND, each chosen by its own option. CurrentRecord matches the current parent row,
            ' All matches any parent row, and None adds nothing. For example, CurrentRecord on
            ' both sides with Table1 ID 3 and Table2 ID 8 gives CustomerID='3' AND ProductID='8'.
            ' If both options are None, the filter is cleared.
            Dim Filter As New StringBuilder(1024)
            Dim CurrentRowIndex As Integer
            Dim Counter As Integer

            Select Case MatchTable1Type
                Case LinkManagerFilterTypeOptions.CurrentRecord
                    ' An empty Table1 contributes 1=0, which under AND makes TableLink show no
                    ' rows whatever the Table2 part holds.
                    If _Table1.Count > 0 Then
                        For Counter = 0 To _ForeignKeyToTable1.Length - 1
                            If Counter > 0 Then
                                Filter.Append(" AND ")
                            End If
                            Filter.Append(_ForeignKeyToTable1(Counter))
                            Filter.Append("='")
                            Filter.Append(_Table1.Item(_PrimaryKeyOnTable1(Counter)).ToString())
                            Filter.Append("'")
                        Next
                    Else
                        Filter.Append("1=0")
                    End If

                ' All: one bracketed group per Table1 row, trimmed and closed as in FilterTable1,
                ' after which Table1 is moved back to its saved row.
                Case LinkManagerFilterTypeOptions.All
                    CurrentRowIndex = _Table1.CurrentRowIndex

                    If _Table1.MoveFirst() = True Then
                        Filter.Append("(")
                        Do
                            Filter.Append("(")
                            For Counter = 0 To _ForeignKeyToTable1.Length - 1
                                If Counter > 0 Then
                                    Filter.Append(" AND ")
                                End If
                                Filter.Append(_ForeignKeyToTable1(Counter))
                                Filter.Append("='")
                                Filter.Append(_Table1.Item(_PrimaryKeyOnTable1(Counter)))
                                Filter.Append("'")
                            Next
                            Filter.Append(") OR ")
                        Loop While _Table1.MoveNext()
                        Filter.Length -= 4
                        Filter.Append(")")
                    Else
                        Filter.Append("1=0")
                    End If

                    _Table1.MoveAbsolute(CurrentRowIndex)

            End Select


            ' The AND is added only when a Table1 part exists and a Table2 part will follow. With
            ' Table1 None and Table2 set, the expression starts directly with the Table2 part.
            If Filter.Length > 0 AndAlso MatchTable2Type <> LinkManagerFilterTypeOptions.None Then
                Filter.Append(" AND ")
            End If

            Select Case MatchTable2Type
                Case LinkManagerFilterTypeOptions.CurrentRecord
                    If _Table2.Count > 0 Then
                        For Counter = 0 To _ForeignKeyToTable2.Length - 1
                            If Counter > 0 Then
                                Filter.Append(" AND ")
                            End If
                            Filter.Append(_ForeignKeyToTable2(Counter))
                            Filter.Append("='")
                            Filter.Append(_Table2.Item(_PrimaryKeyOnTable2(Counter)).ToString())
                            Filter.Append("'")
                        Next
                    Else
                        Filter.Append("1=0")
                    End If

                Case LinkManagerFilterTypeOptions.All
                    CurrentRowIndex = _Table2.CurrentRowIndex

                    If _Table2.MoveFirst() = True Then
                        Filter.Append("(")
                        Do
                            Filter.Append("(")
                            For Counter = 0 To _ForeignKeyToTable2.Length - 1
                                If Counter > 0 Then
                                    Filter.Append(" AND ")
                                End If
                                Filter.Append(_ForeignKeyToTable2(Counter))
                                Filter.Append("='")
                                Filter.Append(_Table2.Item(_PrimaryKeyOnTable2(Counter)))
                                Filter.Append("'")
                            Next
                            Filter.Append(") OR ")
                        Loop While _Table2.MoveNext()
                        Filter.Length -= 4
                        Filter.Append(")")
                    Else
                        Filter.Append("1=0")
                    End If

                    _Table2.MoveAbsolute(CurrentRowIndex)

            End Select

            ' An empty expression means both options were None. TableLink's filter is then cleared
            ' through ClearFilterTableLink, which sets String.Empty and reports a missing
            ' TableLink as a NotSupportedException.
            If Filter.Length > 0 Then
                _TableLink.Filter = Filter.ToString()
            Else
                ClearFilterTableLink()
            End If
        End Sub

#End Region

    End Class
End Namespace
