Namespace UI.Base
    ''' <summary>
    ''' Determines whether a list control populates itself when its form loads.
    ''' </summary>
    Public Enum PopulateOnLoadOptions
        None
    End Enum
End Namespace
