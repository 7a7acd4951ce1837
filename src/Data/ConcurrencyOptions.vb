Namespace Data

    ''' <summary>
    ''' How an update or delete makes sure the server row is still the one the local row was read from.
    ''' </summary>
    Public Enum ConcurrencyTypeOptions
        ''' <summary>No check: the row is found by its primary key only.</summary>
        None = 0
        ''' <summary>The same as None.</summary>
        Off = None
        ''' <summary>Every written field must still hold its original value on the server.</summary>
        OptimisticAllFields = 1
        ''' <summary>
        ''' The row version column (RowVersionOrTimestampColumn), which the server changes on each write,
        ''' must still hold the local value. A NULL local value skips the check.
        ''' </summary>
        OptimisticRowVersion = 2
        ''' <summary>The same as OptimisticRowVersion: timestamp is SQL Server's older name for rowversion.</summary>
        OptimisticTimestamp = OptimisticRowVersion
    End Enum

    ''' <summary>
    ''' The answer to a concurrency conflict, given to the data source by its concurrency callback.
    ''' </summary>
    Public Enum ConcurrencyExceptionHandlingOptions
        ''' <summary>Do not write the row; it keeps a row error.</summary>
        Cancel
        ''' <summary>The row has been brought into line with the server: write it again.</summary>
        ResaveLocalData
        ''' <summary>Keep what the server has and do not write the row.</summary>
        AcceptServerData
    End Enum

End Namespace
