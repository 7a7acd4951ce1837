Namespace Business
    ''' <summary>
    ''' A collection of the fields that must hold a value before a business object saves.
    ''' </summary>
    Public Interface IRequiredFieldsCollection
        Sub Add(ByVal Item As IRequiredField)
        Sub Clear()
        Function ToArray() As IRequiredField()
    End Interface
End Namespace
