Namespace Business
    ''' <summary>
    ''' The editing state of a business object or a form. The names of the not-editing state are
    ''' one value.
    ''' </summary>
    Public Enum BusinessEditingState
        None = 0
        NotEditing = None
        Unchanged = None
        NoBusinessObject = None
        Add = 1
        Edit = 2
    End Enum
End Namespace
