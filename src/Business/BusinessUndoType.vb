Namespace Business
    ''' <summary>
    ''' The rows an undo reverts; a form's Undo reverts all rows.
    ''' </summary>
    Public Enum BusinessUndoType
        CurrentRow = 0
        AllRows = 1
        Undo = AllRows
        AllPending = 2
    End Enum
End Namespace
