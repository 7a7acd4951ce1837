Namespace Data
    ''' <summary>
    ''' A field whose server value differs from both its original and its current local value.
    ''' </summary>
    Public Class FieldCollision

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        Public Sub New(ByVal FieldName As String, ByVal FieldDescription As String, ByVal ServerValue As Object, ByVal LocalValue As Object)
            _FieldName = FieldName
            _FieldDescription = FieldDescription
            _ServerValue = ServerValue
            _LocalValue = LocalValue
        End Sub

        ''' <summary>
        ''' Gets the name of the field.
        ''' </summary>
        Public ReadOnly Property FieldName() As String
            Get
                Return _FieldName
            End Get
        End Property
        Private _FieldName As String

        ''' <summary>
        ''' Gets the description of the field, for showing the collision to a user.
        ''' </summary>
        Public ReadOnly Property FieldDescription() As String
            Get
                Return _FieldDescription
            End Get
        End Property
        Private _FieldDescription As String

        ''' <summary>
        ''' Gets the value on the server.
        ''' </summary>
        Public ReadOnly Property ServerValue() As Object
            Get
                Return _ServerValue
            End Get
        End Property
        Private _ServerValue As Object

        ''' <summary>
        ''' Gets the current local value.
        ''' </summary>
        Public ReadOnly Property LocalValue() As Object
            Get
                Return _LocalValue
            End Get
        End Property
        Private _LocalValue As Object

        ''' <summary>
        ''' Gets or sets whether the server value replaces the local value when the row is saved
        ''' again.
        ''' </summary>
        Public Property AcceptServerData() As Boolean
    End Class

    ''' <summary>
    ''' The field collisions of one row.
    ''' </summary>
    Public Class FieldCollisionCollection
        Inherits System.Collections.ObjectModel.Collection(Of FieldCollision)
    End Class
End Namespace
