Imports VelmeNex.StrataFrame.Business

' Windows Forms and the shared stand-in tables must not be used by two tests at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Two business objects as an application writes them, for the tables Customers and Orders
''' (an order belongs to a customer), and the SQL that creates and fills those tables on the stand-in.
''' </summary>
Public Module Fixtures

    ''' <summary>
    ''' Registers the stand-in as the default data source and creates Customers (Ann, Bob, Cid) and
    ''' Orders (two for Ann, one for Bob) afresh.
    ''' </summary>
    Public Sub CreateTables()
        ' The data source is registered only when none exists under the default key, so the
        ' constructions that run before each test register it once and then reuse it.
        If Not VelmeNex.StrataFrame.Data.DataBasics.DataSources.ContainsKey("") Then StandIn.Register("")
        ' The tables are dropped and recreated, not just emptied, so AUTO_INCREMENT keys start
        ' again at 1. Customers get Ann 1, Bob 2 and Cid 3; Cid's city is NULL. The orders get
        ' keys 1 to 3, with Pen and Ink on customer 1 and Cup on customer 2. Orders is dropped
        ' before Customers because it holds customer keys. cust_Photo exists in the table, but no
        ' rows fill it and the field list leaves it out.
        StandIn.Run("DROP TABLE IF EXISTS Orders", "DROP TABLE IF EXISTS Customers",
            "CREATE TABLE Customers (cust_pk INT AUTO_INCREMENT PRIMARY KEY, cust_Name NVARCHAR(50) NOT NULL, cust_City NVARCHAR(50) NULL, cust_Photo LONGBLOB NULL)",
            "CREATE TABLE Orders (ord_pk INT AUTO_INCREMENT PRIMARY KEY, ord_cust_pk INT NOT NULL, ord_Item NVARCHAR(50) NOT NULL)",
            "INSERT INTO Customers (cust_Name, cust_City) VALUES ('Ann', 'Oslo'), ('Bob', 'Rome'), ('Cid', NULL)",
            "INSERT INTO Orders (ord_cust_pk, ord_Item) VALUES (1, 'Pen'), (1, 'Ink'), (2, 'Cup')")
    End Sub

End Module

''' <summary>
''' The Customers table.
''' </summary>
<Serializable()>
Public Class CustomersBO
    Inherits BusinessLayer

    ''' <summary>
    ''' The descriptors are Shared, so every CustomersBO instance uses one dictionary. TableBO
    ''' instead gives each instance its own.
    ''' </summary>
    Private Shared ReadOnly _Descriptors As New PropertyDescriptorDictionary()
    ''' <summary>
    ''' Fields are listed in column order. cust_Photo is absent, so any query built from
    ''' AllFieldsList never asks for the LONGBLOB column.
    ''' </summary>
    Private Shared ReadOnly _Fields As New List(Of String) From {"cust_pk", "cust_Name", "cust_City"}
    ''' <summary>
    ''' Each field listed in _Fields needs an entry here and in the two dictionaries below, with the
    ''' same names.
    ''' </summary>
    Private Shared ReadOnly _DbTypes As New Dictionary(Of String, DbType) From {
        {"cust_pk", DbType.Int32}, {"cust_Name", DbType.String}, {"cust_City", DbType.String}}
    ''' <summary>
    ''' The lengths are 4 for the INT key and 50 to match NVARCHAR(50).
    ''' </summary>
    Private Shared ReadOnly _Lengths As New Dictionary(Of String, Integer) From {{"cust_pk", 4}, {"cust_Name", 50}, {"cust_City", 50}}
    ''' <summary>
    ''' The SqlDbType values are stored widened to Integer, because FieldNativeDbTypes is typed as a
    ''' dictionary of Integer.
    ''' </summary>
    Private Shared ReadOnly _NativeTypes As New Dictionary(Of String, Integer) From {
        {"cust_pk", SqlDbType.Int}, {"cust_Name", SqlDbType.NVarChar}, {"cust_City", SqlDbType.NVarChar}}

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "Customers"
        End Get
    End Property

    Public Overrides ReadOnly Property TableSchema As String
        Get
            Return "dbo"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKeyFields As String()
        Get
            ' A new array is built on each call, so callers can't change the key list.
            Return New String() {"cust_pk"}
        End Get
    End Property

    Public Overrides ReadOnly Property AllFieldsList As List(Of String)
        Get
            ' This returns the shared list itself, so any change a caller makes to it affects
            ' every CustomersBO.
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

    Public Overrides ReadOnly Property FieldPermissionKeys As Dictionary(Of String, String)
        Get
            ' An empty dictionary means no field has a permission key. A new one is returned on
            ' each call.
            Return New Dictionary(Of String, String)
        End Get
    End Property

    Protected Overrides ReadOnly Property PropertyDescriptors As PropertyDescriptorDictionary
        Get
            Return _Descriptors
        End Get
    End Property

    Protected Overrides Function CreateTableSchema() As DataColumn()
        ' The column names and order match _Fields, and cust_pk is typed Integer to agree with
        ' DbType.Int32.
        Return New DataColumn() {New DataColumn("cust_pk", GetType(Integer)), New DataColumn("cust_Name", GetType(String)),
                                 New DataColumn("cust_City", GetType(String))}
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Deserialization calls this constructor because the class is Serializable. It passes the
    ''' stored state to BusinessLayer.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Property cust_pk As Integer
        Get
            Return CInt(CurrentRow("cust_pk"))
        End Get
        Set(value As Integer)
            ' Setting the property changes only the current in-memory row. Nothing reaches the
            ' table until Save.
            CurrentRow("cust_pk") = value
        End Set
    End Property

    <System.ComponentModel.Description("Customer Name")>
    Public Property cust_Name As String
        Get
            Return CStr(CurrentRow("cust_Name"))
        End Get
        Set(value As String)
            CurrentRow("cust_Name") = value
        End Set
    End Property

    Public Property cust_City As String
        Get
            ' A NULL city reads as "". The Item test relies on this. Writing "" back stores an
            ' empty string, not NULL.
            Return If(IsDBNull(CurrentRow("cust_City")), "", CStr(CurrentRow("cust_City")))
        End Get
        Set(value As String)
            CurrentRow("cust_City") = value
        End Set
    End Property

End Class

''' <summary>
''' The Orders table; each order belongs to a customer through ord_cust_pk.
''' </summary>
Public Class OrdersBO
    Inherits TableBO

    Public Sub New()
        ' The first name is the primary key. ord_cust_pk also ends in _pk, so TableBO types it as
        ' INT like the key.
        MyBase.New("Orders", "ord_pk", "ord_cust_pk", "ord_Item")
    End Sub

    Public Property ord_pk As Integer
        Get
            Return CInt(CurrentRow("ord_pk"))
        End Get
        Set(value As Integer)
            CurrentRow("ord_pk") = value
        End Set
    End Property

    Public Property ord_cust_pk As Integer
        Get
            ' For an order added under an unsaved customer this returns that customer's unsaved
            ' key, which the tests expect to be -1.
            Return CInt(CurrentRow("ord_cust_pk"))
        End Get
        Set(value As Integer)
            CurrentRow("ord_cust_pk") = value
        End Set
    End Property

    Public Property ord_Item As String
        Get
            Return CStr(CurrentRow("ord_Item"))
        End Get
        Set(value As String)
            CurrentRow("ord_Item") = value
        End Set
    End Property

