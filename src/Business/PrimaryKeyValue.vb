Namespace Business
    ''' <summary>
    ''' The primary key of one row: one value per primary key field, in the order of
    ''' PrimaryKeyFields. Two keys are equal when all their values are equal.
    ''' </summary>
    Public Class PrimaryKeyValue

        ''' <summary>
        ''' Creates a key holding the given values.
        ''' </summary>
        Public Sub New(ByVal Values As Object())
            _Values = Values
        End Sub

        ''' <summary>
        ''' Creates a key with FieldCount empty values, to be filled by index.
        ''' </summary>
        Public Sub New(ByVal FieldCount As Integer)
            _Values = New Object(FieldCount - 1) {}
        End Sub

        ''' <summary>
        ''' Gets or sets the value of the key field at Index.
        ''' </summary>
        Default Public Property Item(ByVal Index As Integer) As Object
            Get
                Return _Values(Index)
            End Get
            Set(ByVal value As Object)
                _Values(Index) = value
            End Set
        End Property
        Private _Values As Object()

        ''' <summary>
        ''' Returns the key values.
        ''' </summary>
        Public Function GetValues() As Object()
            Return _Values
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As PrimaryKeyValue = TryCast(obj, PrimaryKeyValue)
            If other Is Nothing OrElse other._Values.Length <> _Values.Length Then
                Return False
            End If
            For index As Integer = 0 To _Values.Length - 1
                If Not Object.Equals(_Values(index), other._Values(index)) Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim hash As Integer = 17
            For Each value As Object In _Values
                hash = hash * 31 + If(value Is Nothing, 0, value.GetHashCode())
            Next
            Return hash
        End Function
    End Class
End Namespace
