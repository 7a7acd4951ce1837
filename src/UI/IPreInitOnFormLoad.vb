Namespace UI
    ''' <summary>
    ''' An object that the form initializes before the objects implementing IInitOnFormLoad; it
    ''' must implement IInitOnFormLoad as well.
    ''' </summary>
    Public Interface IPreInitOnFormLoad
    End Interface
End Namespace
