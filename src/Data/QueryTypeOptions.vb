Namespace Data

    ''' <summary>
    ''' The kind of statement a QueryInformation describes.
    ''' </summary>
    Public Enum QueryTypeOptions
        ''' <summary>Read rows.</summary>
        [Select]
        ''' <summary>Insert one row.</summary>
        Insert
        ''' <summary>Update one row.</summary>
        Update
        ''' <summary>Delete one row, or the rows its WhereStatements name.</summary>
        Delete
    End Enum

End Namespace