End Class

''' <summary>
''' What the tests' plainer business objects share: the key first, the fields ending in _pk are INT and the
''' others NVARCHAR(50).
''' </summary>
Public MustInherit Class TableBO
    Inherits BusinessLayer

    Private ReadOnly _Table As String
    Private ReadOnly _Fields As List(Of String)
    ''' <summary>
    ''' These descriptors are per instance, unlike the Shared dictionary in CustomersBO.
    ''' </summary>
    Private ReadOnly _Descriptors As New PropertyDescriptorDictionary()

    ''' <summary>
    ''' The fields are copied into a new list, so the caller's array is not kept. The key must come
    ''' first, because PrimaryKeyFields returns Fields(0), and an empty field list would fail there.
    ''' </summary>
    Protected Sub New(ByVal Table As String, ByVal ParamArray Fields() As String)
        _Table = Table
        _Fields = New List(Of String)(Fields)
    End Sub

    Private Function IsKey(ByVal Field As String) As Boolean
        ' The check is a case-sensitive suffix test, so foreign keys such as ord_cust_pk and
        ' enr_stu_pk count as keys too and get INT types.
        Return Field.EndsWith("_pk")
    End Function

    Public Overrides ReadOnly Property TableName As String
        Get
            Return _Table
        End Get
    End Property

    Public Overrides ReadOnly Property TableSchema As String
        Get
            Return "dbo"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKeyFields As String()
        Get
            Return New String() {_Fields(0)}
        End Get
    End Property

    Public Overrides ReadOnly Property AllFieldsList As List(Of String)
        Get
            Return _Fields
        End Get
    End Property

    Public Overrides ReadOnly Property FieldDbTypes As Dictionary(Of String, DbType)
        Get
            ' The dictionary is rebuilt on each call from the same rule. ToDictionary throws if a
            ' field name is given twice.
            Return _Fields.ToDictionary(Function(Field) Field, Function(Field) If(IsKey(Field), DbType.Int32, DbType.String))
        End Get
    End Property

    Public Overrides ReadOnly Property FieldLengths As Dictionary(Of String, Integer)
        Get
            ' This gives 4 for INT key fields and 50 to match NVARCHAR(50), the same values
            ' CustomersBO spells out by hand.
            Return _Fields.ToDictionary(Function(Field) Field, Function(Field) If(IsKey(Field), 4, 50))
        End Get
    End Property

    Public Overrides ReadOnly Property FieldNativeDbTypes As Dictionary(Of String, Integer)
        Get
            ' The If yields a SqlDbType, and CInt converts it to the Integer value the dictionary
            ' holds.
            Return _Fields.ToDictionary(Function(Field) Field, Function(Field) CInt(If(IsKey(Field), SqlDbType.Int, SqlDbType.NVarChar)))
        End Get
    End Property

    Public Overrides ReadOnly Property FieldPermissionKeys As Dictionary(Of String, String)
        Get
            Return New Dictionary(Of String, String)
        End Get
    End Property

    Protected Overrides ReadOnly Property PropertyDescriptors As PropertyDescriptorDictionary
        Get
            Return _Descriptors
        End Get
    End Property

    Protected Overrides Function CreateTableSchema() As DataColumn()
        ' Columns follow _Fields order and the same _pk rule, so CreateTableSchema, FieldDbTypes
        ' and the lengths always agree.
        Return _Fields.Select(Function(Field) New DataColumn(Field, If(IsKey(Field), GetType(Integer), GetType(String)))).ToArray()
    End Function

End Class
