Namespace Business
    Public Class RequiredFieldsCollection : Inherits CollectionBase : Implements IRequiredFieldsCollection

        Public Sub Add(ByVal Item As IRequiredField)

            InnerList.Add(Item)

        End Sub

        Public Sub Remove(ByVal Item As RequiredField)
            InnerList.Remove(Item)
        End Sub

        Public Function Contains(ByVal Item As RequiredField) As Boolean
            Return InnerList.Contains(Item)
        End Function

        Default Public Property Item(ByVal Index As Integer) As RequiredField
            Get
                ' Index must be from 0 to Count - 1, or the inner list throws
                ' ArgumentOutOfRangeException.
                Return DirectCast(InnerList(Index), RequiredField)
            End Get
            Set(ByVal Value As RequiredField)
                InnerList(Index) = Value
            End Set
        End Property

        Public Sub AddRange(ByVal Items() As RequiredField)
            InnerList.AddRange(Items)
        End Sub

        Public Function GetValues() As RequiredField()

            ' get all current rows in collection into a 
            ' typed array of RequiredField
            Dim arr(InnerList.Count - 1) As RequiredField
            InnerList.CopyTo(0, arr, 0, InnerList.Count)
            Return arr

        End Function

        Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
            MyBase.OnInsert(index, value)
        End Sub

        Public Function ToArray() As IRequiredField() Implements IRequiredFieldsCollection.ToArray

            Dim field As RequiredField
            Dim fields As New List(Of RequiredField)

            ' Each entry is converted to RequiredField, so anything stored through Add must be a
            ' RequiredField for this loop to succeed.
            For Each field In List
                fields.Add(field)
            Next

            Return fields.ToArray

        End Function

        Public Sub Clear() Implements IRequiredFieldsCollection.Clear

            InnerList.Clear()

        End Sub
    End Class
End Namespace
