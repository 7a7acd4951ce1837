Namespace Business
    ''' <summary>
    ''' When the rows of a save are accepted: Accept, all at the end of the table;
    ''' AcceptAfterRowSaved (Defer), each row once it is saved.
    ''' </summary>
    Public Enum AcceptRowChangesOptions
        Accept = 0
        Defer = 1
        AcceptAfterRowSaved = Defer
    End Enum
End Namespace
