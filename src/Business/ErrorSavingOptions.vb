Namespace Business
    ''' <summary>
    ''' How a save goes on after a row fails.
    ''' </summary>
    Public Enum ErrorSavingOptions
        FailOnError = 0
        ContinueOnError = 1
        FireExceptions = 2
    End Enum
End Namespace
