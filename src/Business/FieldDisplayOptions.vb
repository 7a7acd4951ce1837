Namespace Business
    ''' <summary>
    ''' How a blocked field is shown.
    ''' </summary>
    Public Enum FieldDisplayOptions
        Hidden = 0
    End Enum
End Namespace
