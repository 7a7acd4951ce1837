Namespace Data
    ''' <summary>
    ''' The outcome of a save or undo. Names the data layer and the form use for the same outcome
    ''' share one value: NoChange is Saved, SaveCanceled is Cancel, SavePartiallySuccessful is
    ''' NotComplete.
    ''' </summary>
    Public Enum SaveUndoResult
        Saved = 0
        NoChange = Saved
        Cancel = 1
        SaveCanceled = Cancel
        BrokenRules = 2
        NotComplete = 3
        SavePartiallySuccessful = NotComplete
        BusinessExceptionSqlUndoError = 4
    End Enum
End Namespace
