Namespace Business
    ''' <summary>
    ''' A child business object registered with its parent, and the child's field that holds the
    ''' parent's key.
    ''' </summary>
    Friend Class ForeignKeyInfo

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        Public Sub New(ByVal BusinessObject As BusinessLayer, ByVal ForeignKeyField As String)
            _BusinessObject = BusinessObject
            _ForeignKeyField = ForeignKeyField
        End Sub

        ''' <summary>
        ''' Gets the child business object.
        ''' </summary>
        Public ReadOnly Property BusinessObject() As BusinessLayer
            Get
                Return _BusinessObject
            End Get
        End Property
        Private _BusinessObject As BusinessLayer

        ''' <summary>
        ''' Gets the child's foreign key field.
        ''' </summary>
        Public ReadOnly Property ForeignKeyField() As String
            Get
                Return _ForeignKeyField
            End Get
        End Property
        Private _ForeignKeyField As String
    End Class
End Namespace
