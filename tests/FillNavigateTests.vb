Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Data

''' <summary>
''' Filling CustomersBO and OrdersBO from the stand-in, reading their fields, and moving through
''' their rows.
''' </summary>
Public Class FillNavigateTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so every test starts from freshly
    ''' recreated tables: Ann, Bob and Cid with keys 1 to 3, and orders Pen and Ink for Ann and Cup
    ''' for Bob. The key 4 that the save test expects depends on this reset.
    ''' </summary>
    Public Sub New()
        Fixtures.CreateTables()
    End Sub

    ''' <summary>
    ''' All customers, as an application asks for them.
    ''' </summary>
    Private Shared Function AllCustomers() As CustomersBO
        Dim Customers As New CustomersBO()
        Dim Info As New QueryInformation With {.QueryType = QueryTypeOptions.Select, .TableSchema = "dbo", .TableName = "Customers"}
        ' The field list comes from AllFieldsList, which has cust_pk, cust_Name and cust_City but
        ' not the table's cust_Photo column.
        Info.Fields.AddRange(Customers.AllFieldsList)
        Customers.FillDataTable(Info)
        Return Customers
    End Function

    <Fact>
    Public Sub FillsByOneOrSeveralKeysAndReadsFieldsThroughPropertiesAndItem()
        Dim Customers As New CustomersBO()
        ' Only Bob matches key 2, so he is the current row that the property and the default Item
        ' read.
        Customers.FillByPrimaryKey(2)
        Assert.Equal(1, Customers.Count)
        Assert.Equal("Bob", Customers.cust_Name)
        Assert.Equal("Rome", Customers("cust_City"))

        ' This second fill replaces the object's rows rather than adding to them. Count is 2 (Ann
        ' and Cid), not 3.
        Customers.FillByPrimaryKey(1, 3)
        Assert.Equal(2, Customers.Count)
        ' SeekToPrimaryKey looks through the rows already loaded, Ann and Cid. It makes Cid
        ' current and returns True.
        Assert.True(Customers.SeekToPrimaryKey(3))
        Assert.Equal("Cid", Customers.cust_Name)
        ' Item reads through the typed property, which gives "" for a NULL city.
        Assert.Equal("", Customers.Item("cust_City"))

        ' GetByPrimaryKey hands the rows back and leaves the object's own rows alone.
        Dim Table As DataTable = Customers.GetByPrimaryKey(2)
        ' The returned DataTable holds only Bob. The object still has its two rows from the fill
        ' by keys 1 and 3.
        Assert.Equal("Bob", Table.Rows.Cast(Of DataRow)().Single()("cust_Name"))
        Assert.Equal(2, Customers.Count)

        ' AllCustomers builds a separate object, so it sees all three rows whatever the earlier
        ' fills did.
        Assert.Equal(3, AllCustomers().Count)
    End Sub

    <Fact>
    Public Sub FillsChildRowsByTheParentsKeys()
        ' No ParentBusinessObject is set, so the parent key values are passed in directly.
        ' ParentPrimaryKeyField cust_pk maps to ForeignKeyField ord_cust_pk.
        Dim Orders As New OrdersBO With {.ParentRelationship = New BusinessParentRelationship With {
            .ParentBusinessObjectType = GetType(CustomersBO).FullName, .ParentPrimaryKeyField = {"cust_pk"}, .ForeignKeyField = {"ord_cust_pk"}}}
        Orders.FillByParentPrimaryKey(1)
        ' Sorting descending gives Pen then Ink, whatever order the rows came back in.
        Assert.Equal({"Pen", "Ink"}, Orders.CurrentDataTable.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ord_Item"))).OrderByDescending(Function(s) s))
        ' Key 2 (Bob) owns Cup and key 3 (Cid) owns nothing, so exactly one order is loaded.
        Orders.FillByParentPrimaryKey(2, 3)
        Assert.Equal(1, Orders.Count)
        Assert.Equal("Cup", Orders.ord_Item)
        Assert.Equal(2, Orders.ord_cust_pk)
    End Sub

    <Fact>
    Public Sub ChildrenFollowANewParentRowAndTheKeyItsSaveGives()
        Dim Customers As CustomersBO = AllCustomers()
        Dim Orders As New OrdersBO With {.ParentBusinessObject = Customers, .ParentRelationship = New BusinessParentRelationship With {
            .ParentPrimaryKeyField = {"cust_pk"}, .ForeignKeyField = {"ord_cust_pk"}}}
        ' RecordFocus makes the orders shown follow the current customer. After AllCustomers that
        ' is Ann, hence two orders.
        Customers.ChildAutoFilterOption = AutoChildFilterOptions.RecordFocus
        Orders.FillByParent()
        Assert.Equal(2, Orders.Count)

        ' The new customer's new order is the one shown.
        Customers.NewRow()
        Customers.cust_Name = "Dan"
        ' The new order takes the new customer's key, which has no server value yet; the test
        ' expects -1. Only Dan's order is shown, so Count is 1.
        Orders.NewRow()
        Orders.ord_Item = "Mug"
        Assert.Equal(1, Orders.Count)
        Assert.Equal(-1, Orders.ord_cust_pk)

        ' The saved customer's key reaches the order, which stays shown.
        Assert.Equal(SaveUndoResult.Saved, Customers.Save())
        Assert.Equal(1, Orders.Count)
        ' The insert gives Dan the next AUTO_INCREMENT key after 1 to 3, which is 4. That key
        ' replaces -1 in the order.
        Assert.Equal(4, Orders.ord_cust_pk)
        Assert.Equal("Mug", Orders.ord_Item)
    End Sub

    <Fact>
    Public Sub NavigatesWithEventsAndCancelAndStaysOnTheLastRowPastIt()
        Dim Customers As CustomersBO = AllCustomers()
        Dim Asked As New List(Of BusinessNavigationDirection)
        Dim Reached As New List(Of BusinessNavigatedPosition)
        Dim Rows As New List(Of Integer)
        Dim CancelNext As Boolean = False
        ' Navigating records every direction asked for and cancels it when CancelNext is set.
        ' Navigated records the position and row index actually reached.
        AddHandler Customers.Navigating, Sub(e)
                                             Asked.Add(e.NavigationType)
                                             e.Cancel = CancelNext
                                         End Sub
        AddHandler Customers.Navigated, Sub(e)
                                            Reached.Add(e.NavigatedPosition)
                                            Rows.Add(e.CurrentRowIndex)
                                        End Sub

        ' Traced over rows 0 to 2: Last goes to 2 (Last), Prior to 1 (Middle), First to 0 (First),
        ' Next to 1 (Middle), Absolute 2 to 2 (Last), and key 1 to 0 (First).
        Assert.True(Customers.Navigate(BusinessNavigationDirection.Last))
        Assert.Equal("Cid", Customers.cust_Name)
        Assert.True(Customers.Navigate(BusinessNavigationDirection.Prior))
        Assert.True(Customers.Navigate(BusinessNavigationDirection.First))
        Assert.True(Customers.Navigate(BusinessNavigationDirection.Next))
        Assert.True(Customers.Navigate(BusinessNavigationDirection.Absolute, 2))
        Assert.True(Customers.NavigateToPrimaryKey(1))
        Assert.Equal("Ann", Customers.cust_Name)

        CancelNext = True
        ' A cancelled move still appears in Asked as its seventh entry. Navigated is not raised,
        ' so Reached and Rows keep six entries and the row stays at 0.
        Assert.False(Customers.Navigate(BusinessNavigationDirection.Next))
        Assert.Equal(0, Customers.CurrentRowIndex)
        Assert.Equal(New BusinessNavigationDirection() {BusinessNavigationDirection.Last, BusinessNavigationDirection.Prior, BusinessNavigationDirection.First,
                      BusinessNavigationDirection.Next, BusinessNavigationDirection.Absolute, BusinessNavigationDirection.PrimaryKey,
                      BusinessNavigationDirection.Next}, Asked.ToArray())
        Assert.Equal(New BusinessNavigatedPosition() {BusinessNavigatedPosition.Last, BusinessNavigatedPosition.Middle, BusinessNavigatedPosition.First,
                      BusinessNavigatedPosition.Middle, BusinessNavigatedPosition.Last, BusinessNavigatedPosition.First}, Reached.ToArray())
        Assert.Equal(New Integer() {2, 1, 0, 1, 2, 0}, Rows.ToArray())

        ' Going past the last row is refused: the row stays, and Navigated reports the error.
        CancelNext = False
        Customers.Navigate(BusinessNavigationDirection.Last)
        ' Next from the last row returns False and leaves Cid current. Navigated is still raised,
        ' with NavigationError and row index 2.
        Assert.False(Customers.Navigate(BusinessNavigationDirection.Next))
        Assert.Equal("Cid", Customers.cust_Name)
        Assert.Equal(BusinessNavigatedPosition.NavigationError, Reached.Last())
        Assert.Equal(2, Rows.Last())
    End Sub

    <Fact>
    Public Sub MovesAndSeeksWithoutNavigationEvents()
        Dim Customers As CustomersBO = AllCustomers()
        Dim Raised As Integer = 0
        ' Raised counts Navigated events, to show that the Move and Seek methods below raise none.
        AddHandler Customers.Navigated, Sub(e) Raised += 1

        Assert.True(Customers.MoveLast())
        Assert.Equal("Cid", Customers.cust_Name)
        Assert.False(Customers.MoveNext())
        Assert.True(Customers.MovePrevious())
        Assert.Equal("Bob", Customers.cust_Name)
        Assert.True(Customers.MoveFirst())
        Assert.False(Customers.MovePrevious())
        Assert.True(Customers.MoveNext())
        ' MoveAbsolute is zero-based, so with three rows index 3 fails and index 2 is the last
        ' row.
        Assert.False(Customers.MoveAbsolute(3))
        Assert.True(Customers.MoveAbsolute(2))
        Assert.True(Customers.SeekToPrimaryKey(2))
        Assert.Equal("Bob", Customers.cust_Name)
        ' A failed seek leaves the row where the previous seek put it: Bob, at index 1.
        Assert.False(Customers.SeekToPrimaryKey(99))
        Assert.Equal(1, Customers.CurrentRowIndex)
        Assert.Equal(0, Raised)
    End Sub

End Class
