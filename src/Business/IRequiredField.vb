Namespace Business
    ''' <summary>
    ''' A field that must hold a value before a business object saves.
    ''' </summary>
    Public Interface IRequiredField
        Property FieldName() As String
        Property FieldType() As SqlDbType
    End Interface
End Namespace
