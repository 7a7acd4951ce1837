Namespace Business
    ''' <summary>
    ''' Where a navigation ended.
    ''' </summary>
    Public Enum BusinessNavigatedPosition
        None = 0
        First = 1
        Last = 2
        Middle = 3
        ''' <summary>
        ''' Neither is an alias of Middle, both equal 3, so comparing positions cannot tell which
        ''' name was used.
        ''' </summary>
        Neither = Middle
        Both = 4
        Empty = 5
        NavigationError = 6
        RecordFocusChanged = 7
    End Enum
End Namespace
