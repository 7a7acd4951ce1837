Namespace Data

    ''' <summary>
    ''' One database, reached through an ADO.NET provider (Microsoft.Data.SqlClient unless another
    ''' factory is given) and registered in DataBasics.DataSources under its DataSourceKey. It builds the
    ''' SQL Server statements of a QueryInformation, with [bracketed] names and values as @parameters,
    ''' runs them, and keeps the transactions begun on it.
    ''' </summary>
    Public Class DbDataSourceItem

        Private ReadOnly _ConnectionString As String
        Private ReadOnly _Factory As DbProviderFactory
        Private ReadOnly _Transactions As New System.Collections.Concurrent.ConcurrentDictionary(Of String, DbTransaction)
        Private ReadOnly _TransactionTables As New System.Collections.Concurrent.ConcurrentDictionary(Of String, List(Of DataTable))
        Private _DependencyStarted As Boolean = False

        ''' <summary>
        ''' Creates the data source. Without a factory it uses Microsoft.Data.SqlClient.
        ''' </summary>
        Public Sub New(ByVal DataSourceKey As String, ByVal ConnectionString As String, Optional ByVal Factory As DbProviderFactory = Nothing)
            Me.DataSourceKey = DataSourceKey
            _ConnectionString = ConnectionString
            _Factory = If(Factory, Microsoft.Data.SqlClient.SqlClientFactory.Instance)
        End Sub

        ''' <summary>
        ''' Gets the key under which the source is registered; "" is the default source.
        ''' </summary>
        Public ReadOnly Property DataSourceKey As String

        ''' <summary>
        ''' Gets whether the source is still the one registered under its key. It turns False when
        ''' another source is registered under the same key.
        ''' </summary>
        Public Property IsAvailable As Boolean
            Get
                Return _IsAvailable
            End Get
            Friend Set(ByVal value As Boolean)
                _IsAvailable = value
            End Set
        End Property
        Private _IsAvailable As Boolean = True

        ''' <summary>
        ''' Gets whether the business objects' BLOB statements (T-SQL DATALENGTH, SUBSTRING and .WRITE) can run
        ''' here: only on SQL Server, through Microsoft.Data.SqlClient.
        ''' </summary>
        Public ReadOnly Property SupportsIncrementalBlobRetrieval As Boolean
            Get
                Return TypeOf _Factory Is Microsoft.Data.SqlClient.SqlClientFactory
            End Get
        End Property

        ''' <summary>
        ''' Gets the open transactions, by transaction key. The data layer locks a transaction object
        ''' with Monitor while it saves a table in it.
        ''' </summary>
        Public ReadOnly Property Transactions As System.Collections.Concurrent.ConcurrentDictionary(Of String, DbTransaction)
            Get
                Return _Transactions
            End Get
        End Property

#Region " Transactions "

        ''' <summary>
        ''' Begins a transaction on a connection of its own and keeps it under the key.
        ''' </summary>
        Public Sub TransactionBegin(ByVal TransactionKey As String, ByVal IsoLevel As IsolationLevel)
            If _Transactions.ContainsKey(TransactionKey) Then
                Throw New DataLayerException("A transaction with the key [" & TransactionKey & "] has already been started.")
            End If
            _TransactionTables(TransactionKey) = New List(Of DataTable)
            _Transactions(TransactionKey) = OpenConnection().BeginTransaction(IsoLevel)
        End Sub

        ''' <summary>
        ''' Commits the transaction and closes its connection. The rows the transaction saved, in the
        ''' tables given to AddToTransactionTables, are then accepted, except rows with errors.
        ''' </summary>
        Public Sub TransactionCommit(ByVal TransactionKey As String)
            EndTransaction(TransactionKey, True)
        End Sub

        ''' <summary>
        ''' Rolls the transaction back and closes its connection. The saved rows stay pending, so they
        ''' can be saved again.
        ''' </summary>
        Public Sub TransactionRollback(ByVal TransactionKey As String)
            EndTransaction(TransactionKey, False)
        End Sub

        ''' <summary>
        ''' Records a table whose rows are saved in the transaction, so that the commit accepts them.
        ''' </summary>
        Public Sub AddToTransactionTables(ByVal TransactionKey As String, ByVal Table As DataTable)
            Dim Tables As List(Of DataTable) = _TransactionTables(TransactionKey)
            SyncLock Tables
                If Not Tables.Contains(Table) Then
                    Tables.Add(Table)
                End If
            End SyncLock
        End Sub

        Private Sub EndTransaction(ByVal TransactionKey As String, ByVal Commit As Boolean)
            Dim Transaction As DbTransaction = _Transactions(TransactionKey)
            Dim Connection As DbConnection = Transaction.Connection
            Dim Tables As List(Of DataTable) = Nothing
            Try
                If Commit Then
                    Transaction.Commit()
                    _TransactionTables.TryRemove(TransactionKey, Tables)
                    For Each Table As DataTable In Tables
                        SyncLock Table
                            For Each Row As DataRow In Table.Select("", "", DataViewRowState.ModifiedCurrent Or DataViewRowState.Added Or DataViewRowState.Deleted)
                                If Not Row.HasErrors Then
                                    Row.AcceptChanges()
                                End If
                            Next
                        End SyncLock
                    Next
                Else
                    Transaction.Rollback()
                End If
            Finally
                _Transactions.TryRemove(TransactionKey, Transaction)
                _TransactionTables.TryRemove(TransactionKey, Tables)
                Connection.Dispose()
            End Try
        End Sub

#End Region

#Region " Saving rows "

        ''' <summary>
        ''' Inserts, updates or deletes one row as QueryInfo says and returns the rows affected. The
        ''' server key of an auto-incremented insert (SELECT @@IDENTITY) and the row version fields are
        ''' written back into the row. When an update or delete touches no row, ConcurrencyHandler is
        ''' asked what to do: ResaveLocalData writes the row again, AcceptServerData leaves the server as
        ''' it is (a deleted row is then accepted) and Cancel reports the conflict through
        ''' RowErrorHandler. Exceptions, such as a DataLayerSavingException thrown by the handler, pass
        ''' through unchanged.
        ''' </summary>
        Public Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal Row As DataRow,
                                  ByVal ConcurrencyHandler As Func(Of DataRow, ConcurrencyExceptionHandlingOptions),
                                  ByVal RowErrorHandler As Action(Of DataRow, String)) As Integer
            Using Command As DbCommand = CreateDbCommand(QueryInfo)
                If QueryInfo.IsTransactional Then
                    Command.Transaction = _Transactions(QueryInfo.TransactionKey)
                End If

                Do
                    SyncLock Row.Table
                        For Each Param As DbParameter In Command.Parameters
                            If Param.Direction <> ParameterDirection.Output Then
                                Param.Value = Row(Param.SourceColumn, Param.SourceVersion)
                            End If
                        Next
                    End SyncLock

                    Dim RowsAffected As Integer = Execute(Command, Function(Cmd) WriteRow(QueryInfo, Cmd, Row))
                    If RowsAffected > 0 OrElse QueryInfo.QueryType = QueryTypeOptions.Insert Then
                        Return RowsAffected
                    End If

                    Select Case ConcurrencyHandler(Row)
                        Case ConcurrencyExceptionHandlingOptions.ResaveLocalData
                            ' The handler has brought the row into line with the server: write it again.
                        Case ConcurrencyExceptionHandlingOptions.AcceptServerData
                            SyncLock Row.Table
                                If Row.RowState = DataRowState.Deleted Then
                                    Row.AcceptChanges()
                                End If
                            End SyncLock
                            Return 0
                        Case Else
                            RowErrorHandler(Row, "The row was not saved because another user changed or deleted it on the server.")
                            Return 0
                    End Select
                Loop
            End Using
        End Function

        ''' <summary>
        ''' Runs the insert, update or delete on its open connection, writes the server's values back
        ''' into the row and returns the rows affected.
        ''' </summary>
        Private Function WriteRow(ByVal QueryInfo As QueryInformation, ByVal Command As DbCommand, ByVal Row As DataRow) As Integer
            Dim RowsAffected As Integer = Command.ExecuteNonQuery()

            If Command.CommandType = CommandType.StoredProcedure Then
                ' The procedure returns the rows affected, the server key and the row versions through
                ' its output parameters.
                RowsAffected = CInt(Command.Parameters(QueryInfo.StoredProcedureParameterPrefix & "RowsAffected").Value)
                If RowsAffected > 0 Then
                    SyncLock Row.Table
                        For Each Param As DbParameter In Command.Parameters
                            If Param.Direction <> ParameterDirection.Input AndAlso Param.SourceColumn.Length > 0 Then
                                Row(Param.SourceColumn) = Param.Value
                            End If
                        Next
                    End SyncLock
                End If
                Return RowsAffected
            End If

            If RowsAffected = 0 OrElse QueryInfo.QueryType = QueryTypeOptions.Delete Then
                Return RowsAffected
            End If

            If QueryInfo.QueryType = QueryTypeOptions.Insert AndAlso QueryInfo.PrimaryKeyFieldIsAutoInc Then
                Using Identity As DbCommand = Command.Connection.CreateCommand()
                    Identity.Transaction = Command.Transaction
                    Identity.CommandText = "SELECT @@IDENTITY"
                    Dim ServerKey As Object = Identity.ExecuteScalar()
                    SyncLock Row.Table
                        Row(QueryInfo.PrimaryKeyFields(0)) = ServerKey
                    End SyncLock
                End Using
            End If

            If QueryInfo.RowVersionFields.Count > 0 Then
                ' Read the row versions the server wrote, by the row's (new) key.
                Dim Versions As New QueryInformation()
                Versions.TableName = QueryInfo.TableName
                Versions.TableSchema = QueryInfo.TableSchema
                Versions.FieldDbTypes = QueryInfo.FieldDbTypes
                Versions.Fields.AddRange(QueryInfo.RowVersionFields)
                SyncLock Row.Table
                    Versions.WhereStatements.Add(New WhereStatement(QueryInfo.PrimaryKeyFields,
                        New ArrayList(QueryInfo.PrimaryKeyFields.Select(Function(Field) Row(Field)).ToArray()), WhereStatementTypeOptions.PrimaryKeyEquals))
                End SyncLock

                Using Read As DbCommand = CreateDbCommand(Versions)
                    Read.Connection = Command.Connection
                    Read.Transaction = Command.Transaction
                    Using Reader As DbDataReader = Read.ExecuteReader()
                        If Reader.Read() Then
                            SyncLock Row.Table
                                For Index As Integer = 0 To Versions.Fields.Count - 1
                                    Row(Versions.Fields(Index)) = Reader.GetValue(Index)
                                Next
                            End SyncLock
                        End If
                    End Using
                End Using
            End If

            Return RowsAffected
        End Function

        ''' <summary>
        ''' Ends the caching of update commands for a saved table. This source builds a new command for
        ''' each row, so there is nothing to end.
        ''' </summary>
        Public Sub EndUpdateCommandCaching(ByVal Table As DataTable, ByVal Transactional As Boolean)
        End Sub

#End Region

#Region " Building commands "

        ''' <summary>
        ''' Builds the command of a QueryInformation, without a connection. A select, and a delete
        ''' that has WhereStatements (instead of its key), takes its WhereStatements' values. The
        ''' parameters of an insert, update or delete name their field in SourceColumn and the row
        ''' version to read in SourceVersion: the current values to write, the
        ''' original key and field values to find the row by, and the current row version (NULL skips
        ''' the check) for an update. With UseStoredProcedure they are named prefix + field (+ "_ORG" for
        ''' the original values of an update), the server's values come back through Output parameters
        ''' and the first parameter, prefix + "RowsAffected", is an Output parameter for the rows affected.
        ''' </summary>
        Public Function CreateDbCommand(ByVal QueryInfo As QueryInformation) As DbCommand
            Dim Command As DbCommand = _Factory.CreateCommand()
            Dim Table As String = If(QueryInfo.TableSchema.Length > 0, Quote(QueryInfo.TableSchema) & ".", "") & Quote(QueryInfo.TableName)

            If QueryInfo.UseStoredProcedure AndAlso QueryInfo.QueryType <> QueryTypeOptions.Select Then
                Command.CommandType = CommandType.StoredProcedure
                Command.CommandText = QueryInfo.StoredProcedureName
                Dim RowsAffected As DbParameter = AddParameter(Command, QueryInfo, "", DataRowVersion.Current, ParameterDirection.Output)
                RowsAffected.ParameterName = QueryInfo.StoredProcedureParameterPrefix & "RowsAffected"
                RowsAffected.DbType = DbType.Int32
            End If

            Select Case QueryInfo.QueryType
                Case QueryTypeOptions.Select
                    Command.CommandText = "SELECT " & String.Join(", ", QueryInfo.Fields.Select(AddressOf Quote)) & " FROM " & Table & WhereClause(Command, QueryInfo)

                Case QueryTypeOptions.Insert
                    Dim Columns As New List(Of String)(QueryInfo.Fields)
                    Dim Values As New List(Of String)
                    If Not QueryInfo.PrimaryKeyFieldIsAutoInc Then
                        Columns.AddRange(QueryInfo.PrimaryKeyFields)
                    End If
                    For Each Field As String In Columns
                        Values.Add(AddParameter(Command, QueryInfo, Field, DataRowVersion.Current).ParameterName)
                    Next
                    If Command.CommandType = CommandType.StoredProcedure Then
                        For Each Field As String In If(QueryInfo.PrimaryKeyFieldIsAutoInc, QueryInfo.PrimaryKeyFields, New String() {}).Concat(QueryInfo.RowVersionFields)
                            AddParameter(Command, QueryInfo, Field, DataRowVersion.Current, ParameterDirection.Output)
                        Next
                    Else
                        Command.CommandText = "INSERT INTO " & Table & " (" & String.Join(", ", Columns.Select(AddressOf Quote)) & ") VALUES (" & String.Join(", ", Values) & ")"
                    End If

                Case QueryTypeOptions.Update
                    Dim Assignments As New List(Of String)
                    For Each Field As String In QueryInfo.Fields
                        Assignments.Add(Quote(Field) & " = " & AddParameter(Command, QueryInfo, Field, DataRowVersion.Current).ParameterName)
                    Next
                    Dim Where As String = KeyAndConcurrencyClause(Command, QueryInfo)
                    If Command.CommandType = CommandType.Text Then
                        Command.CommandText = "UPDATE " & Table & " SET " & String.Join(", ", Assignments) & " WHERE " & Where
                    End If

                Case QueryTypeOptions.Delete
                    Dim Where As String = If(QueryInfo.WhereStatements.Count > 0, WhereClause(Command, QueryInfo), " WHERE " & KeyAndConcurrencyClause(Command, QueryInfo))
                    If Command.CommandType = CommandType.Text Then
                        Command.CommandText = "DELETE FROM " & Table & Where
                    End If
            End Select

            Return Command
        End Function

        ''' <summary>
        ''' Returns the WHERE text that finds the row of an update or delete: its original key, and the
        ''' check that ConcurrencyType asks for.
        ''' </summary>
        Private Function KeyAndConcurrencyClause(ByVal Command As DbCommand, ByVal QueryInfo As QueryInformation) As String
            Dim Conditions As New List(Of String)
            Dim Param As String

            For Each Field As String In QueryInfo.PrimaryKeyFields
                Conditions.Add(Quote(Field) & " = " & AddParameter(Command, QueryInfo, Field, DataRowVersion.Original).ParameterName)
            Next

            Select Case QueryInfo.ConcurrencyType
                Case ConcurrencyTypeOptions.OptimisticAllFields
                    Dim NativeType As Integer
                    For Each Field As String In QueryInfo.Fields
                        ' SQL Server cannot compare text, ntext and image values.
                        If Array.IndexOf(QueryInfo.PrimaryKeyFields, Field) < 0 AndAlso Not (QueryInfo.FieldNativeDbTypes.TryGetValue(Field, NativeType) AndAlso
                            (NativeType = SqlDbType.Text OrElse NativeType = SqlDbType.NText OrElse NativeType = SqlDbType.Image)) Then
                            Param = AddParameter(Command, QueryInfo, Field, DataRowVersion.Original).ParameterName
                            Conditions.Add("(" & Quote(Field) & " = " & Param & " OR (" & Quote(Field) & " IS NULL AND " & Param & " IS NULL))")
                        End If
                    Next

                Case ConcurrencyTypeOptions.OptimisticRowVersion
                    ' A deleted row has only its original row version; an update compares the current one,
                    ' which the data layer sets to NULL to write over a conflict.
                    Dim Version As DataRowVersion = If(QueryInfo.QueryType = QueryTypeOptions.Delete, DataRowVersion.Original, DataRowVersion.Current)
                    Dim Direction As ParameterDirection = If(Command.CommandType = CommandType.StoredProcedure AndAlso QueryInfo.QueryType = QueryTypeOptions.Update, ParameterDirection.InputOutput, ParameterDirection.Input)
                    For Each Field As String In QueryInfo.RowVersionFields
                        Param = AddParameter(Command, QueryInfo, Field, Version, Direction).ParameterName
                        Conditions.Add("(" & Quote(Field) & " = " & Param & " OR " & Param & " IS NULL)")
                    Next
            End Select

            Return String.Join(" AND ", Conditions)
        End Function

        ''' <summary>
        ''' Returns " WHERE ..." for the WhereStatements of a select or delete, or "" when it has none.
        ''' Each statement matches one of its value tuples; one without values matches no row.
        ''' </summary>
        Private Function WhereClause(ByVal Command As DbCommand, ByVal QueryInfo As QueryInformation) As String
            If QueryInfo.WhereStatements.Count = 0 Then
                Return ""
            End If

            Dim Statements As New List(Of String)
            For Each Statement As WhereStatement In QueryInfo.WhereStatements
                Dim FieldCount As Integer = Statement.Fields.Length
                Dim Tuples As New List(Of String)
                For Start As Integer = 0 To Statement.Values.Count - FieldCount Step FieldCount
                    Dim Parts As New List(Of String)
                    For Index As Integer = 0 To FieldCount - 1
                        Dim Param As DbParameter = AddParameter(Command, QueryInfo, Statement.Fields(Index), DataRowVersion.Current)
                        Param.Value = Statement.Values(Start + Index)
                        Parts.Add(Quote(Statement.Fields(Index)) & " = " & Param.ParameterName)
                    Next
                    Tuples.Add("(" & String.Join(" AND ", Parts) & ")")
                Next
                Statements.Add(If(Tuples.Count = 0, "1 = 0", "(" & String.Join(" OR ", Tuples) & ")"))
            Next

            Return " WHERE " & String.Join(" AND ", Statements)
        End Function

        ''' <summary>
        ''' Adds a parameter for a field, typed by FieldDbTypes, and returns it.
        ''' </summary>
        Private Function AddParameter(ByVal Command As DbCommand, ByVal QueryInfo As QueryInformation, ByVal Field As String,
                                      ByVal Version As DataRowVersion, Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As DbParameter
            Dim Param As DbParameter = Command.CreateParameter()
            Dim FieldType As DbType

            If Command.CommandType = CommandType.StoredProcedure Then
                Param.ParameterName = QueryInfo.StoredProcedureParameterPrefix & Field &
                    If(QueryInfo.QueryType = QueryTypeOptions.Update AndAlso Version = DataRowVersion.Original, "_ORG", "")
            Else
                Param.ParameterName = "@p" & Command.Parameters.Count
            End If
            Param.SourceColumn = Field
            Param.SourceVersion = Version
            Param.Direction = Direction
            If QueryInfo.FieldDbTypes.TryGetValue(Field, FieldType) Then
                Param.DbType = FieldType
            End If

            Command.Parameters.Add(Param)
            Return Param
        End Function

        Private Shared Function Quote(ByVal Name As String) As String
            Return "[" & Name.Replace("]", "]]") & "]"
        End Function

#End Region

#Region " Running commands "

        ''' <summary>
        ''' Runs the statement and returns the first column of the first row.
        ''' </summary>
        Public Function ExecuteScalar(ByVal Statement As String) As Object
            Return DisposeAfter(Of Object)(CreateCommand(Statement), AddressOf ExecuteScalar)
        End Function

        ''' <summary>
        ''' Runs the command (on its transaction's connection, if it has one) and returns the first
        ''' column of the first row.
        ''' </summary>
        Public Function ExecuteScalar(ByVal Command As DbCommand) As Object
            Return Execute(Command, Function(Cmd) Cmd.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Runs the statement of the QueryInformation and returns the first column of the first row.
        ''' </summary>
        Public Function ExecuteScalar(ByVal QueryInfo As QueryInformation) As Object
            Return DisposeAfter(Of Object)(CreateDbCommand(QueryInfo), AddressOf ExecuteScalar)
        End Function

        ''' <summary>
        ''' Runs the statement and returns the rows affected.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal Statement As String) As Integer
            Return DisposeAfter(Of Integer)(CreateCommand(Statement), AddressOf ExecuteNonQuery)
        End Function

        ''' <summary>
        ''' Runs the command (on its transaction's connection, if it has one) and returns the rows
        ''' affected. The command is not disposed, so its output parameters can be read.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal Command As DbCommand) As Integer
            Return Execute(Command, Function(Cmd) Cmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Runs the statement of the QueryInformation and returns the rows affected.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal QueryInfo As QueryInformation) As Integer
            Return DisposeAfter(Of Integer)(CreateDbCommand(QueryInfo), AddressOf ExecuteNonQuery)
        End Function

        ''' <summary>
        ''' Runs a stored procedure with the given parameters and returns the rows affected (NonQuery),
        ''' the first column of the first row (Scalar) or the rows (DataTable).
        ''' </summary>
        Public Function ExecuteStoredProcedure(ByVal SprocName As String, ByVal ExecutionType As DbCommandExecutionType, ByVal Parameters() As DbParameter) As Object
            Using Command As DbCommand = CreateCommand(SprocName)
                Command.CommandType = CommandType.StoredProcedure
                Command.Parameters.AddRange(Parameters)
                Select Case ExecutionType
                    Case DbCommandExecutionType.NonQuery
                        Return ExecuteNonQuery(Command)
                    Case DbCommandExecutionType.Scalar
                        Return ExecuteScalar(Command)
                    Case Else
                        Return GetDataTable(Command, Nothing)
                End Select
            End Using
        End Function

        ''' <summary>
        ''' Runs the statement and returns its rows.
        ''' </summary>
        Public Function GetDataTable(ByVal Statement As String, ByVal Callback As Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
            Return DisposeAfter(CreateCommand(Statement), Function(Command) GetDataTable(Command, Callback))
        End Function

        ''' <summary>
        ''' Runs the select of the QueryInformation and returns its rows.
        ''' </summary>
        Public Function GetDataTable(ByVal QueryInfo As QueryInformation, ByVal Callback As Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
            Return DisposeAfter(CreateDbCommand(QueryInfo), Function(Command) GetDataTable(Command, Callback))
        End Function

        ''' <summary>
        ''' Runs the command and returns its rows. When a callback is given and the command is a
        ''' SqlCommand, the callback is registered as a SqlDependency on it, so SQL Server calls it once
        ''' when the selected data changes; other providers have no notifications.
        ''' </summary>
        Public Function GetDataTable(ByVal Command As DbCommand, ByVal Callback As Microsoft.Data.SqlClient.OnChangeEventHandler) As DataTable
            If Callback IsNot Nothing AndAlso TypeOf Command Is Microsoft.Data.SqlClient.SqlCommand Then
                If Not _DependencyStarted Then
                    Microsoft.Data.SqlClient.SqlDependency.Start(_ConnectionString)
                    _DependencyStarted = True
                End If
                Dim Dependency As New Microsoft.Data.SqlClient.SqlDependency(DirectCast(Command, Microsoft.Data.SqlClient.SqlCommand))
                AddHandler Dependency.OnChange, Callback
            End If

            Return Execute(Command, Function(Cmd)
                                        Dim Table As New DataTable()
                                        Using Adapter As DbDataAdapter = _Factory.CreateDataAdapter()
                                            Adapter.SelectCommand = Cmd
                                            Adapter.Fill(Table)
                                        End Using
                                        Return Table
                                    End Function)
        End Function

        ''' <summary>
        ''' Returns Work's result for the command, then disposes the command.
        ''' </summary>
        Private Shared Function DisposeAfter(Of T)(ByVal Command As DbCommand, ByVal Work As Func(Of DbCommand, T)) As T
            Using Command
                Return Work(Command)
            End Using
        End Function

        ''' <summary>
        ''' Returns a command of this source's provider for the statement, without a connection.
        ''' </summary>
        Friend Function CreateCommand(ByVal Statement As String) As DbCommand
            Dim Command As DbCommand = _Factory.CreateCommand()
            Command.CommandText = Statement
            Return Command
        End Function

        Private Function OpenConnection() As DbConnection
            Dim Connection As DbConnection = _Factory.CreateConnection()
            Connection.ConnectionString = _ConnectionString
            Connection.Open()
            Return Connection
        End Function

        ''' <summary>
        ''' Runs Work with the command on an open connection: the connection of the command's
        ''' transaction, one command at a time, or else a new connection closed afterwards.
        ''' </summary>
        Private Function Execute(Of T)(ByVal Command As DbCommand, ByVal Work As Func(Of DbCommand, T)) As T
            If Command.Transaction IsNot Nothing Then
                SyncLock Command.Transaction.Connection
                    Command.Connection = Command.Transaction.Connection
                    Return Work(Command)
                End SyncLock
            End If

            Using Connection As DbConnection = OpenConnection()
                Command.Connection = Connection
                Return Work(Command)
            End Using
        End Function

#End Region

    End Class

End Namespace
