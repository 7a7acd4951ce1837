Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.UI

Public Class RulesTests

    <Fact>
    Public Sub BrokenRulesMergePerRowAndFieldAndCountPerRow()
        Dim Rules As New BrokenRulesCollection()
        ' Four rules fall on three row-and-field pairs. The two for row 0 "Name" share one entry.
        Rules.Add(New BrokenRule("Name", "Required", 0))
        Rules.Add(New BrokenRule("Name", "Too long", 0))
        Rules.Add(New BrokenRule("City", "Required", 0))
        Rules.Add(New BrokenRule("Name", "Required", 1))

        Assert.Equal(3, Rules.Count)
        ' Merged descriptions join in the order added, separated by vbCrLf.
        Assert.Equal("Required" & vbCrLf & "Too long", Rules(0, "Name").Description)
        ' Row 0 has two entries, Name and City; the merged Name counts once.
        Assert.Equal(2, Rules.CountByRowIndex(0))
        Assert.Single(Rules.ItemsByRowIndex(1))

        ' Clear with a row index removes only that row's rules; row 1's Name rule stays.
        Rules.Clear(0)
        Assert.Equal(0, Rules.CountByRowIndex(0))
        Assert.True(Rules.Contains(1, "Name"))
        Rules.Clear()
        Assert.Equal(0, Rules.Count)
    End Sub

    <Fact>
    Public Sub RequiredFieldsCollectionServesItsInterface()
        ' The collection is used through its interface. Only the indexer below needs the concrete
        ' type.
        Dim Fields As IRequiredFieldsCollection = New RequiredFieldsCollection()
        Fields.Add(New RequiredField() With {.FieldName = "Name", .FieldType = SqlDbType.NVarChar})
        Fields.Add(New RequiredField() With {.FieldName = "Age", .FieldType = SqlDbType.Int})

        ' ToArray keeps the order of adding: Name, then Age.
        Dim Items() As IRequiredField = Fields.ToArray()
        Assert.Equal({"Name", "Age"}, Items.Select(Function(f) f.FieldName).ToArray())
        Assert.Equal(SqlDbType.Int, DirectCast(Fields, RequiredFieldsCollection)(1).FieldType)
        Fields.Clear()
        Assert.Empty(Fields.ToArray())
    End Sub

    Private Class InitObject
        Implements IInitOnFormLoad
        Public Event ParentFormLoading As IInitOnFormLoad.ParentFormLoadingEventHandler Implements IInitOnFormLoad.ParentFormLoading
        Public Property Priority As Integer
        Public ReadOnly Property InitializationPriority As Integer Implements IInitOnFormLoad.InitializationPriority
            Get
                Return Priority
            End Get
        End Property
        Public Sub InitializeObject() Implements IInitOnFormLoad.InitializeObject
        End Sub
        Public Sub RaiseParentFormLoadingEvent() Implements IInitOnFormLoad.RaiseParentFormLoadingEvent
        End Sub
    End Class

    <Fact>
    Public Sub InitOnLoadObjectsSortByPriority()
        ' The extremes test ordering across the full Integer range. A difference of
        ' Integer.MaxValue and Integer.MinValue would overflow.
        Dim Objects As New List(Of IInitOnFormLoad) From {
            New InitObject With {.Priority = Integer.MaxValue},
            New InitObject With {.Priority = 5},
            New InitObject With {.Priority = Integer.MinValue}}
        Objects.Sort(New LoadPriorityComparer())
        ' The comparer sorts ascending, lowest priority number first.
        Assert.Equal({Integer.MinValue, 5, Integer.MaxValue}, Objects.Select(Function(o) o.InitializationPriority).ToArray())
    End Sub

End Class
