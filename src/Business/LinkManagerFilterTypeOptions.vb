Namespace Business
    ''' <summary>
    ''' Which records of a table the link manager uses: none (the filter is cleared), only the
    ''' current record, or all records the table shows.
    ''' </summary>
    Public Enum LinkManagerFilterTypeOptions
        None = 0
        CurrentRecord = 1
        All = 2
    End Enum
End Namespace
