Namespace Business
    ''' <summary>
    ''' The answer to saving unsaved changes when a form closes.
    ''' </summary>
    Public Enum ExitStatus
        ExitStatusFail = 0
        Save = 1
        Quit = 2
        Cancel = 3
    End Enum
End Namespace
