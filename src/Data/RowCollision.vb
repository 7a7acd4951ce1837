Namespace Data
    ''' <summary>
    ''' Whether the server still holds the row a collision was found on.
    ''' </summary>
    Public Enum ServerRowStateOptions
        Exists
        NotExists
    End Enum

    ''' <summary>
    ''' A row whose save met a concurrency collision: its key, the state of the row on the server
    ''' and locally, and the fields whose server values differ from both local versions.
    ''' </summary>
    Public Class RowCollision

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        Public Sub New(ByVal PrimaryKey As Business.PrimaryKeyValue, ByVal ServerRowState As ServerRowStateOptions, ByVal LocalRowState As DataRowState, ByVal FieldCollisions As FieldCollisionCollection)
            _PrimaryKey = PrimaryKey
            _ServerRowState = ServerRowState
            _LocalRowState = LocalRowState
            _FieldCollisions = FieldCollisions
        End Sub

        ''' <summary>
        ''' Gets the primary key of the row.
        ''' </summary>
        Public ReadOnly Property PrimaryKey() As Business.PrimaryKeyValue
            Get
                Return _PrimaryKey
            End Get
        End Property
        Private _PrimaryKey As Business.PrimaryKeyValue

        ''' <summary>
        ''' Gets whether the row still exists on the server.
        ''' </summary>
        Public ReadOnly Property ServerRowState() As ServerRowStateOptions
            Get
                Return _ServerRowState
            End Get
        End Property
        Private _ServerRowState As ServerRowStateOptions

        ''' <summary>
        ''' Gets the state of the local row (Modified or Deleted).
        ''' </summary>
        Public ReadOnly Property LocalRowState() As DataRowState
            Get
                Return _LocalRowState
            End Get
        End Property
        Private _LocalRowState As DataRowState

        ''' <summary>
        ''' Gets the fields in collision.
        ''' </summary>
        Public ReadOnly Property FieldCollisions() As FieldCollisionCollection
            Get
                Return _FieldCollisions
            End Get
        End Property
        Private _FieldCollisions As FieldCollisionCollection
    End Class
End Namespace
