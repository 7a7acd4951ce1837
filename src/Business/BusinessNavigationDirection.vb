Namespace Business
    ''' <summary>
    ''' The direction of a navigation; the business object's and the form's names are one value.
    ''' </summary>
    Public Enum BusinessNavigationDirection
        First = 0
        Last = 1
        [Next] = 2
        MoveNext = [Next]
        Prior = 3
        MovePrevious = Prior
        Absolute = 4
        AbsolutePosition = Absolute
        PrimaryKey = 5
        ByPrimaryKey = PrimaryKey
    End Enum
End Namespace
