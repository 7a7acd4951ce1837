Namespace Data
    ''' <summary>
    ''' Event arguments for a concurrency collision met while saving a row. A handler sets
    ''' ResaveRecord to save the local values again (taking the server value of each field
    ''' collision marked AcceptServerData); left False, the row's save is cancelled.
    ''' </summary>
    Public Class ConcurrencyExceptionEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        Public Sub New(ByVal Collision As RowCollision)
            _Collision = Collision
        End Sub

        ''' <summary>
        ''' Gets the collision of the row.
        ''' </summary>
        Public ReadOnly Property Collision() As RowCollision
            Get
                Return _Collision
            End Get
        End Property
        Private _Collision As RowCollision

        ''' <summary>
        ''' Gets or sets whether the row is saved again.
        ''' </summary>
        Public Property ResaveRecord() As Boolean
    End Class
End Namespace
