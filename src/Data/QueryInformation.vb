Namespace Data

    ''' <summary>
    ''' Describes one statement for a data source: its kind, table, fields, keys, concurrency check and
    ''' WHERE conditions. The data source builds the SQL from it.
    ''' </summary>
    Public Class QueryInformation

        ''' <summary>Gets or sets the kind of statement.</summary>
        Public Property QueryType As QueryTypeOptions

        ''' <summary>Gets or sets the table name.</summary>
        Public Property TableName As String = ""

        ''' <summary>Gets or sets the table's schema; "" for none.</summary>
        Public Property TableSchema As String = ""

        ''' <summary>Gets or sets the Oracle sequence of the key; SQL Server sources do not use it.</summary>
        Public Property OracleSequenceName As String = ""

        ''' <summary>Gets or sets whether the business object asks for native database types to be converted.</summary>
        Public Property ShouldNativeDbTypesBeConverted As Boolean

        ''' <summary>Gets or sets whether an insert, update or delete calls StoredProcedureName.</summary>
        Public Property UseStoredProcedure As Boolean

        ''' <summary>Gets or sets the stored procedure for an insert, update or delete.</summary>
        Public Property StoredProcedureName As String = ""

        ''' <summary>Gets or sets the prefix of the stored procedure's parameter names, such as "@".</summary>
        Public Property StoredProcedureParameterPrefix As String = "@"

        ''' <summary>Gets or sets the concurrency check of an update or delete.</summary>
        Public Property ConcurrencyType As ConcurrencyTypeOptions

        ''' <summary>Gets the fields to select, insert or update (for a delete: those to compare).</summary>
        Public ReadOnly Property Fields As New List(Of String)

        ''' <summary>Gets the row version fields, which the server writes.</summary>
        Public ReadOnly Property RowVersionFields As New List(Of String)

        ''' <summary>Gets or sets the primary key fields.</summary>
        Public Property PrimaryKeyFields As String() = New String() {}

        ''' <summary>Gets or sets whether the server assigns the (single) primary key.</summary>
        Public Property PrimaryKeyFieldIsAutoInc As Boolean

        ''' <summary>Gets or sets whether the primary key may be changed.</summary>
        Public Property PrimaryKeyFieldIsUpdatable As Boolean

        ''' <summary>Gets or sets the DbType of each field.</summary>
        Public Property FieldDbTypes As New Dictionary(Of String, DbType)

        ''' <summary>Gets or sets the length of each field.</summary>
        Public Property FieldLengths As New Dictionary(Of String, Integer)

        ''' <summary>Gets or sets the native (SqlDbType) type of each field.</summary>
        Public Property FieldNativeDbTypes As New Dictionary(Of String, Integer)

        ''' <summary>Gets or sets whether the statement runs inside the transaction TransactionKey.</summary>
        Public Property IsTransactional As Boolean

        ''' <summary>Gets or sets the key of the transaction the statement runs in.</summary>
        Public Property TransactionKey As String = ""

        ''' <summary>Gets the WHERE conditions of a select, or of a delete instead of its key; all of them must hold.</summary>
        Public ReadOnly Property WhereStatements As New List(Of WhereStatement)

    End Class

End Namespace
