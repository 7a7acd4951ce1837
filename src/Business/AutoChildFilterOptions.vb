Namespace Business
    ''' <summary>
    ''' How a parent filters its child business objects: not at all (Off), to the parent's current
    ''' row as it moves (RecordFocus), or to all rows the parent shows (AllSelected).
    ''' </summary>
    Public Enum AutoChildFilterOptions
        None = 0
        Off = None
        NoAutoFilter = None
        RecordFocus = 1
        AutoFilterOnNavigate = RecordFocus
        OnCurrentRowChanged = RecordFocus
        AllSelected = 2
    End Enum
End Namespace
