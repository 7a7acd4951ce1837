Imports VelmeNex.StrataFrame.Data

''' <summary>
''' DbDataSourceItem as the data layer uses it, against SQL Server's stand-in.
''' </summary>
Public Class DataSourceTests

    ''' <summary>
    ''' Creates [dbo].[Table] with an auto-incremented key and a row version that the server raises on
    ''' each update, as SQL Server's rowversion does, with the given rows (Name, Qty).
    ''' </summary>
    Private Shared Sub CreateOrders(ByVal Table As String, ByVal ParamArray Rows() As String)
        ' Dropping first lets the test rerun on a database that still has the table; RV starts at
        ' 1 and the trigger adds 1 on each update, so a row updated once on the server holds 2 and
        ' one more update gives 3.
        Run("DROP TABLE IF EXISTS [dbo].[" & Table & "]",
            "CREATE TABLE [dbo].[" & Table & "] ([OrderID] INT AUTO_INCREMENT PRIMARY KEY, [Name] VARCHAR(50) NULL, [Qty] INT NULL, [RV] INT NOT NULL DEFAULT 1)",
            "CREATE TRIGGER [dbo].[" & Table & "_RV] BEFORE UPDATE ON [dbo].[" & Table & "] FOR EACH ROW SET NEW.RV = OLD.RV + 1")
        ' Each row is a SQL value list for Name and Qty, such as "'a', 1"; the server numbers
        ' OrderID from 1.
        For Each Row As String In Rows
            Run("INSERT INTO [dbo].[" & Table & "] ([Name], [Qty]) VALUES (" & Row & ")")
        Next
    End Sub

    ''' <summary>
    ''' The QueryInformation the data layer builds for the orders table.
    ''' </summary>
    Private Shared Function OrdersInfo(ByVal Table As String, ByVal QueryType As QueryTypeOptions, ByVal Concurrency As ConcurrencyTypeOptions) As QueryInformation
        ' Only Name and Qty are written: OrderID comes from auto-increment and RV from the server,
        ' and the tests expect both to be read back into the row.
        Dim Info As New QueryInformation With {.QueryType = QueryType, .TableSchema = "dbo", .TableName = Table,
            .ConcurrencyType = Concurrency, .PrimaryKeyFields = {"OrderID"}, .PrimaryKeyFieldIsAutoInc = True,
            .FieldDbTypes = New Dictionary(Of String, DbType) From {{"OrderID", DbType.Int32}, {"Name", DbType.String}, {"Qty", DbType.Int32}, {"RV", DbType.Int32}}}
        Info.Fields.AddRange({"Name", "Qty"})
        ' Marks RV as the version column for the row-version checks.
        Info.RowVersionFields.Add("RV")
        Return Info
    End Function

    Private Shared Function NoConflict(ByVal Row As DataRow) As ConcurrencyExceptionHandlingOptions
        ' Passed where no conflict may occur; throwing fails the test from inside UpdateRow.
        Throw New Xunit.Sdk.XunitException("No concurrency conflict was expected.")
    End Function

    Private Shared Sub NoRowError(ByVal Row As DataRow, ByVal Message As String)
        Throw New Xunit.Sdk.XunitException("No row error was expected: " & Message)
    End Sub

    <Fact>
    Public Sub SelectsByOneKeyAndBySeveralKeys()
        ' Composite key (A, B) with three rows: x at (1,1), y at (1,2), z at (2,1).
        Run("DROP TABLE IF EXISTS [dbo].[ds_select]",
            "CREATE TABLE [dbo].[ds_select] ([A] INT, [B] INT, [Name] VARCHAR(10), PRIMARY KEY ([A], [B]))",
            "INSERT INTO [dbo].[ds_select] VALUES (1, 1, 'x'), (1, 2, 'y'), (2, 1, 'z')")
        Dim Source As DbDataSourceItem = Register("select")
        Dim Names = Function(Fields As String(), Values As Object(), WhereType As WhereStatementTypeOptions) As String
                        Dim Info As New QueryInformation With {.QueryType = QueryTypeOptions.Select, .TableSchema = "dbo", .TableName = "ds_select"}
                        Info.Fields.AddRange({"A", "B", "Name"})
                        Info.WhereStatements.Add(New WhereStatement(Fields, New ArrayList(Values), WhereType))
                        ' The notification callback is registered only on SQL Server.
                        Dim Table As DataTable = Source.GetDataTable(Info, Sub(sender, e)
                                                                           End Sub)
                        ' Sorting by Name makes the joined result independent of the order in
                        ' which rows come back.
                        Return String.Join(",", Table.Select("", "Name").Select(Function(Row) Row("Name")))
                    End Function

        ' PrimaryKeyEquals with A=1 and B=2 picks y only.
        Assert.Equal("y", Names({"A", "B"}, {1, 2}, WhereStatementTypeOptions.PrimaryKeyEquals))
        ' Equal on A with the values 1 and 2 matches rows whose A is either, so all three.
        Assert.Equal("x,y,z", Names({"A"}, {1, 2}, WhereStatementTypeOptions.Equal))
        ' In with two fields takes the values in pairs, (1,1) and (2,1): x and z.
        Assert.Equal("x,z", Names({"A", "B"}, {1, 1, 2, 1}, WhereStatementTypeOptions.In))
        ' An empty numeric list selects no rows, so the joined string is empty.
        Assert.Equal("", Names({"A", "B"}, {}, WhereStatementTypeOptions.IsInNumericList))
    End Sub

    <Fact>
    Public Sub InsertWritesServerKeyAndRowVersionIntoRow()
        CreateOrders("ds_insert", "'first', 1")
        Dim Source As DbDataSourceItem = Register("insert")
        Dim Local As DataTable = Source.GetDataTable("SELECT * FROM [dbo].[ds_insert]", Nothing)
        ' Added with -1 for the key and no row version; the server supplies both.
        Dim Row As DataRow = Local.Rows.Add(-1, "second", 2, DBNull.Value)

        ' One row written; the server's next key, 2 after the existing 1, and the default RV 1 are
        ' put back into the local row.
        Assert.Equal(1, Source.UpdateRow(OrdersInfo("ds_insert", QueryTypeOptions.Insert, ConcurrencyTypeOptions.None), Row, AddressOf NoConflict, AddressOf NoRowError))
        Assert.Equal(2, Row("OrderID"))
        Assert.Equal(1, Row("RV"))
        Assert.Equal("second", Run("SELECT [Name] FROM [dbo].[ds_insert] WHERE [OrderID] = 2"))
    End Sub

    <Fact>
    Public Sub UpdateConflictUnderAllFieldsObeysTheHandler()
        CreateOrders("ds_allfields", "'a', 1")
        Dim Source As DbDataSourceItem = Register("allfields")
        Dim Info As QueryInformation = OrdersInfo("ds_allfields", QueryTypeOptions.Update, ConcurrencyTypeOptions.OptimisticAllFields)
        ' Loaded before the server update below, so the row's original Qty 1 no longer matches the
        ' server's 5 and the all-fields check fails.
        Dim Row As DataRow = Source.GetDataTable("SELECT * FROM [dbo].[ds_allfields]", Nothing).Rows(0)
        Run("UPDATE [dbo].[ds_allfields] SET [Qty] = 5")
        Row("Name") = "b"
        Dim Calls As Integer = 0
        Dim Errors As New List(Of String)

        ' Cancel: nothing is written and the row gets an error.
        Assert.Equal(0, Source.UpdateRow(Info, Row, Function(r)
                                                        Calls += 1
                                                        Return ConcurrencyExceptionHandlingOptions.Cancel
                                                    End Function, Sub(r, Message) Errors.Add(Message)))
        Assert.Equal(1, Calls)
        Assert.Single(Errors)
        Assert.Equal("a", Run("SELECT [Name] FROM [dbo].[ds_allfields]"))

        ' The handler's DataLayerSavingException comes through as it is.
        Dim SaveErrors As New DataLayerSaveErrorCollection()
        SaveErrors.Add(New DataLayerSaveError(New DBConcurrencyException("conflict"), DataLayerSaveErrorTypeOptions.RowConcurrencyFailedNoEvent, Row, Nothing))
        Dim Thrown As DataLayerSavingException = DataLayerSavingException.CreateNew(SaveErrors)
        ' The very instance the handler throws comes out of UpdateRow, unwrapped.
        Assert.Same(Thrown, Assert.Throws(Of DataLayerSavingException)(
            Function() Source.UpdateRow(Info, Row, Function(r) As ConcurrencyExceptionHandlingOptions
                                                       Throw Thrown
                                                   End Function, AddressOf NoRowError)))

        ' ResaveLocalData after the row is rebased on the server's values, as the data layer does it.
        Assert.Equal(1, Source.UpdateRow(Info, Row, Function(r)
                                                        Calls += 1
                                                        r.RejectChanges()
                                                        r("Qty") = 5
                                                        r.AcceptChanges()
                                                        r("Name") = "b"
                                                        Return ConcurrencyExceptionHandlingOptions.ResaveLocalData
                                                    End Function, AddressOf NoRowError))
        Assert.Equal(2, Calls)
        Assert.Equal("b 5", Run("SELECT CONCAT([Name], ' ', [Qty]) FROM [dbo].[ds_allfields]"))
    End Sub

    <Fact>
    Public Sub RowVersionConflictsOnUpdateAndDeleteObeyTheHandler()
        CreateOrders("ds_rowversion", "'a', 1")
        Dim Source As DbDataSourceItem = Register("rowversion")
        Dim Row As DataRow = Source.GetDataTable("SELECT * FROM [dbo].[ds_rowversion]", Nothing).Rows(0)
        ' Raises RV on the server from 1 to 2 while the loaded row still holds 1.
        Run("UPDATE [dbo].[ds_rowversion] SET [Qty] = 5")
        Row("Name") = "b"

        ' ResaveLocalData with the row version cleared writes over the conflict and reads the new version.
        Assert.Equal(1, Source.UpdateRow(OrdersInfo("ds_rowversion", QueryTypeOptions.Update, ConcurrencyTypeOptions.OptimisticRowVersion), Row,
                                         Function(r)
                                             ' Clearing RV leaves the stale version out, so the
                                             ' resave overwrites; the trigger then raises RV from
                                             ' 2 to 3, which is read back.
                                             r("RV") = DBNull.Value
                                             Return ConcurrencyExceptionHandlingOptions.ResaveLocalData
                                         End Function, AddressOf NoRowError))
        Assert.Equal(3, Row("RV"))
        Assert.Equal("b", Run("SELECT [Name] FROM [dbo].[ds_rowversion]"))

        ' AcceptServerData for a row deleted on the server: nothing to write, and the deletion is accepted.
        Row.AcceptChanges()
        Run("DELETE FROM [dbo].[ds_rowversion]")
        Row.Delete()
        ' The server row is already gone, so 0 rows are affected; AcceptServerData accepts the
        ' deletion and the row leaves its table, Detached.
        Assert.Equal(0, Source.UpdateRow(OrdersInfo("ds_rowversion", QueryTypeOptions.Delete, ConcurrencyTypeOptions.OptimisticTimestamp), Row,
                                         Function(r) ConcurrencyExceptionHandlingOptions.AcceptServerData, AddressOf NoRowError))
        Assert.Equal(DataRowState.Detached, Row.RowState)
    End Sub

    <Fact>
    Public Sub TransactionCommitKeepsAndRollbackDiscards()
        CreateOrders("ds_transaction")
        Dim Source As DbDataSourceItem = Register("transaction")
        Dim Local As DataTable = Source.GetDataTable("SELECT * FROM [dbo].[ds_transaction]", Nothing)
        Dim Info As QueryInformation = OrdersInfo("ds_transaction", QueryTypeOptions.Insert, ConcurrencyTypeOptions.None)
        ' With IsTransactional and key "t", UpdateRow works inside the transaction opened under
        ' that key.
        Info.IsTransactional = True
        Info.TransactionKey = "t"
        Dim SaveIn = Sub(Name As String)
                         Source.TransactionBegin("t", IsolationLevel.ReadCommitted)
                         ' Ties the local table to the transaction so its rows are settled with
                         ' it: accepted on commit, left Added on rollback.
                         Source.AddToTransactionTables("t", Local)
                         Assert.Equal(1, Source.UpdateRow(Info, Local.Rows.Add(-1, Name, 1, DBNull.Value), AddressOf NoConflict, AddressOf NoRowError))
                         ' Read outside the transaction, the count stays 0 until commit.
                         Assert.Equal(0L, Run("SELECT COUNT(*) FROM [dbo].[ds_transaction] WHERE [Name] = '" & Name & "'"))
                     End Sub

        SaveIn("kept")
        ' A second TransactionBegin under a key still open throws.
        Assert.Throws(Of DataLayerException)(Sub() Source.TransactionBegin("t", IsolationLevel.ReadCommitted))
        Source.TransactionCommit("t")
        Assert.Equal(1L, Run("SELECT COUNT(*) FROM [dbo].[ds_transaction] WHERE [Name] = 'kept'"))
        Assert.Equal(DataRowState.Unchanged, Local.Rows(0).RowState)

        SaveIn("dropped")
        ' After rollback the row is absent, still Added locally, and the key is gone from
        ' Transactions.
        Source.TransactionRollback("t")
        Assert.Equal(0L, Run("SELECT COUNT(*) FROM [dbo].[ds_transaction] WHERE [Name] = 'dropped'"))
        Assert.Equal(DataRowState.Added, Local.Rows(1).RowState)
        Assert.False(Source.Transactions.ContainsKey("t"))
    End Sub

    <Fact>
    Public Sub StoredProceduresInsertAndAnswer()
        CreateOrders("ds_proc", "'a', 1")
        ' The insert procedure returns RowsAffected, the new OrderID and its RV through OUT
        ' parameters, which the test expects UpdateRow to put into the row.
        Run("DROP PROCEDURE IF EXISTS [dbo].[ds_proc_Insert]",
            "CREATE PROCEDURE [dbo].[ds_proc_Insert] (IN Name VARCHAR(50), IN Qty INT, OUT RowsAffected INT, OUT OrderID INT, OUT RV INT) " &
            "BEGIN INSERT INTO [dbo].[ds_proc] ([Name], [Qty]) VALUES (Name, Qty); SET RowsAffected = ROW_COUNT(); " &
            "SET OrderID = LAST_INSERT_ID(); SELECT t.RV INTO RV FROM [dbo].[ds_proc] t WHERE t.OrderID = OrderID; END",
            "DROP PROCEDURE IF EXISTS [dbo].[ds_proc_Count]",
            "CREATE PROCEDURE [dbo].[ds_proc_Count] (IN MinQty INT) SELECT COUNT(*) AS [Orders] FROM [dbo].[ds_proc] WHERE [Qty] >= MinQty")
        Dim Source As DbDataSourceItem = Register("proc")
        Dim Local As DataTable = Source.GetDataTable("SELECT * FROM [dbo].[ds_proc]", Nothing)
        Dim Info As QueryInformation = OrdersInfo("ds_proc", QueryTypeOptions.Insert, ConcurrencyTypeOptions.None)
        Info.UseStoredProcedure = True
        Info.StoredProcedureName = "dbo.ds_proc_Insert"

        Dim Row As DataRow = Local.Rows.Add(-1, "b", 7, DBNull.Value)
        Assert.Equal(1, Source.UpdateRow(Info, Row, AddressOf NoConflict, AddressOf NoRowError))
        Assert.Equal(2, Row("OrderID"))
        Assert.Equal(1, Row("RV"))

        ' With MinQty 1 both orders count (Qty 1 and 7), giving 2 as a Long; with MinQty 5 only
        ' the new order qualifies.
        Assert.Equal(2L, Source.ExecuteStoredProcedure("dbo.ds_proc_Count", DbCommandExecutionType.Scalar, {New MySqlConnector.MySqlParameter("@MinQty", 1)}))
        Dim Counted As DataTable = Source.ExecuteStoredProcedure("dbo.ds_proc_Count", DbCommandExecutionType.DataTable, {New MySqlConnector.MySqlParameter("@MinQty", 5)})
        Assert.Equal(1L, Counted.Rows(0)("Orders"))
    End Sub

    <Fact>
    Public Sub ScalarAndNonQueryStatements()
        CreateOrders("ds_statements")
        Dim Source As DbDataSourceItem = Register("statements")

        Assert.Equal(2, Source.ExecuteNonQuery("INSERT INTO [dbo].[ds_statements] ([Name], [Qty]) VALUES ('a', 1), ('b', 2)"))
        ' SUM over the INT column comes back as a Decimal, hence 3D for 1 + 2.
        Assert.Equal(3D, Source.ExecuteScalar("SELECT SUM([Qty]) FROM [dbo].[ds_statements]"))

        ' A delete by key, as DeleteByPrimaryKey builds and runs it.
        Dim Command As DbCommand = Source.CreateDbCommand(OrdersInfo("ds_statements", QueryTypeOptions.Delete, ConcurrencyTypeOptions.None))
        ' The delete command built from OrdersInfo has one parameter, bound to OrderID through
        ' SourceColumn; setting it to 1 deletes the first row and leaves "b".
        Dim Key As DbParameter = Command.Parameters.Cast(Of DbParameter).Single()
        Assert.Equal("OrderID", Key.SourceColumn)
        Key.Value = 1
        Assert.Equal(1, Source.ExecuteNonQuery(Command))
        Assert.Equal("b", Run("SELECT [Name] FROM [dbo].[ds_statements]"))
    End Sub

    <Fact>
    Public Sub NonQueryDeleteRemovesTheRowsItsWhereStatementsName()
        CreateTables()
        Dim Info As New QueryInformation With {.QueryType = QueryTypeOptions.Delete, .TableSchema = "dbo", .TableName = "Customers", .PrimaryKeyFields = {"cust_pk"}}
        ' Keys 1 and 3 in one In statement, so the delete takes two of the three customers.
        Info.WhereStatements.Add(New WhereStatement({"cust_pk"}, New ArrayList({1, 3}), WhereStatementTypeOptions.In))

        Using Customers As New CustomersBO()
            ' Runs the delete through the data layer made for CustomersBO; Bob is the one row
            ' left.
            Assert.Equal(2, DataLayer.Create(Customers).ExecuteNonQuery(Info))
        End Using
        Assert.Equal("Bob", Run("SELECT GROUP_CONCAT([cust_Name]) FROM [dbo].[Customers]"))
    End Sub

    <Fact>
    Public Sub UnknownDataSourceKeyAndReplacedSource()
        ' An unregistered key throws DataLayerException rather than returning Nothing.
        Assert.Throws(Of DataLayerException)(Function() DataBasics.DataSources("not registered"))

        ' Registering the same key twice replaces the entry: the first item reports not available
        ' and lookups return the second.
        Dim First As DbDataSourceItem = Register("replaced")
        Dim Second As DbDataSourceItem = Register("replaced")
        Assert.False(First.IsAvailable)
        Assert.Same(Second, DataBasics.DataSources("replaced"))
    End Sub

End Class
