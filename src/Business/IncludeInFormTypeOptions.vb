Namespace Business
    ''' <summary>
    ''' Which business objects a form action includes: all, those whose IncludeInForm flag is set
    ''' (NotAll), or only the primary one.
    ''' </summary>
    Public Enum IncludeInFormTypeOptions
        PrimaryOnly = 0
        All = 1
        NotAll = 2
    End Enum
End Namespace
