Imports VelmeNex.StrataFrame.Business

''' <summary>
''' Navigation over rows a business object added itself, so no data source is needed.
''' </summary>
Public Class InMemoryNavigationTests

    Private Class ItemsBO
        Inherits BusinessLayer

        Public Overrides ReadOnly Property TableName As String
            Get
                Return "Items"
            End Get
        End Property

        Public Overrides ReadOnly Property PrimaryKeyFields As String()
            Get
                Return New String() {"item_pk"}
            End Get
        End Property

        Protected Overrides Function CreateTableSchema() As DataColumn()
            Return New DataColumn() {New DataColumn("item_pk", GetType(Integer)), New DataColumn("item_name", GetType(String))}
        End Function
    End Class

    <Fact>
    Public Sub NavigatesAddedRowsWithEventsCancelAndStopsAtTheLastRow()
        Dim bo As New ItemsBO With {.AllowNullValuesOnNewRow = True}
        Dim positions As New List(Of BusinessNavigatedPosition)
        Dim cancel As Boolean = False
        For index As Integer = 1 To 3
            Assert.True(bo.NewRow())
        Next
        AddHandler bo.Navigated, Sub(e) positions.Add(e.NavigatedPosition)
        AddHandler bo.Navigating, Sub(e) e.Cancel = cancel

        Assert.True(bo.Navigate(BusinessNavigationDirection.First))
        Assert.True(bo.Navigate(BusinessNavigationDirection.Next))
        Assert.Equal(-2, bo.CurrentRow("item_pk"))
        Assert.True(bo.NavigateToPrimaryKey(-3))
        Assert.False(bo.Navigate(BusinessNavigationDirection.Next))
        Assert.Equal(2, bo.CurrentRowIndex)

        cancel = True
        Assert.False(bo.Navigate(BusinessNavigationDirection.Prior))
        Assert.Equal(2, bo.CurrentRowIndex)
        Assert.Equal(New BusinessNavigatedPosition() {BusinessNavigatedPosition.First, BusinessNavigatedPosition.Middle,
                     BusinessNavigatedPosition.Last, BusinessNavigatedPosition.NavigationError}, positions.ToArray())
    End Sub

End Class
