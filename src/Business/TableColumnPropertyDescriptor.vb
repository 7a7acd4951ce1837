Namespace Business
    ''' <summary>
    ''' The descriptor of a column of the business object's current table that has no property of
    ''' its own; it reads and writes the current row.
    ''' </summary>
    Public Class TableColumnPropertyDescriptor
        Inherits FieldPropertyDescriptor

        Private _ComponentType As Type

        ''' <summary>
        ''' Creates a descriptor for the column.
        ''' </summary>
        Public Sub New(ByVal ColumnName As String, ByVal ComponentType As Type, ByVal ColumnType As Type)
            MyBase.New(ColumnName, ColumnType)
            _ComponentType = ComponentType
        End Sub

        Public Overrides ReadOnly Property ComponentType() As Type
            Get
                Return _ComponentType
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return DirectCast(component, BusinessLayer).CurrentRow(Name)
        End Function

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            If Not Object.Equals(Me.GetValue(component), If(value, DBNull.Value)) Then DirectCast(component, BusinessLayer).CurrentRow(Name) = If(value, DBNull.Value)
        End Sub
    End Class
End Namespace
