Namespace Business
    ''' <summary>
    ''' The link from a child business object to its parent: the parent's key fields and the
    ''' child's foreign key fields, paired by position.
    ''' </summary>
    Public Interface IBusinessParentRelationship
        Property ParentBusinessObjectType() As String
        Property ParentPrimaryKeyField() As String()
        Property ForeignKeyField() As String()
        Function Clone() As IBusinessParentRelationship
    End Interface
End Namespace
