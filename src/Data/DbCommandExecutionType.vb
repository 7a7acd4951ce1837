Namespace Data

    ''' <summary>
    ''' What DbDataSourceItem.ExecuteStoredProcedure returns.
    ''' </summary>
    Public Enum DbCommandExecutionType
        ''' <summary>The number of rows affected.</summary>
        NonQuery
        ''' <summary>The first column of the first row.</summary>
        Scalar
        ''' <summary>The rows, as a DataTable.</summary>
        DataTable
    End Enum

End Namespace
