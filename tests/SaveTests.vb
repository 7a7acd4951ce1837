Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Data

''' <summary>
''' Add, edit, undo, delete and save through the business objects of the shared fixture, on the
''' SQL Server stand-in: events, keys, transactions, collisions, error modes and audit.
''' </summary>
Public Class SaveTests

    ''' <summary>
    ''' Customers as an application extends them: the row version column cust_RV (which the server
    ''' raises on each update, once AddVersionColumn has added it) and two statements of its own.
    ''' </summary>
    Private Class VersionedCustomersBO
        Inherits CustomersBO

        Public Overrides ReadOnly Property AllFieldsList As List(Of String)
            Get
                ' Listing cust_RV makes the version column added by AddVersionColumn a field that
                ' is read and saved with the others.
                Return New List(Of String) From {"cust_pk", "cust_Name", "cust_City", "cust_RV"}
            End Get
        End Property

        ''' <summary>
        ''' The number of customers in a city, read with ExecuteScalar.
        ''' </summary>
        Public Function CountIn(ByVal City As String) As Integer
            ' @City is passed as a parameter rather than concatenated into the SQL.
            ' ExecuteScalar's single value is converted with CInt.
            Using Command As New MySqlConnector.MySqlCommand("SELECT COUNT(*) FROM [dbo].[Customers] WHERE cust_City = @City")
                Command.Parameters.AddWithValue("@City", City)
                Return CInt(ExecuteScalar(Command))
            End Using
        End Function

        ''' <summary>
        ''' Moves every customer of a city to another, with ExecuteNonQuery.
        ''' </summary>
        Public Function Move(ByVal FromCity As String, ByVal ToCity As String) As Integer
            Using Command As New MySqlConnector.MySqlCommand("UPDATE [dbo].[Customers] SET cust_City = @ToCity WHERE cust_City = @FromCity")
                Command.Parameters.AddWithValue("@ToCity", ToCity)
                Command.Parameters.AddWithValue("@FromCity", FromCity)
                ' ExecuteNonQuery returns the number of rows the UPDATE changed, which the Execute
                ' test expects to be 1.
                Return ExecuteNonQuery(Command)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Customers keyed by a GUID that the server assigns.
    ''' </summary>
    Private Class GuidCustomersBO
        Inherits CustomersBO

        Public Overrides ReadOnly Property FieldDbTypes As Dictionary(Of String, DbType)
            Get
                ' The key's DbType is Guid, so it is sent as a GUID when rows are saved.
                Return New Dictionary(Of String, DbType) From {{"cust_pk", DbType.Guid}, {"cust_Name", DbType.String}, {"cust_City", DbType.String}}
            End Get
        End Property

        ''' <summary>
        ''' The table schema gives cust_pk the Guid type to match FieldDbTypes.
        ''' </summary>
        Protected Overrides Function CreateTableSchema() As DataColumn()
            Return New DataColumn() {New DataColumn("cust_pk", GetType(Guid)), New DataColumn("cust_Name", GetType(String)),
                                     New DataColumn("cust_City", GetType(String))}
        End Function
    End Class

    ''' <summary>
    ''' Customers whose field list, when the save's workers read it, holds the first worker at its
    ''' first column until the second worker has reached its second column, and the second there
    ''' until the first has moved on: the two workers match their columns at the same time.
    ''' </summary>
    Private Class InterleavedCustomersBO
        Inherits CustomersBO

        ''' <summary>
        ''' Saver is the thread that calls Save. Its reads, and every read before Saver is set, pass
        ''' straight through.
        ''' </summary>
        Public Saver As Threading.Thread
        ''' <summary>
        ''' _First is the first worker thread to read the field list during the save.
        ''' </summary>
        Private _First As Threading.Thread
        ''' <summary>
        ''' Each thread keeps its own count of reads.
        ''' </summary>
        Private ReadOnly _Reads As New Threading.ThreadLocal(Of Integer)
        Private ReadOnly _SecondMoved As New Threading.ManualResetEventSlim()
        Private ReadOnly _FirstMoved As New Threading.ManualResetEventSlim()

        Public Overrides ReadOnly Property AllFieldsList As List(Of String)
            Get
                ' Only worker threads of the save take part. Fills and moves done earlier are not
                ' held up.
                If Saver IsNot Nothing AndAlso Threading.Thread.CurrentThread IsNot Saver Then
                    _Reads.Value += 1
                    ' The lock lets only one worker become _First, even when both read at the same
                    ' moment.
                    SyncLock _Reads
                        If _First Is Nothing Then _First = Threading.Thread.CurrentThread
                    End SyncLock
                    If Threading.Thread.CurrentThread Is _First Then
                        ' The first worker waits on its first read until the second signals. On
                        ' its later reads it signals that it has moved on.
                        If _Reads.Value = 1 Then _SecondMoved.Wait(5000) Else _FirstMoved.Set()
                    ElseIf _Reads.Value = 2 Then
                        _SecondMoved.Set()
                        _FirstMoved.Wait(5000)
                    End If
                End If
                Return MyBase.AllFieldsList
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Fill creates the object and fills it by the given keys. For example, keys (1, 2) give rows
    ''' Ann and Bob.
    ''' </summary>
    Private Shared Function Fill(Of T As {BusinessLayer, New})(ByVal ParamArray Keys() As Integer) As T
        Dim bo As New T()
        bo.FillByPrimaryKey(Keys)
        Return bo
    End Function

    ''' <summary>
    ''' Orders builds a child object with its parent set and key fields paired by position, with no
    ''' parent type name.
    ''' </summary>
    Private Shared Function Orders(ByVal Parent As CustomersBO) As OrdersBO
        Return New OrdersBO With {.ParentBusinessObject = Parent, .ParentRelationship = New BusinessParentRelationship With {
            .ParentPrimaryKeyField = {"cust_pk"}, .ForeignKeyField = {"ord_cust_pk"}}}
    End Function

    ''' <summary>
    ''' Db runs one statement and returns its result as text, for example "3" for a COUNT.
    ''' </summary>
    Private Shared Function Db(ByVal Sql As String) As String
        Return Convert.ToString(StandIn.Run(Sql))
    End Function

    ''' <summary>
    ''' The column starts each row at 1, and the trigger adds 1 on every update. A first save
    ''' therefore leaves cust_RV at 2.
    ''' </summary>
    Private Shared Sub AddVersionColumn()
        StandIn.Run("ALTER TABLE Customers ADD cust_RV INT NOT NULL DEFAULT 1",
                    "CREATE TRIGGER Customers_RV BEFORE UPDATE ON Customers FOR EACH ROW SET NEW.cust_RV = OLD.cust_RV + 1")
    End Sub

#Region " Add, edit, undo, delete, save "

    <Fact>
    Public Sub AddGivesATemporaryKeyTypeDefaultsAndDefaultValues()
        Fixtures.CreateTables()
        Dim bo As New CustomersBO()
        Dim events As New List(Of String)
        AddHandler bo.BeforeAddNew, Sub(e) events.Add("before")
        AddHandler bo.SetDefaultValues, Sub() bo.cust_City = "Oslo"
        AddHandler bo.AfterAddNew, Sub(e) events.Add("after")

        ' Add raises BeforeAddNew, then SetDefaultValues, then AfterAddNew. The new row gets the
        ' temporary key -1, an empty name as the type default, and the city from the handler.
        bo.Add(False)
        Assert.Equal({"before", "after"}, events.ToArray())
        Assert.Equal(-1, bo.cust_pk)
        Assert.Equal("", bo.cust_Name)
        Assert.Equal("Oslo", bo.cust_City)
        Assert.Equal(BusinessEditingState.Add, bo.EditingState)
        Assert.True(bo.IsDirty)

        ' A cancelled BeforeAddNew leaves the second Add without effect, so the one new row stays
        ' the only row.
        AddHandler bo.BeforeAddNew, Sub(e) e.Cancel = True
        bo.Add(False)
        Assert.Equal(1, bo.Count)
    End Sub

    <Fact>
    Public Sub EditMakesTheRowDirtyAndRaisesTheStateEvents()
        Fixtures.CreateTables()
        Dim bo As CustomersBO = Fill(Of CustomersBO)(1)
        Dim states As New List(Of BusinessEditingState)
        Dim dirty As Boolean = False
        AddHandler bo.EditingStateChanged, Sub(e) states.Add(e.EditingState)
        AddHandler bo.IsDirtyChanged, Sub(sender, e) dirty = bo.IsDirty

        ' Edit raises EditingStateChanged once with Edit. The write that follows makes the row
        ' Modified and raises IsDirtyChanged.
        bo.Edit(False)
        bo.cust_City = "Paris"
        Assert.Equal({BusinessEditingState.Edit}, states.ToArray())
        Assert.True(dirty)
        Assert.Equal(DataRowState.Modified, bo.CurrentRow.RowState)
    End Sub

    <Fact>
    Public Sub UndoRestoresTheRowsAndReportsHowMany()
        Fixtures.CreateTables()
        Dim bo As CustomersBO = Fill(Of CustomersBO)(1, 2)
        Dim undone As New List(Of Integer)
        AddHandler bo.AfterUndo, Sub(e) undone.Add(e.RowsAffected)
        bo.cust_City = "Paris"
        bo.Add(False)

        ' Undo of all rows reverts the changed row and drops the new one. AfterUndo reports 2
        ' rows.
        bo.Undo(BusinessUndoType.AllRows)
        Assert.Equal(2, bo.Count)
        Assert.Equal("Oslo", bo.cust_City)
        Assert.False(bo.IsDirty)
        Assert.Equal(BusinessEditingState.None, bo.EditingState)

        bo.MoveLast()
        bo.DeleteCurrentRow()
        ' The delete is undone only for rows matching the filter, here the one row with key 2.
        ' This is the second report of 1 row.
        bo.UndoByFilter("cust_pk = 2")
        Assert.Equal(2, bo.Count)
        Assert.Equal({2, 1}, undone.ToArray())

        ' A cancelled BeforeUndo leaves the change to Rome in place.
        AddHandler bo.BeforeUndo, Sub(e) e.Cancel = True
        bo.cust_City = "Rome"
        bo.Undo(BusinessUndoType.CurrentRow)
        Assert.True(bo.IsDirty)
    End Sub

    <Fact>
    Public Sub DeleteMarksTheRowAndItsChildrenOrDeletesAtOnce()
        Fixtures.CreateTables()
        Dim customers As CustomersBO = Fill(Of CustomersBO)(1, 2)
        Dim childOrders As OrdersBO = Orders(customers)
        childOrders.FillByParent()
        Dim cancel As Boolean = True
        AddHandler customers.BeforeDelete, Sub(e) e.Cancel = cancel

        ' While BeforeDelete cancels, DeleteCurrentRow removes nothing and returns 0.
        Assert.Equal(0, customers.DeleteCurrentRow())
        cancel = False
        Assert.Equal(1, customers.DeleteCurrentRow())
        Assert.Equal(1, customers.Count)
        ' Customer 1's two orders were deleted along with it. Orders are saved before customers,
        ' so the order rows leave the database ahead of the customer row they refer to.
        Assert.Equal(SaveUndoResult.Saved, childOrders.Save())
        Assert.Equal(SaveUndoResult.Saved, customers.Save())
        Assert.Equal("2", Db("SELECT COUNT(*) FROM Customers"))
        Assert.Equal("1", Db("SELECT COUNT(*) FROM Orders"))

        ' DeleteByPrimaryKey deletes at once in the database, with no separate save. Only customer
        ' 3 remains.
        Assert.Equal(1, customers.DeleteByPrimaryKey(2))
        Assert.Equal(0, customers.Count)
        Assert.Equal("3", Db("SELECT cust_pk FROM Customers"))
    End Sub

    <Fact>
    Public Sub SaveWritesTheRowsReadsTheNewKeyAndRaisesItsEvents()
        Fixtures.CreateTables()
        Dim bo As CustomersBO = Fill(Of CustomersBO)(1)
        Dim saved As New List(Of Integer)
        Dim cancel As Boolean = False
        AddHandler bo.BeforeSave, Sub(e) e.Cancel = cancel
        AddHandler bo.AfterSave, Sub(e) saved.Add(e.RowsAffected)
        bo.Edit(False)
        bo.cust_City = "Paris"
        bo.Add(False)
        bo.cust_Name = "Dan"

        ' Both rows are written. The new row's key is read back as 4, after the fixture's three
        ' customers.
        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        Assert.Equal(4, bo.cust_pk)
        Assert.False(bo.IsDirty)
        Assert.Equal(BusinessEditingState.None, bo.EditingState)
        Assert.Equal("Dan", Db("SELECT cust_Name FROM Customers WHERE cust_pk = 4"))
        Assert.Equal("Paris", Db("SELECT cust_City FROM Customers WHERE cust_pk = 1"))

        ' Nothing changed: still a success.
        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        ' The first save reports 2 rows. The save with nothing changed still returns Saved but
        ' reports 0.
        Assert.Equal({2, 0}, saved.ToArray())

        cancel = True
        bo.cust_Name = "Eve"
        ' A cancelled BeforeSave returns Cancel and leaves the database as it was.
        Assert.Equal(SaveUndoResult.Cancel, bo.Save())
        Assert.Equal("Dan", Db("SELECT cust_Name FROM Customers WHERE cust_pk = 4"))
    End Sub

    <Fact>
    Public Sub ParentAndChildSaveTogetherAndTheChildTakesTheNewKey()
        Fixtures.CreateTables()
        Dim customers As New CustomersBO()
        Dim childOrders As OrdersBO = Orders(customers)
        ' RegisterForeignKey makes the parent's saved key flow into the child's ord_cust_pk.
        customers.RegisterForeignKey(childOrders, "ord_cust_pk")
        customers.Add(False)
        customers.cust_Name = "Dan"
        childOrders.Add(False)
        childOrders.ord_Item = "Mug"
        ' Before any save, the child's foreign key holds the parent's temporary key, -1.
        Assert.Equal(-1, childOrders.ord_cust_pk)

        ' The child's save saves the parent first.
        Assert.Equal(SaveUndoResult.Saved, childOrders.Save())
        Assert.Equal(4, customers.cust_pk)
        ' The parent's key of 4, read back on save, replaces -1 in the child's row and in the
        ' database.
        Assert.Equal(4, childOrders.ord_cust_pk)
        Assert.Equal("4", Db("SELECT ord_cust_pk FROM Orders WHERE ord_Item = 'Mug'"))
    End Sub

    <Fact>
    Public Sub ARegisteredForeignKeyTakesTheParentsSavedKey()
        Fixtures.CreateTables()
        Dim customers As New CustomersBO()
        Dim orders As New OrdersBO()
        customers.RegisterForeignKey(orders, "ord_cust_pk")
        customers.Add(False)
        customers.cust_Name = "Dan"
        orders.Add(False)
        ' With no parent relationship, the temporary key -1 is copied by hand. The registered
        ' foreign key alone replaces it with 4.
        orders.ord_cust_pk = customers.cust_pk
        orders.ord_Item = "Mug"

        Assert.Equal(SaveUndoResult.Saved, orders.Save())
        Assert.Equal(4, orders.ord_cust_pk)
        Assert.Equal("4", Db("SELECT ord_cust_pk FROM Orders WHERE ord_Item = 'Mug'"))
    End Sub

    <Fact>
    Public Sub ARowWithAServerAssignedGuidKeyIsUpdated()
        Fixtures.CreateTables()
        ' Orders is dropped because it refers to cust_pk. The key is then rebuilt as CHAR(36) and
        ' each row gets a server-generated UUID.
        StandIn.Run("DROP TABLE Orders", "ALTER TABLE Customers MODIFY cust_pk INT NOT NULL", "ALTER TABLE Customers DROP PRIMARY KEY",
                    "ALTER TABLE Customers MODIFY cust_pk CHAR(36) NOT NULL", "UPDATE Customers SET cust_pk = UUID()",
                    "ALTER TABLE Customers ADD PRIMARY KEY (cust_pk)")
        ' Ann's server-assigned key is read and parsed so the object can be filled by it.
        Dim key As Guid = Guid.Parse(Db("SELECT cust_pk FROM Customers WHERE cust_Name = 'Ann'"))
        Dim bo As New GuidCustomersBO()
        bo.FillByPrimaryKey(key)
        bo.cust_City = "Paris"

        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        Assert.Equal("Paris", Db("SELECT cust_City FROM Customers WHERE cust_Name = 'Ann'"))
    End Sub

    <Fact>
    Public Sub SeveralWorkersSaveTheRowsTogether()
        Fixtures.CreateTables()
        ' Two data-access threads split the save between two workers.
        Dim bo As New InterleavedCustomersBO With {.DataAccessLayerThreads = 2}
        bo.FillByPrimaryKey(1, 2)
        bo.MoveLast()
        bo.cust_City = "Paris"
        bo.MoveFirst()
        bo.cust_City = "Lima"

        ' Saver is set only now, so the interleaving applies to the save alone.
        bo.Saver = Threading.Thread.CurrentThread
        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        ' Both rows reach the database even though the two workers read the field list at the same
        ' time.
        Assert.Equal("Lima", Db("SELECT cust_City FROM Customers WHERE cust_pk = 1"))
        Assert.Equal("Paris", Db("SELECT cust_City FROM Customers WHERE cust_pk = 2"))
    End Sub

#End Region

#Region " Transactions, error modes, mistakes "

    <Fact>
    Public Sub RollbackKeepsTheRowsPendingAndCommitAcceptsThem()
        Fixtures.CreateTables()
        Dim bo As CustomersBO = Fill(Of CustomersBO)(1)
        bo.cust_City = "Paris"
        ' "T" names the transaction that the Save calls below join.
        BusinessLayer.TransactionBegin("", "T", IsolationLevel.ReadCommitted)
        Assert.Equal(SaveUndoResult.Saved, bo.Save(True, "T"))
        ' Inside the transaction the rows are taken as saved at once, so the object is clean.
        Assert.False(bo.IsDirty)
        BusinessLayer.TransactionRollback("", "T")
        ' Rollback returns the rows to pending, dirty again, and the database keeps "Oslo".
        Assert.True(bo.IsDirty)
        Assert.Equal("Oslo", Db("SELECT cust_City FROM Customers WHERE cust_pk = 1"))

        BusinessLayer.TransactionBegin("", "T", IsolationLevel.ReadCommitted)
        Assert.Equal(SaveUndoResult.Saved, bo.Save(True, "T"))
        BusinessLayer.TransactionCommit("", "T")
        Assert.False(bo.IsDirty)
        ' After commit the row is Unchanged. A later write makes it dirty again.
        Assert.Equal(DataRowState.Unchanged, bo.CurrentRow.RowState)
        Assert.Equal("Paris", Db("SELECT cust_City FROM Customers WHERE cust_pk = 1"))
        bo.cust_City = "Rome"
        Assert.True(bo.IsDirty)
    End Sub

    <Fact>
    Public Sub AFailedTransactionalSaveLeavesTheTransactionFree()
        Fixtures.CreateTables()
        ' The new row keeps a null name on a NOT NULL column, so its save fails. FireExceptions
        ' turns that failure into a thrown exception.
        Dim failing As New CustomersBO With {.AllowNullValuesOnNewRow = True, .ErrorSavingMode = ErrorSavingOptions.FireExceptions}
        Dim other As CustomersBO = Fill(Of CustomersBO)(1)
        failing.Add(False)
        other.cust_City = "Paris"
        BusinessLayer.TransactionBegin("", "T", IsolationLevel.ReadCommitted)
        Try
            Assert.Throws(Of DataLayerSavingException)(Function() failing.Save(True, "T"))
            ' Another thread saves in the same transaction without waiting for the failed save.
            Dim result As SaveUndoResult = SaveUndoResult.Cancel
            ' The second save runs on another thread and must finish within 10 seconds, which
            ' shows the failed save no longer blocks the transaction. As a background thread, it
            ' cannot hold the process open.
            Dim otherSave As New Threading.Thread(Sub() result = other.Save(True, "T")) With {.IsBackground = True}
            otherSave.Start()
            Assert.True(otherSave.Join(10000))
            Assert.Equal(SaveUndoResult.Saved, result)
        Finally
            ' The rollback discards the other object's save as well, so nothing persists past the
            ' test.
            BusinessLayer.TransactionRollback("", "T")
        End Try
    End Sub

    ''' <summary>
    ''' Bob is changed, then a new customer without a name fails (the column is NOT NULL), then
    ''' Eve is new: each mode stops, goes on or throws, and only rows really saved are accepted.
    ''' </summary>
    <Theory>
    <InlineData(ErrorSavingOptions.FailOnError)>
    <InlineData(ErrorSavingOptions.ContinueOnError)>
    <InlineData(ErrorSavingOptions.FireExceptions)>
    Public Sub ErrorModesStopGoOnOrThrowAtAFailedRow(ByVal Mode As ErrorSavingOptions)
        Fixtures.CreateTables()
        ' Rows: 0 is Ann, 1 is Bob (changed below), 2 is a new row with a null name that fails, 3
        ' is Eve.
        Dim bo As CustomersBO = Fill(Of CustomersBO)(1, 2)
        Dim errors As New List(Of ErrorSavingEventArgs)
        bo.ErrorSavingMode = Mode
        ' With Accept, each row saved successfully is marked Unchanged straight away.
        bo.AcceptRowChangesMode = AcceptRowChangesOptions.Accept
        bo.AllowNullValuesOnNewRow = True
        AddHandler bo.ErrorSaving, Sub(e) errors.Add(e)
        bo.MoveLast()
        bo.cust_City = "Paris"
        bo.Add(False)
        bo.Add(False)
        bo.cust_Name = "Eve"

        If Mode = ErrorSavingOptions.FireExceptions Then
            Assert.Throws(Of DataLayerSavingException)(Function() bo.Save())
        Else
            Assert.Equal(SaveUndoResult.NotComplete, bo.Save())
            Assert.IsType(Of DataLayerSavingException)(Assert.Single(errors).SaveUndoException)
        End If
        ' Bob's update comes before the failing row, so it reaches the database in every mode.
        Assert.Equal("Paris", Db("SELECT cust_City FROM Customers WHERE cust_pk = 2"))
        ' Only ContinueOnError goes past the failed row, so only then is Eve saved and her row,
        ' the current one, left Unchanged.
        Dim eveSaved As Boolean = (Mode = ErrorSavingOptions.ContinueOnError)
        Assert.Equal(If(eveSaved, "1", "0"), Db("SELECT COUNT(*) FROM Customers WHERE cust_Name = 'Eve'"))
        Assert.Equal(If(eveSaved, DataRowState.Unchanged, DataRowState.Added), bo.CurrentRow.RowState)
        ' Bob's row is accepted in both non-throwing modes. When the save throws, it stays
        ' Modified.
        Assert.Equal(If(Mode = ErrorSavingOptions.FireExceptions, DataRowState.Modified, DataRowState.Unchanged), bo.CurrentDataTable.Rows(1).RowState)
    End Sub

    <Fact>
    Public Sub ABrokenRequiredFieldOrAnUnknownTransactionStopsTheSave()
        Fixtures.CreateTables()
        Dim bo As New CustomersBO With {.AllowNullValuesOnNewRow = True}
        Dim broken As Integer = 0
        ' The required name is checked on save. The new row's name is null because nulls are
        ' allowed on new rows.
        bo.RequiredFields.Add(New RequiredField With {.FieldName = "cust_Name", .FieldType = SqlDbType.NVarChar})
        AddHandler bo.BusinessRulesChecked, Sub(e) broken = e.CountOfBrokenRulesTotal
        bo.Add(False)

        ' The save stops at the broken rule, and BusinessRulesChecked reports 1 rule.
        Assert.Equal(SaveUndoResult.BrokenRules, bo.Save())
        Assert.Equal(1, broken)
        bo.cust_Name = "Dan"
        ' A transaction key that was never begun throws a DataLayerException. The row stays dirty
        ' and the table keeps 3 customers.
        Assert.Throws(Of DataLayerException)(Function() bo.Save(True, "never begun"))
        Assert.Equal("3", Db("SELECT COUNT(*) FROM Customers"))
        Assert.True(bo.IsDirty)
    End Sub

#End Region

#Region " Collisions "

    ''' <summary>
    ''' Ann's name is changed here while another user moves her to Bergen: the city collides.
    ''' </summary>
    <Theory>
    <InlineData("resave", "Anna", "Oslo")>
    <InlineData("server", "Anna", "Bergen")>
    <InlineData("cancel", "Ann", "Bergen")>
    Public Sub AnUpdateCollisionIsResolvedAsTheHandlerDecides(ByVal Decision As String, ByVal Name As String, ByVal City As String)
        Fixtures.CreateTables()
        Dim bo As CustomersBO = Fill(Of CustomersBO)(1)
        Dim collision As RowCollision = Nothing
        AddHandler bo.ConcurrencyException, Sub(e)
                                                collision = e.Collision
                                                ' Every decision but "cancel" asks for the record to
                                                ' be saved again.
                                                e.ResaveRecord = (Decision <> "cancel")
                                                ' AcceptServerData on the single field collision
                                                ' keeps the server's city. Otherwise the local value
                                                ' is written.
                                                e.Collision.FieldCollisions(0).AcceptServerData = (Decision = "server")
                                            End Sub
        bo.cust_Name = "Anna"
        ' This change on the server makes the city differ from what was read. The save then finds
        ' a collision on cust_City.
        Db("UPDATE Customers SET cust_City = 'Bergen' WHERE cust_pk = 1")

        Assert.Equal(If(Decision = "cancel", SaveUndoResult.NotComplete, SaveUndoResult.Saved), bo.Save())
        Assert.Equal(ServerRowStateOptions.Exists, collision.ServerRowState)
        Dim field As FieldCollision = Assert.Single(collision.FieldCollisions)
        ' The collision pairs the server's Bergen with the local Oslo, the value read before the
        ' server changed it.
        Assert.Equal("cust_City Bergen Oslo", String.Join(" ", field.FieldName, field.ServerValue, field.LocalValue))
        ' For example, "resave" writes the local Oslo over Bergen and gives "Anna/Oslo". "cancel"
        ' writes nothing and leaves "Ann/Bergen".
        Assert.Equal(Name & "/" & City, Db("SELECT CONCAT(cust_Name, '/', cust_City) FROM Customers WHERE cust_pk = 1"))
        ' Only a cancelled collision leaves errors on the local row.
        Assert.Equal(Decision = "cancel", bo.CurrentRow.HasErrors)
    End Sub

    <Fact>
    Public Sub ARowVersionDeleteCollisionIsResaved()
        Fixtures.CreateTables()
        AddVersionColumn()
        Dim bo As VersionedCustomersBO = Fill(Of VersionedCustomersBO)(2)
        bo.DeleteConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion
        bo.RowVersionOrTimestampColumn = "cust_RV"
        Dim collision As RowCollision = Nothing
        AddHandler bo.ConcurrencyException, Sub(e)
                                                collision = e.Collision
                                                e.ResaveRecord = True
                                            End Sub
        bo.DeleteCurrentRow()
        ' The trigger raises cust_RV on this update, so the version the delete checks no longer
        ' matches.
        Db("UPDATE Customers SET cust_City = 'Nice' WHERE cust_pk = 2")

        ' ResaveRecord deletes the row anyway. The collision reports the local row as Deleted.
        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        Assert.Equal(DataRowState.Deleted, collision.LocalRowState)
        Assert.Equal("0", Db("SELECT COUNT(*) FROM Customers WHERE cust_pk = 2"))
    End Sub

    <Fact>
    Public Sub WithoutTheEventACollisionFailsTheSave()
        Fixtures.CreateTables()
        AddVersionColumn()
        Dim bo As VersionedCustomersBO = Fill(Of VersionedCustomersBO)(1)
        bo.UpdateConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion
        bo.RowVersionOrTimestampColumn = "cust_RV"
        bo.CollisionNotificationType = CollisionNotificationOptions.ThrowException
        Dim failure As ErrorSavingEventArgs = Nothing
        AddHandler bo.ErrorSaving, Sub(e) failure = e
        bo.cust_City = "Paris"
        ' The first save succeeds, and the row reads back the raised version 2.
        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        Assert.Equal(2, bo.CurrentRow("cust_RV"))

        bo.cust_Name = "Anna"
        ' The server update raises cust_RV to 3 while the local row still holds 2.
        Db("UPDATE Customers SET cust_City = 'Bergen' WHERE cust_pk = 1")
        ' With no ConcurrencyException handler and ThrowException set, the collision fails the
        ' save. It is reported through ErrorSaving as a single RowConcurrencyFailedValueMismatch
        ' error, and the database keeps the server's row.
        Assert.Equal(SaveUndoResult.NotComplete, bo.Save())
        Dim saveError As DataLayerSaveError = Assert.Single(DirectCast(failure.SaveUndoException, DataLayerSavingException).Errors)
        Assert.Equal(DataLayerSaveErrorTypeOptions.RowConcurrencyFailedValueMismatch, saveError.ErrorType)
        Assert.Equal("Ann/Bergen", Db("SELECT CONCAT(cust_Name, '/', cust_City) FROM Customers WHERE cust_pk = 1"))
    End Sub

#End Region

#Region " Audit, ExecuteScalar and ExecuteNonQuery "

    <Fact>
    Public Sub UpdatesAndDeletesAreAuditedUnlessNeverAudited()
        Fixtures.CreateTables()
        ' The audit table is rebuilt from the script on each run, so counts start from zero.
        StandIn.Run("DROP TABLE IF EXISTS [dbo].[AuditRecords]",
                    IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "AuditRecords.sql")))
        Dim bo As CustomersBO = Fill(Of CustomersBO)(1, 2)
        bo.AuditDataChanges = True
        bo.cust_City = "Paris"
        bo.MoveLast()
        bo.DeleteCurrentRow()

        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        ' An update is audited per changed field, with old and new values, under action U.
        Assert.Equal("cust_City Oslo Paris", Db("SELECT CONCAT_WS(' ', FieldName, OldValue, NewValue) FROM AuditRecords WHERE Action = 'U' AND PrimaryKey = '1'"))
        ' A delete is audited once, under action D, with the table name and key.
        Assert.Equal("1", Db("SELECT COUNT(*) FROM AuditRecords WHERE Action = 'D' AND PrimaryKey = '2' AND TableName = '[dbo].[Customers]'"))

        ' NeverAuditDataChanges stops further audit rows, so the count stays at the update and
        ' delete records from before.
        bo.NeverAuditDataChanges = True
        bo.MoveFirst()
        bo.cust_City = "Rome"
        Assert.Equal(SaveUndoResult.Saved, bo.Save())
        Assert.Equal("2", Db("SELECT COUNT(*) FROM AuditRecords"))
    End Sub

    <Fact>
    Public Sub ExecuteScalarAndExecuteNonQueryRunOnTheDataSource()
        Fixtures.CreateTables()
        Dim bo As New VersionedCustomersBO()
        Assert.Equal(1, bo.CountIn("Oslo"))
        ' One customer lives in Oslo, so Move changes one row. One customer is already in Rome, so
        ' the count there becomes 2.
        Assert.Equal(1, bo.Move("Oslo", "Rome"))
        Assert.Equal(2, bo.CountIn("Rome"))
    End Sub

#End Region

End Class
