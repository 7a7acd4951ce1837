Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Data

''' <summary>
''' The business object of the Contacts table.
''' </summary>
Public Class ContactsBO
    Inherits BusinessLayer

    ''' <summary>
    ''' Each name must equal a column name and the name of a typed property below, because
    ''' BuildDescriptors looks the property up by this string and the getters read CurrentRow by it.
    ''' </summary>
    Private Shared ReadOnly _Fields As New List(Of String) From {"con_pk", "con_Name", "con_City"}
    ''' <summary>
    ''' Shared fields are initialized in declaration order, so _Fields must stay declared above this
    ''' line; otherwise BuildDescriptors would loop over a list that is still Nothing.
    ''' </summary>
    Private Shared ReadOnly _Descriptors As PropertyDescriptorDictionary = BuildDescriptors()
    Private Shared ReadOnly _DbTypes As New Dictionary(Of String, DbType) From {
        {"con_pk", DbType.Int32}, {"con_Name", DbType.String}, {"con_City", DbType.String}}
    ''' <summary>
    ''' The 4 for con_pk is the byte size of Int32; the 50s match the NVARCHAR(50) columns that Main
    ''' creates.
    ''' </summary>
    Private Shared ReadOnly _Lengths As New Dictionary(Of String, Integer) From {{"con_pk", 4}, {"con_Name", 50}, {"con_City", 50}}
    ''' <summary>
    ''' SqlDbType values are kept as Integer; CreateBlobSelect and CreateBlobUpdate assign the entry
    ''' for each key field to the parameter's SqlDbType, so con_pk is sent as Int.
    ''' </summary>
    Private Shared ReadOnly _NativeTypes As New Dictionary(Of String, Integer) From {
        {"con_pk", SqlDbType.Int}, {"con_Name", SqlDbType.NVarChar}, {"con_City", SqlDbType.NVarChar}}

    ''' <summary>
    ''' One descriptor a field, through its typed property: controls bind through these.
    ''' </summary>
    Private Shared Function BuildDescriptors() As PropertyDescriptorDictionary
        Dim Descriptors As New PropertyDescriptorDictionary()
        For Each Field As String In _Fields
            ' The property is looked up once, when the type is initialized, and every ContactsBO
            ' shares the resulting descriptor.
            Descriptors.Add(Field, New ReflectionPropertyDescriptor(GetType(ContactsBO).GetProperty(Field)))
        Next
        Return Descriptors
    End Function

    ''' <summary>
    ''' Fills the object with every contact, ordered as stored.
    ''' </summary>
    Public Sub FillAll()
        ' There is no filter, so the query returns every row of dbo.Contacts.
        Dim Info As New QueryInformation With {.QueryType = QueryTypeOptions.Select, .TableSchema = TableSchema, .TableName = TableName}
        ' Every field is selected, in _Fields order.
        Info.Fields.AddRange(AllFieldsList)
        FillDataTable(Info)
    End Sub

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "Contacts"
        End Get
    End Property

    Public Overrides ReadOnly Property TableSchema As String
        Get
            Return "dbo"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKeyFields As String()
        Get
            Return New String() {"con_pk"}
        End Get
    End Property

    ''' <summary>
    ''' This is the shared list, not a copy, so a change made through it affects every ContactsBO.
    ''' </summary>
    Public Overrides ReadOnly Property AllFieldsList As List(Of String)
        Get
            Return _Fields
        End Get
    End Property

    Public Overrides ReadOnly Property FieldDbTypes As Dictionary(Of String, DbType)
        Get
            Return _DbTypes
        End Get
    End Property

    Public Overrides ReadOnly Property FieldLengths As Dictionary(Of String, Integer)
        Get
            Return _Lengths
        End Get
    End Property

    Public Overrides ReadOnly Property FieldNativeDbTypes As Dictionary(Of String, Integer)
        Get
            Return _NativeTypes
        End Get
    End Property

    ''' <summary>
    ''' A new empty dictionary on each call means no field has a permission key.
    ''' </summary>
    Public Overrides ReadOnly Property FieldPermissionKeys As Dictionary(Of String, String)
        Get
            Return New Dictionary(Of String, String)
        End Get
    End Property

    ''' <summary>
    ''' At run time ICustomTypeDescriptor_GetProperties returns these descriptors, so bound controls
    ''' see exactly the three fields.
    ''' </summary>
    Protected Overrides ReadOnly Property PropertyDescriptors As PropertyDescriptorDictionary
        Get
            Return _Descriptors
        End Get
    End Property

    Protected Overrides Function CreateTableSchema() As DataColumn()
        ' The column names and types must stay in step with _Fields and _DbTypes.
        Return New DataColumn() {New DataColumn("con_pk", GetType(Integer)), New DataColumn("con_Name", GetType(String)),
                                 New DataColumn("con_City", GetType(String))}
    End Function

    ''' <summary>
    ''' The contact's key, given by the database.
    ''' </summary>
    Public Property con_pk As Integer
        Get
            ' CurrentRow is the row at the current index; CInt throws InvalidCastException when
            ' the column holds DBNull.
            Return CInt(CurrentRow("con_pk"))
        End Get
        Set(ByVal value As Integer)
            CurrentRow("con_pk") = value
        End Set
    End Property

    ''' <summary>
    ''' The contact's name.
    ''' </summary>
    <System.ComponentModel.Description("Name")>
    Public Property con_Name As String
        Get
            ' CStr throws InvalidCastException on DBNull, and Main creates the column NOT NULL.
            Return CStr(CurrentRow("con_Name"))
        End Get
        Set(ByVal value As String)
            CurrentRow("con_Name") = value
        End Set
    End Property

    ''' <summary>
    ''' The contact's city.
    ''' </summary>
    <System.ComponentModel.Description("City")>
    Public Property con_City As String
        Get
            Return CStr(CurrentRow("con_City"))
        End Get
        Set(ByVal value As String)
            CurrentRow("con_City") = value
        End Set
    End Property

End Class
