Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports System.Data.Common
Imports System.Security.Principal
Imports Microsoft.Data.SqlClient
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.Security

Namespace Data

Public Class DataLayer : Implements IDisposable

    'Internal variables
    Protected Sub New()
        'prevents normal class creation
    End Sub
    Private _BusinessObject As BusinessLayer
    ''' <summary>
    ''' Holds the column name that EqualsNameCaseInsensitive compares against. It must be assigned
    ''' immediately before each AllFieldsList.Find call. Each thread has its own, because the save's
    ''' workers build their statements at the same time.
    ''' </summary>
    <ThreadStatic()> Private Shared _FindName As String
    ''' <summary>
    ''' Set by NotificationReceived for any notification other than Invalid, and cleared after a
    ''' completed save.
    ''' </summary>
    Private _HasServerDataChanges As Boolean = False
    Private _InternalDataSource As DbDataSourceItem = Nothing
    ''' <summary>
    ''' When set and InvokeRequired is True, the BeforeSave, AfterSave and ServerDataChanged events
    ''' are raised on its thread through Invoke.
    ''' </summary>
    Friend Property SyncObject() As ISynchronizeInvoke = Nothing

    Private _SaveErrors As New DataLayerSaveErrorCollection()
    Private _SaveException As DataLayerSavingException

    Private _SaveResult As SaveUndoResult = SaveUndoResult.NoChange
    Private _UpdatingRecords() As DataRow
    Private _UpdatingTablePosition As Integer
    Private _UpdatingTablePosition_Lock As New Object()

    ''' <summary>
    ''' Sum of rows affected across all workers. This lock also guards _SaveResult writes in the
    ''' worker loop.
    ''' </summary>
    Private _UpdatingTableRowsAffected As Integer
    Private _UpdatingTableRowsAffected_Lock As New Object()

    Private _UpdatingPrimaryKeyField_Lock As New Object()

    ''' <summary>
    ''' The starting thread raises the first counter, and each worker raises the second once when it
    ''' finishes.
    ''' </summary>
    Private _UpdatingTableThreadsToComplete As Integer
    Private _UpdatingTableThreadsCompleted As Integer
    Private _UpdatingTableThreadsCompleted_Lock As New Object()

    'Table to hold all the post save 1-row errors so that they can be translated to the data table at the end of the save.
    Private Shared _RowErrors As New Dictionary(Of DataTable, Dictionary(Of DataRow, String))


    'Private functions
    Private ReadOnly Property _DataSource() As DbDataSourceItem
        Get
            ' The cached item is kept while IsAvailable is True. Otherwise it is looked up again
            ' by the business object's current DataSourceKey, which throws DataLayerException if
            ' that key is not registered.
            If Not (_InternalDataSource.IsAvailable) Then
                ResetDataSource()
            End If
            Return _InternalDataSource
        End Get
    End Property

    ''' <summary>
    ''' These properties read the business object on every access, so changes to its settings apply
    ''' on the next use.
    ''' </summary>
    Private ReadOnly Property _TableName() As String
        Get
            Return _BusinessObject.TableName
        End Get
    End Property

    Private ReadOnly Property _TableNameAndSchema() As String
        Get
            Return _BusinessObject.TableNameAndSchema
        End Get
    End Property

    Private ReadOnly Property _TableSchema() As String
        Get
            Return _BusinessObject.TableSchema
        End Get
    End Property

    Private ReadOnly Property _PrimaryKeyFields() As String()
        Get
            Return _BusinessObject.PrimaryKeyFields
        End Get
    End Property

    Private ReadOnly Property _Database() As String
        Get
            Return _BusinessObject.Database
        End Get
    End Property

    Private ReadOnly Property _ErrorSavingMode() As ErrorSavingOptions
        Get
            Return _BusinessObject.ErrorSavingMode
        End Get
    End Property

    Private ReadOnly Property _AcceptRowChangesMode() As AcceptRowChangesOptions
        Get
            Return _BusinessObject.AcceptRowChangesMode
        End Get
    End Property

    Private ReadOnly Property _DataAccessLayerThreads() As Integer
        Get
            Return _BusinessObject.DataAccessLayerThreads
        End Get
    End Property

    Private ReadOnly Property _FieldDbTypes() As Dictionary(Of String, DbType)
        Get
            Return _BusinessObject.FieldDbTypes
        End Get
    End Property

    Private ReadOnly Property _FieldLengths() As Dictionary(Of String, Integer)
        Get
            Return _BusinessObject.FieldLengths
        End Get
    End Property

    Private ReadOnly Property _DataSourceKey() As String
        Get
            Return _BusinessObject.DataSourceKey
        End Get
    End Property


    'The DataSources property allows external access to the DatabaseSources collection.
    Public Shared ReadOnly Property DataSources() As DataSourceCollection
        Get
            Return DataBasics.DataSources
        End Get
    End Property


    'The BeforeSave event module
    Public Event BeforeSave(ByVal e As BeforeSaveUndoEventArgs)
    Public Event AfterSave(ByVal e As AfterSaveUndoEventArgs)
    Public Event ServerDataChanged(ByVal e As SqlNotificationEventArgs)

    Private Delegate Sub BeforeSave_Delegate(ByVal e As BeforeSaveUndoEventArgs)
    Private Delegate Sub AfterSave_Delegate(ByVal e As AfterSaveUndoEventArgs)
    Private Delegate Sub ServerDataChanged_Delegate(ByVal e As SqlNotificationEventArgs)

    Private Sub InvokeBeforeSave(ByVal e As BeforeSaveUndoEventArgs)
        'This methods is called when the BeforeSave event needs to be raised using the sync object.
        RaiseEvent BeforeSave(e)
    End Sub

    Private Sub InvokeAfterSave(ByVal e As AfterSaveUndoEventArgs)
        'This methods is called when the after save event needs to be raised using the sync object.
        RaiseEvent AfterSave(e)
    End Sub

    Private Sub InvokeServerDataChanged(ByVal e As SqlNotificationEventArgs)
        'This methods is called when the server data changed event needs to be raised using the sync object.
        RaiseEvent ServerDataChanged(e)
    End Sub

    ''' <summary>
    ''' Invoke blocks until the handler has finished on the sync thread. A Cancel set by the handler
    ''' is therefore visible when this returns.
    ''' </summary>
    Private Sub RaiseBeforeSaveEvent(ByVal e As BeforeSaveUndoEventArgs)
        'Handles the raising of the before save event so that it happens in a sync-safe manner.
        If (Not _SyncObject Is Nothing) AndAlso _SyncObject.InvokeRequired Then
            _SyncObject.Invoke(New BeforeSave_Delegate(AddressOf InvokeBeforeSave), New Object() {e})
        Else
            RaiseEvent BeforeSave(e)
        End If
    End Sub

    Private Sub RaiseAfterSaveEvent(ByVal e As AfterSaveUndoEventArgs)
        'Handles the raising of the after save event so that it happens in a sync-safe manner.
        If (Not _SyncObject Is Nothing) AndAlso _SyncObject.InvokeRequired Then
            _SyncObject.Invoke(New AfterSave_Delegate(AddressOf InvokeAfterSave), New Object() {e})
        Else
            RaiseEvent AfterSave(e)
        End If
    End Sub

    Private Sub RaiseServerDataChangedEvent(ByVal e As SqlNotificationEventArgs)
        'Handles the raising of the server data changed event so that it happens in a sync-safe manner.
        If (Not _SyncObject Is Nothing) AndAlso _SyncObject.InvokeRequired Then
            _SyncObject.Invoke(New ServerDataChanged_Delegate(AddressOf InvokeServerDataChanged), New Object() {e})
        Else
            RaiseEvent ServerDataChanged(e)
        End If
    End Sub


    'The ConcurrencyException event module
    Private _Handler_ConcurrencyException As ConcurrencyExceptionEventHandler

    ''' <summary>
    ''' Unlike the save events, this event is not marshalled through SyncObject. Handlers run on
    ''' whichever thread hit the conflict, which is a worker thread when DataAccessLayerThreads is
    ''' greater than 1, and they may run on several threads at once.
    ''' </summary>
    Public Custom Event ConcurrencyException As ConcurrencyExceptionEventHandler
        AddHandler(ByVal value As ConcurrencyExceptionEventHandler)
            _Handler_ConcurrencyException = DirectCast([Delegate].Combine(_Handler_ConcurrencyException, value), ConcurrencyExceptionEventHandler)
        End AddHandler
        RemoveHandler(ByVal value As ConcurrencyExceptionEventHandler)
            _Handler_ConcurrencyException = DirectCast([Delegate].Remove(_Handler_ConcurrencyException, value), ConcurrencyExceptionEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal e As ConcurrencyExceptionEventArgs)
            If _Handler_ConcurrencyException IsNot Nothing Then
                _Handler_ConcurrencyException.Invoke(e)
            End If
        End RaiseEvent
    End Event
    Public Delegate Sub ConcurrencyExceptionEventHandler(ByVal e As ConcurrencyExceptionEventArgs)


    ''' <summary>
    ''' Looks only at errors collected during the current save, not at the row's own RowError.
    ''' </summary>
    Private Function RowHasErrors(ByVal Row As DataRow) As Boolean
        'Determines whether the row has an associated error in the _RowErrors table.

        Dim HasErrors As Boolean = False

        SyncLock _RowErrors
            If _RowErrors.ContainsKey(Row.Table) AndAlso _RowErrors(Row.Table).ContainsKey(Row) Then
                HasErrors = True
            End If
        End SyncLock

        Return HasErrors
    End Function

    ''' <summary>
    ''' Overwrites RowError with the text collected for each row, then drops the table's entry so
    ''' the next save of the table starts with none. Rows without an entry keep their current
    ''' RowError.
    ''' </summary>
    Private Sub SetAllErrorsOnRows(ByVal SavingTable As DataTable)
        'Goes through and sets all the post save errors on the rows in the table.

        SyncLock _RowErrors
            If _RowErrors.ContainsKey(SavingTable) Then
                For Each Row As DataRow In _RowErrors(SavingTable).Keys
                    Row.RowError = _RowErrors(SavingTable)(Row)
                Next

                _RowErrors.Remove(SavingTable)
            End If
        End SyncLock
    End Sub

    Private Sub SetDataSource(ByVal NewDataSourceKey As String)
        'Attaches this instance of the class to the appropriate DataSource object (connection string) based on the provided key.
        
        If Not (DataSources.ContainsKey(NewDataSourceKey)) Then
            Throw New DataLayerException("The DataSourceKey [" & NewDataSourceKey & "] was not found within the available DataSources.")
        End If

        _InternalDataSource = DataSources(NewDataSourceKey)
    End Sub

    ''' <summary>
    ''' Nothing and DBNull.Value count as equal to each other and to nothing else. The special array
    ''' and DateTime comparisons run only after Equals fails, and they are chosen by value1's type.
    ''' Example: a boxed Integer 5 against a boxed Long 5 fails Equals, takes neither branch, and is
    ''' reported as not equal.
    ''' </summary>
    Private Function AreEqual(ByVal value1 As Object, ByVal value2 As Object) As Boolean
        'This function compares the value1 variable against the value2 variable and determines if they are 'equal'.
        'The primary difference between this function and Object.Equals is that this function uses custom logic to
        'compare arrays and datetimes.  Otherwise, it uses a standard Equals() call.  

        'Check to see if value1 is null or DBNull.Value.
        If value1 Is Nothing OrElse value1 Is DBNull.Value Then
            If value2 Is Nothing OrElse value2 Is DBNull.Value Then
                Return True
            Else
                Return False
            End If
        End If

        'Check to see if value2 doesn't equal value1.
        If value2 Is Nothing OrElse value2 Is DBNull.Value Then
            Return False
        End If

        'Now do the actual value comparison since one or both values might have x-data types.
        If Not value1.Equals(value2) Then
            If value1.GetType.IsArray Then
                'The values are not equal.  Because they are both arrays, get the values for comparison.
                Return DataBasics.CompareArray(DirectCast(value1, Array), DirectCast(value2, Array))
            ElseIf (value1.GetType Is GetType(DateTime)) Then
                'The values are not equal.  They are both DateTime values, so get the values for the comparison.
                Return DataBasics.CompareDateTime(CDate(value1), CDate(value2))
            End If

            'The values are seemingly not equal.
            Return False
        End If

        'The values are equal.
        Return True

    End Function
    
    ''' <summary>
    ''' The message goes both into _RowErrors, which is written onto the row at the end of the save,
    ''' and into _SaveErrors. ThrowNow throws an exception built from all errors collected so far,
    ''' which abandons the concurrency handler without returning a value.
    ''' </summary>
    Private Sub AddNewSaveError(ByVal Ex As Exception, ByVal ErrorType As DataLayerSaveErrorTypeOptions, ByVal LocalRow As DataRow, ByVal ServerRow As DataRow, ByVal ThrowNow As Boolean)
        AddRowError(LocalRow, Ex.Message)
        _SaveErrors.Add(New DataLayerSaveError(Ex, ErrorType, LocalRow, ServerRow))

        'This exception handling is for scenarios for SaveNow = True that invoke concurrency refresh
        ' and do not allow for catching of saving errors.  Bit of a kludge.
        If ThrowNow Then
            Throw DataLayerSavingException.CreateNew(_SaveErrors)
        End If
    End Sub

    Private Function StringCollectionContains(ByVal Collection As System.Collections.Specialized.StringCollection, ByVal Field As String) As Boolean
        Dim Contains As Boolean = False
        Contains = Collection.Contains(Field)
        If Not (Contains) Then
            'This most likely signifies that a case difference exists.
            Dim Enumerator As System.Collections.Specialized.StringEnumerator = Collection.GetEnumerator()
            While Enumerator.MoveNext
                If Enumerator.Current().Equals(Field, System.StringComparison.OrdinalIgnoreCase) Then
                    Contains = True
                    Exit While
                End If
            End While
        End If

        Return Contains
    End Function

    ''' <summary>
    ''' Table columns are matched to AllFieldsList ignoring case, and the business object's spelling
    ''' is used from then on. Columns it does not list are ignored. Primary key and row version
    ''' columns are kept apart from the ordinary fields.
    ''' </summary>
    Private Function BuildInsertInfo(ByVal UpdatingTable As DataTable, ByVal Transactional As Boolean, ByVal TransactionKey As String) As QueryInformation
        'Generates a QueryInformation object for insert operations.  And runs some business logic to figure out what should go in the
        'insert statement, and what shouldn't.

        'Initial create the QueryInfo object, and variables for use in this method.
        Dim QueryInfo As New QueryInformation()
        Dim PrimaryKeys As New List(Of String)
        Dim InsertColumn As DataColumn

        'Load the database information for the query type.
        QueryInfo.QueryType = QueryTypeOptions.Insert
        QueryInfo.TableName = _BusinessObject.TableName
        QueryInfo.TableSchema = _BusinessObject.TableSchema
        QueryInfo.OracleSequenceName = _BusinessObject.OracleSequenceName        
        QueryInfo.ShouldNativeDbTypesBeConverted = _BusinessObject.ShouldNativeDbTypesBeConverted

        'Load the stored procedure information if the insert is stored procedure based.
        QueryInfo.UseStoredProcedure = _BusinessObject.InsertUsingStoredProcedure
        ' When no procedure name is set, the name is derived. For example, schema "dbo" and table
        ' "Orders" give "dbo.Orders_Insert", and an empty schema gives "Orders_Insert".
        If _BusinessObject.InsertStoredProcedureName.Length = 0 Then
            If QueryInfo.TableSchema.Length > 0 Then
                QueryInfo.StoredProcedureName = QueryInfo.TableSchema & "." & _BusinessObject.TableName & "_Insert"
            Else
                QueryInfo.StoredProcedureName = _BusinessObject.TableName & "_Insert"
            End If
        Else
            QueryInfo.StoredProcedureName = _BusinessObject.InsertStoredProcedureName
        End If
        QueryInfo.StoredProcedureParameterPrefix = _BusinessObject.StoredProcedureParameterPrefix
        QueryInfo.ConcurrencyType = _BusinessObject.UpdateConcurrencyType

        'Loop through the columns in the table performing certain actions.
        For Each InsertColumn In UpdatingTable.Columns
            _FindName = InsertColumn.ColumnName
            Dim FoundName As String = _BusinessObject.AllFieldsList.Find(AddressOf EqualsNameCaseInsensitive)

            If Not (FoundName Is Nothing) Then

                'Exclude the field if it is excluded from insert.
                If Array.IndexOf(_BusinessObject.FieldsToExcludeFromInsert, FoundName) > -1 Then
                    'Skip this particular field
                Else

                    'Add the field as necessary based on its status as a primary key field.
                    If _BusinessObject.IsPrimaryKeyField(FoundName) Then
                        'Add it to the primary key fields collection.
                        PrimaryKeys.Add(FoundName)
                    ElseIf (_BusinessObject.RowVersionOrTimestampColumn.Equals(FoundName, System.StringComparison.OrdinalIgnoreCase)) Then
                        QueryInfo.RowVersionFields.Add(FoundName)
                    Else
                        'This is a normal field
                        QueryInfo.Fields.Add(FoundName)
                    End If
                End If
            End If
        Next

        QueryInfo.PrimaryKeyFields = PrimaryKeys.ToArray
        QueryInfo.PrimaryKeyFieldIsAutoInc = _BusinessObject.PrimaryKeyIsAutoIncremented
        QueryInfo.PrimaryKeyFieldIsUpdatable = _BusinessObject.PrimaryKeyIsUpdatable
        QueryInfo.FieldDbTypes = _BusinessObject.FieldDbTypes
        QueryInfo.FieldLengths = _BusinessObject.FieldLengths
        QueryInfo.FieldNativeDbTypes = _BusinessObject.FieldNativeDbTypes
        QueryInfo.IsTransactional = Transactional
        QueryInfo.TransactionKey = TransactionKey

        'Some validation.
        If QueryInfo.PrimaryKeyFields.Length <> _BusinessObject.PrimaryKeyFields.Length Then
            Throw New DataLayerException("Cannot create INSERT command because the updating DataTable does not contain columns for all PrimaryKeyFields.")
        End If

        If _BusinessObject.PrimaryKeyFields.Length = 0 Then
            Throw New DataLayerException("Cannot create INSERT command because the business object does not contain any PrimaryKeyFields.")
        End If

        If QueryInfo.PrimaryKeyFieldIsAutoInc Then
            If QueryInfo.PrimaryKeyFields.Length > 1 Then
                Throw New Exception("Cannot create INSERT command because a business object with PrimaryKeyIsAutoIncremented = True must " & _
                        "have exactly 1 primary key field.")
            End If

            ' The lookup into FieldDbTypes throws KeyNotFoundException if the key field has no
            ' entry there.
            If QueryInfo.FieldDbTypes(QueryInfo.PrimaryKeyFields(0)) = DbType.Guid AndAlso QueryInfo.UseStoredProcedure = False Then
                Throw New Exception("Cannot create INSERT command because a server-assigned GUID primary key can only be used " & _
                        "with an INSERT stored procedure.")
            End If

            Select Case QueryInfo.FieldDbTypes(QueryInfo.PrimaryKeyFields(0))
                Case DbType.Int16, DbType.Int32, DbType.Int64, DbType.Byte, _
                     DbType.Decimal, DbType.Double, DbType.SByte, _
                     DbType.Single, DbType.UInt16, DbType.UInt32, DbType.UInt64, _
                     DbType.VarNumeric, DbType.Guid
                    'Do nothing
                Case Else
                    Throw New Exception("Cannot create INSERT command because PrimaryKeyIsAutoIncremented = True and the " & _
                        "PrimaryKeyField is not a valid auto-increment data type.")
            End Select
        End If

        Return QueryInfo
    End Function

    ''' <summary>
    ''' The primary key always goes into the WHERE list. It is also written in the SET list only
    ''' when it is updatable and not auto-incremented. Listing a key field in
    ''' FieldsToExcludeFromUpdate makes the key count check below throw.
    ''' </summary>
    Private Function BuildUpdateInfo(ByVal UpdatingTable As DataTable, ByVal Transactional As Boolean, ByVal TransactionKey As String) As QueryInformation
        'Generates a QueryInformation object for update operations.  And runs some business logic to figure out what should go in the
        'update statement, and what shouldn't.

        'Initial create the QueryInfo object, and variables for use in this method.
        Dim QueryInfo As New QueryInformation()
        Dim PrimaryKeys As New List(Of String)
        Dim UpdateColumn As DataColumn

        'Load the database information for the query type.
        QueryInfo.QueryType = QueryTypeOptions.Update
        QueryInfo.TableName = _BusinessObject.TableName
        QueryInfo.TableSchema = _BusinessObject.TableSchema

        'Load the stored procedure information if the update is stored procedure based.
        QueryInfo.UseStoredProcedure = _BusinessObject.UpdateUsingStoredProcedure
        If _BusinessObject.UpdateStoredProcedureName.Length = 0 Then
            If QueryInfo.TableSchema.Length > 0 Then
                QueryInfo.StoredProcedureName = QueryInfo.TableSchema & "." & _BusinessObject.TableName & "_Update"
            Else
                QueryInfo.StoredProcedureName = _BusinessObject.TableName & "_Update"
            End If
        Else
            QueryInfo.StoredProcedureName = _BusinessObject.UpdateStoredProcedureName
        End If
        QueryInfo.StoredProcedureParameterPrefix = _BusinessObject.StoredProcedureParameterPrefix
        QueryInfo.ConcurrencyType = _BusinessObject.UpdateConcurrencyType
        QueryInfo.ShouldNativeDbTypesBeConverted = _BusinessObject.ShouldNativeDbTypesBeConverted

        'Loop through the columns in the table performing certain actions.
        For Each UpdateColumn In UpdatingTable.Columns
            _FindName = UpdateColumn.ColumnName

            Dim FoundName As String = _BusinessObject.AllFieldsList.Find(AddressOf EqualsNameCaseInsensitive)

            If Not (FoundName Is Nothing) Then

                'Exclude the field if it is excluded from the update per the business object.
                If Array.IndexOf(_BusinessObject.FieldsToExcludeFromUpdate, FoundName) > -1 Then
                    'Skip this particular field
                Else

                    'Figure out what we are trying to update exactly.
                    If _BusinessObject.IsPrimaryKeyField(FoundName) Then
                        'Make sure this field is not an auto-increment key.
                        If _BusinessObject.PrimaryKeyIsAutoIncremented = False AndAlso _
                            _BusinessObject.PrimaryKeyIsUpdatable Then
                            'The field is not an auto inc field.

                            'Add the field as a query field
                            QueryInfo.Fields.Add(FoundName)
                        End If

                        'Add the field as a WHERE field regardless.  Practically anything can be in the WHERE clause
                        PrimaryKeys.Add(FoundName)
                    ElseIf _BusinessObject.RowVersionOrTimestampColumn.Equals(FoundName, StringComparison.OrdinalIgnoreCase) Then
                        'The field is not a primary key field.
                        'Add the field as a rowversion column highlighted field
                        QueryInfo.RowVersionFields.Add(FoundName)
                    Else
                        'This is a normal field
                        QueryInfo.Fields.Add(FoundName)
                    End If
                End If
            End If
        Next

        QueryInfo.PrimaryKeyFields = PrimaryKeys.ToArray
        QueryInfo.PrimaryKeyFieldIsAutoInc = _BusinessObject.PrimaryKeyIsAutoIncremented
        QueryInfo.PrimaryKeyFieldIsUpdatable = _BusinessObject.PrimaryKeyIsUpdatable
        QueryInfo.FieldDbTypes = _BusinessObject.FieldDbTypes
        QueryInfo.FieldLengths = _BusinessObject.FieldLengths
        QueryInfo.FieldNativeDbTypes = _BusinessObject.FieldNativeDbTypes
        QueryInfo.IsTransactional = Transactional
        QueryInfo.TransactionKey = TransactionKey


        'Some validation.
        If _BusinessObject.PrimaryKeyFields.Length = 0 Then
            Throw New DataLayerException("Cannot create UPDATE command because the business object does not contain any PrimaryKeyFields.")
        End If

        If _BusinessObject.PrimaryKeyFields.Length <> QueryInfo.PrimaryKeyFields.Length Then
            Throw New DataLayerException("Cannot create UPDATE command because the updating DataTable does not contain " & _
                "columns for all PrimaryKeyFields.")
        End If

        If QueryInfo.PrimaryKeyFieldIsAutoInc Then
            If QueryInfo.PrimaryKeyFields.Length > 1 Then
                Throw New Exception("Cannot create UPDATE command because a business object with PrimaryKeyIsAutoIncremented = True must " & _
                        "have exactly 1 primary key field.")
            End If

            Select Case QueryInfo.FieldDbTypes(QueryInfo.PrimaryKeyFields(0))
                Case DbType.Int16, DbType.Int32, DbType.Int64, DbType.Byte, _
                     DbType.Decimal, DbType.Double, DbType.SByte, _
                     DbType.Single, DbType.UInt16, DbType.UInt32, DbType.UInt64, _
                     DbType.VarNumeric, DbType.Guid
                    'Do nothing
                Case Else
                    Throw New Exception("Cannot create UPDATE command because PrimaryKeyIsAutoIncremented = True and the " & _
                        "PrimaryKeyField is not a valid auto-increment data type.")
            End Select
        End If

        Return QueryInfo
    End Function

    ''' <summary>
    ''' There is no exclusion list for deletes. Every known non-key column goes into Fields, and
    ''' these fields are available to all-fields concurrency through DeleteConcurrencyType.
    ''' </summary>
    Private Function BuildDeleteInfo(ByVal UpdatingTable As DataTable, ByVal Transactional As Boolean, ByVal TransactionKey As String) As QueryInformation
        'Generates a QueryInformation object for delete operations.  And runs some business logic to figure out what should go in the
        'delete statement, and what shouldn't.

        'Initial create the QueryInfo object, and variables for use in this method.
        Dim QueryInfo As New QueryInformation()
        Dim PrimaryKeys As New List(Of String)
        Dim DeleteColumn As DataColumn


        'Load the database information for the query type.
        QueryInfo.QueryType = QueryTypeOptions.Delete
        QueryInfo.TableName = _BusinessObject.TableName
        QueryInfo.TableSchema = _BusinessObject.TableSchema

        'Load the stored procedure information if the delete is stored procedure based.
        QueryInfo.UseStoredProcedure = _BusinessObject.DeleteUsingStoredProcedure
        If _BusinessObject.DeleteStoredProcedureName.Length = 0 Then
            If QueryInfo.TableSchema.Length > 0 Then
                QueryInfo.StoredProcedureName = QueryInfo.TableSchema & "." & _BusinessObject.TableName & "_Delete"
            Else
                QueryInfo.StoredProcedureName = _BusinessObject.TableName & "_Delete"
            End If
        Else
            QueryInfo.StoredProcedureName = _BusinessObject.DeleteStoredProcedureName
        End If
        QueryInfo.StoredProcedureParameterPrefix = _BusinessObject.StoredProcedureParameterPrefix
        QueryInfo.ConcurrencyType = _BusinessObject.DeleteConcurrencyType
        QueryInfo.ShouldNativeDbTypesBeConverted = _BusinessObject.ShouldNativeDbTypesBeConverted

        'Loop through the columns in the table performing certain actions.
        For Each DeleteColumn In UpdatingTable.Columns
            _FindName = DeleteColumn.ColumnName

            Dim FoundName As String = _BusinessObject.AllFieldsList.Find(AddressOf EqualsNameCaseInsensitive)

            If Not (FoundName Is Nothing) Then

                'Figure out what we are trying to delete exactly.
                If _BusinessObject.IsPrimaryKeyField(FoundName) Then
                    PrimaryKeys.Add(FoundName)
                ElseIf _BusinessObject.RowVersionOrTimestampColumn.Equals(FoundName, StringComparison.OrdinalIgnoreCase) Then
                    'The field is not a primary key field.
                    'Add the field as a rowversion column highlighted field
                    QueryInfo.RowVersionFields.Add(FoundName)
                Else
                    'Add the field as a normal field regardless.
                    QueryInfo.Fields.Add(FoundName)
                End If
            End If
        Next

        QueryInfo.PrimaryKeyFields = PrimaryKeys.ToArray
        QueryInfo.PrimaryKeyFieldIsAutoInc = _BusinessObject.PrimaryKeyIsAutoIncremented
        QueryInfo.FieldDbTypes = _BusinessObject.FieldDbTypes
        QueryInfo.FieldLengths = _BusinessObject.FieldLengths
        QueryInfo.FieldNativeDbTypes = _BusinessObject.FieldNativeDbTypes
        QueryInfo.IsTransactional = Transactional
        QueryInfo.TransactionKey = TransactionKey


        'Some validation.
        If _BusinessObject.PrimaryKeyFields.Length = 0 Then
            Throw New DataLayerException("Cannot create the necessary DELETE command because no primary key fields were found " & _
                "in the business object for the table " & _BusinessObject.TableName & ".")
        End If

        If _BusinessObject.PrimaryKeyFields.Length <> QueryInfo.PrimaryKeyFields.Length Then
            Throw New DataLayerException("Cannot create DELETE command because the updating DataTable does not contain " & _
                "columns for all PrimaryKeyFields.")
        End If

        Return QueryInfo
    End Function

    ''' <summary>
    ''' Must run before any row is handed out. It does not touch _RowErrors, which
    ''' SetAllErrorsOnRows clears per table.
    ''' </summary>
    Private Sub ResetFlags()
        'Resets the various flags and status indicators used during the save so that the save can be tried again without issues.
        _UpdatingTableThreadsToComplete = 0
        _UpdatingTableThreadsCompleted = 0
        _UpdatingTableRowsAffected = 0
        _UpdatingTablePosition = 0

        _SaveResult = SaveUndoResult.NoChange
        _SaveErrors.Clear()
        _SaveException = Nothing
    End Sub

    ''' <summary>
    ''' Carries the caller's principal to worker threads, so each row is written under the caller's
    ''' identity. SetPrincipal is False on the single-thread path because that path already runs on
    ''' the calling thread.
    ''' </summary>
    Private Class UpdateThreadParameters
        Private _SecurityPrincipal As IPrincipal
        Private _SetPrincipal As Boolean
        Private _TransactionKey As String
        Private _Transactional As Boolean
        Private _TableToUpdate As DataTable

        Public Sub New(ByVal TableToUpdate As DataTable, ByVal Transactional As Boolean, ByVal TransactionKey As String, _
                       ByVal SecurityPrincipal As IPrincipal, ByVal SetPrincipal As Boolean)
            _SecurityPrincipal = SecurityPrincipal
            _SetPrincipal = SetPrincipal
            _Transactional = Transactional
            _TableToUpdate = TableToUpdate
            _TransactionKey = TransactionKey
        End Sub

        Public ReadOnly Property Transactional() As Boolean
            Get
                Return _Transactional
            End Get
        End Property

        Public ReadOnly Property TableToUpdate() As DataTable
            Get
                Return _TableToUpdate
            End Get
        End Property

        Public ReadOnly Property TransactionKey() As String
            Get
                Return _TransactionKey
            End Get
        End Property

        Public ReadOnly Property SecurityPrincipal() As IPrincipal
            Get
                Return _SecurityPrincipal
            End Get
        End Property

        Public ReadOnly Property SetPrincipal() As Boolean
            Get
                Return _SetPrincipal
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Saves the table's added, modified and deleted rows and returns the total rows affected. For
    ''' a transactional save, the transaction object is held with Monitor from start to end, so
    ''' saves on the same transaction key run one after another.
    ''' </summary>
    Private Function UpdateDataTable(ByVal TableToUpdate As DataTable, ByVal Transactional As Boolean, ByVal TransactionKey As String) As Integer
        Dim ThreadsToCreate As Integer
        Dim UpdateThreadParams As UpdateThreadParameters

        If Transactional Then
            Monitor.Enter(_DataSource.Transactions(TransactionKey))
            _DataSource.AddToTransactionTables(TransactionKey, TableToUpdate)
        End If
        ' The transaction's lock is released however the save ends.
        Try

        'Setup the list of flags and statuses that are used for the save
        ResetFlags()

        'Retrieve all the records that need processing.
        _UpdatingRecords = TableToUpdate.Select("", "", DataViewRowState.ModifiedCurrent Or DataViewRowState.Added Or DataViewRowState.Deleted)

        'Mark all rows in the table for save preparation.
        'This sets the RowError property so that we know rows are indeed fresh from the client
        ' and not immediately from some other source.
        For Each SaveRow As DataRow In _UpdatingRecords
            If SaveRow.HasErrors Then
                ' Rows that carried an error from an earlier save start clean. After the save,
                ' HasErrors reflects only this save's errors, and AcceptChangesOnTable relies on
                ' that when it skips rows.
                SaveRow.RowError = String.Empty 'Empty the error so that we know its set immediately from another task.
            End If
        Next
        
        'Audits
        Auditor.InsertAuditRecords(_BusinessObject)

        ' With 0 or 1 thread the rows are written on the calling thread. With more, that many
        ' workers share one row cursor, each row goes to exactly one worker, and the calling
        ' thread polls every 10 ms until all of them have counted themselves done.
        If _DataAccessLayerThreads > 1 Then
            'Create the desired number of save threads.
            For ThreadsToCreate = 1 To _DataAccessLayerThreads
                UpdateThreadParams = New UpdateThreadParameters(TableToUpdate, Transactional, TransactionKey, Threading.Thread.CurrentPrincipal, True)
                Dim SaveThread As New Thread(AddressOf UpdateDataTableThread)
                SaveThread.Start(UpdateThreadParams)
                ' The counter is raised only here, before the wait loop starts. The target the
                ' loop compares against is therefore final by the time any comparison is made.
                _UpdatingTableThreadsToComplete += 1
            Next

            'Sleep until all threads are finished.
            While _UpdatingTableThreadsCompleted < _UpdatingTableThreadsToComplete
                Thread.Sleep(10)
            End While
        Else
            'Create a single thread argument and just run it
            UpdateThreadParams = New UpdateThreadParameters(TableToUpdate, Transactional, TransactionKey, Threading.Thread.CurrentPrincipal, False)
            UpdateDataTableThread(UpdateThreadParams)
        End If

        'At this point all threads have completed.
        'Rows never handed out, because an earlier row failed, were not saved: a row error keeps them pending.
        For Index As Integer = _UpdatingTablePosition To _UpdatingRecords.Length - 1
            AddRowError(_UpdatingRecords(Index), "The row was not saved because an earlier row failed.")
        Next
        'If any post save 1-row errors occured, we need to update the table's save result and flag the offending rows with the errors
        If _RowErrors.ContainsKey(TableToUpdate) AndAlso _RowErrors(TableToUpdate).Count > 0 Then
            ' Row errors reported through AddRowError turn an otherwise unchanged result into a
            ' partial success. A result set earlier in this save is kept.
            If _SaveResult = SaveUndoResult.NoChange Then
                _SaveResult = SaveUndoResult.SavePartiallySuccessful
            End If
        End If

        'First set any post save 1-row errors on the table rows
        SetAllErrorsOnRows(TableToUpdate)

        'Reset any caching performed by the DAL.
        _DataSource.EndUpdateCommandCaching(TableToUpdate, Transactional)

        'Check if any save errors have occured.
        If _SaveErrors.Count > 0 Then
            'Some type of save error has occured. Handle it/throw exception.
            _SaveResult = SaveUndoResult.SavePartiallySuccessful
            _SaveException = DataLayerSavingException.CreateNew(_SaveErrors)

            ' In FireExceptions mode the method throws here, so neither the final AcceptChanges
            ' nor the AfterSave event runs. In the other modes the exception is only kept and
            ' returned in SaveByFormResults.
            If _ErrorSavingMode = ErrorSavingOptions.FireExceptions Then
                Throw _SaveException
            End If
        End If

        'Accept the changes if necessary
        If Transactional = False AndAlso _AcceptRowChangesMode = AcceptRowChangesOptions.Accept Then
            ' This runs after the row errors have been written onto the rows, so rows that failed
            ' keep their pending state. Transactional saves never accept row changes, here or per
            ' row.
            AcceptChangesOnTable(TableToUpdate)
        End If

        Finally
        If Transactional Then
            Monitor.Exit(_DataSource.Transactions(TransactionKey))
        End If
        End Try

        Return _UpdatingTableRowsAffected
    End Function

    Private Sub UpdateDataTableThread(ByVal ThreadParams As Object)
        'This is the function invoked upon creation of a save thread.  
        Dim UpdateThreadParams As UpdateThreadParameters = DirectCast(ThreadParams, UpdateThreadParameters)
        Dim AddedRowIID As Object
        Dim RecordRowsAffected As Integer
        Dim UpdateInfo As QueryInformation = Nothing
        Dim InsertInfo As QueryInformation = Nothing
        Dim DeleteInfo As QueryInformation = Nothing

        If UpdateThreadParams.SetPrincipal Then
            'Set the current security principal.
            Thread.CurrentPrincipal = UpdateThreadParams.SecurityPrincipal
        End If

        Dim RecordToUpdate As DataRow = GetNextRowForUpdate()

        ' GetNextRowForUpdate checks the error count. Once any save error exists, every worker
        ' stops at its next row unless the mode is ContinueOnError.
        While RecordToUpdate IsNot Nothing
            RecordRowsAffected = 0
            Try
                Select Case RecordToUpdate.RowState
                    Case DataRowState.Added
                        'Grab the appropriate insert statement
                        If InsertInfo Is Nothing Then
                            InsertInfo = BuildInsertInfo(UpdateThreadParams.TableToUpdate, UpdateThreadParams.Transactional, UpdateThreadParams.TransactionKey)
                        End If

                        'Cache the original value of the iid field if it is an auto-increment type.
                        'This is because, if oleDb is being used to update the datatable a post save property 
                        'is set on RecordToUpdate that MUST be set before the current RecordToUpdate's state 
                        'is changed (to "UnChanged"). Otherwise, that post save property is lost if oleDb is being used to 
                        'update the datatable. Obviously if iDB is being used to update the datatable, the
                        'post save property has to be set AFTER RecordToUpdate is Updated by the current thread.
                        If _BusinessObject.PrimaryKeyIsAutoIncremented Then
                            ' The value is read before UpdateRow, because the write may replace
                            ' the client-side key with the server-assigned one.
                            AddedRowIID = RecordToUpdate(_PrimaryKeyFields(0))
                        End If

                        'Update the row in the database.
                        RecordRowsAffected = _DataSource.UpdateRow(InsertInfo, RecordToUpdate, AddressOf HandleConcurrencyException, AddressOf AddRowError)

                        'Update the iid field marked as an auto inc field in the business object that the
                        'record can also be found under AddedRowIID in the updating table.
                        'The business object needs to know this in case the updating table is going to update its children
                        'because when the table updates its children, in which IID fields have been visibly changed in the 
                        'parent, the children for the parent with the default negative IID value will not update. 
                        'If an ID does not exist in _PostPrePrimaryKeyValues and matches a negative field ID in the 
                        'foreign key fields, the children with the matching ID will not save because it is assumed the corresponding
                        'parent has not been saved.
                        If _BusinessObject.PrimaryKeyIsAutoIncremented Then
                            If RecordRowsAffected > 0 Then
                                ' This maps the new server key to the old client key. The mapping
                                ' is recorded only when the insert affected at least one row.
                                _BusinessObject.AddPostPrePrimaryKeyValues(RecordToUpdate(_PrimaryKeyFields(0)), AddedRowIID)
                            End If
                        End If

                    Case DataRowState.Deleted
                        'Update the row in the database.
                        'Grab the appropriate delete statement.
                        If DeleteInfo Is Nothing Then
                            DeleteInfo = BuildDeleteInfo(UpdateThreadParams.TableToUpdate, UpdateThreadParams.Transactional, UpdateThreadParams.TransactionKey)
                        End If

                        RecordRowsAffected = _DataSource.UpdateRow(DeleteInfo, RecordToUpdate, AddressOf HandleConcurrencyException, AddressOf AddRowError)

                    Case DataRowState.Modified
                        'Update the row in the database.
                        'Grab the appropriate update statement.
                        If UpdateInfo Is Nothing Then
                            UpdateInfo = BuildUpdateInfo(UpdateThreadParams.TableToUpdate, UpdateThreadParams.Transactional, UpdateThreadParams.TransactionKey)
                        End If

                        'Leave it to the data object to figure out what updated fields should be there.
                        'Update the row in the database.
                        RecordRowsAffected = _DataSource.UpdateRow(UpdateInfo, RecordToUpdate, AddressOf HandleConcurrencyException, AddressOf AddRowError)

                    Case DataRowState.Unchanged
                        'Do Nothing
                End Select

                ' A row that affected nothing, for example after a cancelled conflict, is neither
                ' counted nor accepted.
                If RecordRowsAffected > 0 Then
                    IncrementRowsAffected(RecordRowsAffected)

                    'Accept the changes to the row.
                    If UpdateThreadParams.Transactional = False AndAlso _AcceptRowChangesMode = AcceptRowChangesOptions.Defer AndAlso Not (RowHasErrors(RecordToUpdate)) Then
                        ' The table is locked because workers may accept rows of the same table
                        ' concurrently. Rows already detached, such as those removed by the
                        ' concurrency handler, are skipped.
                        SyncLock RecordToUpdate.Table
                            If Not (RecordToUpdate.RowState = DataRowState.Detached) Then
                                RecordToUpdate.AcceptChanges()
                            End If
                        End SyncLock
                    End If
                End If

            Catch ex As DataLayerSavingException
                'The concurrency handler likely threw this exception.  Nothing more to do.

            Catch ex As Exception
                'Encapsulate exception into a new save error object.
                AddNewSaveError(ex, DataLayerSaveErrorTypeOptions.Exception, RecordToUpdate, Nothing, False)

                'The exception has been logged.  When continuing on errors, mark the save as partially successful;
                ' otherwise stop processing rows on this thread.
                If _ErrorSavingMode = ErrorSavingOptions.ContinueOnError Then
                    SyncLock _UpdatingTableRowsAffected_Lock
                        _SaveResult = SaveUndoResult.SavePartiallySuccessful
                    End SyncLock
                Else
                    ' Leaving the loop still falls through to IncrementUpdateThreadsCompleted.
                    ' UpdateDataTable waits until every started worker has counted itself.
                    Exit While
                End If
            End Try

            'Retrieve the next row to update (set the current row)
            RecordToUpdate = GetNextRowForUpdate()
        End While

        ' Every worker must reach this line, because the multi-threaded wait in UpdateDataTable
        ' ends only when the count matches the number started.
        IncrementUpdateThreadsCompleted()
    End Sub

    Private Sub IncrementUpdateThreadsCompleted()
        'Modifies the _UpdatingTableThreadsCompleted property in a thread-safe way.
        SyncLock _UpdatingTableThreadsCompleted_Lock
            _UpdatingTableThreadsCompleted += 1
        End SyncLock
    End Sub

    Private Sub IncrementRowsAffected(ByVal Increment As Integer)
        'Modifies the _UpdatingTableRowsAffected property in a thread-safe way.
        SyncLock _UpdatingTableRowsAffected_Lock
            _UpdatingTableRowsAffected += Increment
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes only the first primary key field, so it applies to single-key tables.
    ''' </summary>
    Private Sub SetPrimaryKeyValue(ByVal SaveRow As DataRow, ByVal Value As Object)
        SyncLock _UpdatingPrimaryKeyField_Lock
            SaveRow.Item(_PrimaryKeyFields(0)) = Value
        End SyncLock
    End Sub

    Private Function EqualsNameCaseInsensitive(ByVal Name As String) As Boolean
        Return _FindName.Equals(Name, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns Nothing once every row in the snapshot has been handed out, at once when the
    ''' snapshot is empty, and once a row has failed unless the mode is ContinueOnError. Nothing
    ''' ends the worker loop.
    ''' </summary>
    Private Function GetNextRowForUpdate() As DataRow
        'Since ADO.NET is not thread safe, the retrieval of the next row to update
        'needs to be done in a thread safe manner.  Here, the retrieval of the next
        'updating row position and the retrieval of the row itself is enclosed within a sync lock
        'so that it can only be performed by 1 thread at a time.

        Dim FoundRow As DataRow = Nothing
        SyncLock _UpdatingTablePosition_Lock
            If _UpdatingTablePosition < _UpdatingRecords.Length AndAlso (_SaveErrors.Count = 0 OrElse _ErrorSavingMode = ErrorSavingOptions.ContinueOnError) Then
                FoundRow = _UpdatingRecords(_UpdatingTablePosition)
                _UpdatingTablePosition += 1
            End If
        End SyncLock
        Return FoundRow
    End Function

    ''' <summary>
    ''' SqlDependency raises OnChange only once, so the handler is detached here. An Invalid
    ''' notification does not mark data as changed, but listeners still receive the event.
    ''' </summary>
    Private Sub NotificationReceived(ByVal sender As Object, ByVal e As SqlNotificationEventArgs)
        Dim Dependency As SqlDependency = DirectCast(sender, SqlDependency)
        RemoveHandler Dependency.OnChange, AddressOf NotificationReceived

        If e.Info <> SqlNotificationInfo.Invalid Then
            _HasServerDataChanges = True
        End If

        RaiseServerDataChangedEvent(e)
    End Sub

    ''' <summary>
    ''' A RetrieveConcurrencyRowHandler set on the business object takes priority. Otherwise all
    ''' business object fields are selected by primary key. The result is Nothing when the server
    ''' has no such row.
    ''' </summary>
    Private Function GetRowFromServer(ByVal LocalRow As DataRow) As DataRow
        Dim RetVal As DataRow
        Dim ServerRow As DataRow = Nothing
        Dim RowQuery As New QueryInformation
        Dim WhereArray As ArrayList
        RowQuery.QueryType = QueryTypeOptions.Select

        If _BusinessObject.RetrieveConcurrencyRowHandler IsNot Nothing Then
            RetVal = _BusinessObject.RetrieveConcurrencyRowHandler.Invoke(_BusinessObject.GetPrimaryKeyValue(LocalRow))
        Else

            'Retrieve the row from the server.
            For Each FieldName As String In _BusinessObject.AllFieldsList
                RowQuery.Fields.Add(FieldName)
            Next

            RowQuery.TableName = _BusinessObject.TableName
            RowQuery.TableSchema = _BusinessObject.TableSchema

            'Build the where field value list
            WhereArray = New ArrayList(_PrimaryKeyFields.Length)
            For Each FieldName As String In _PrimaryKeyFields
                ' The current version of a Deleted row cannot be read, so its key values come from
                ' the Original version.
                If LocalRow.RowState = DataRowState.Deleted Then
                    WhereArray.Add(LocalRow(FieldName, DataRowVersion.Original))
                Else
                    WhereArray.Add(LocalRow(FieldName))
                End If
            Next

            RowQuery.WhereStatements.Add(New WhereStatement(_PrimaryKeyFields, WhereArray, WhereStatementTypeOptions.PrimaryKeyEquals))
            RowQuery.FieldDbTypes = _BusinessObject.FieldDbTypes
            RowQuery.FieldLengths = _BusinessObject.FieldLengths
            RowQuery.FieldNativeDbTypes = _BusinessObject.FieldNativeDbTypes
            Dim ServerDT As DataTable = _DataSource.GetDataTable(RowQuery, Nothing)

            If ServerDT.Rows.Count > 0 Then
                ServerRow = ServerDT.Rows(0)
            End If

            RetVal = ServerRow
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Called by the data source for each row whose write hit a concurrency conflict. The return
    ''' value tells it whether to resave, accept the server state or cancel. In the
    ''' GetServerValuesOnConcurrencyException mode and in the no-event mode, every outcome except a
    ''' delete of a row already gone from the server ends in AddNewSaveError with ThrowNow, so
    ''' nothing is returned.
    ''' </summary>
    Private Function HandleConcurrencyException(ByVal LocalRow As DataRow) As ConcurrencyExceptionHandlingOptions

        'This is called by the DAL when a concurrency exceptions occurs for a given row.
        'First see if we can ask the BO what to do.
        Dim ServerRow As DataRow = Nothing
        Dim ConcurrencyHandling As ConcurrencyExceptionHandlingOptions = ConcurrencyExceptionHandlingOptions.Cancel

        If _BusinessObject.CollisionNotificationType = CollisionNotificationOptions.Event Then
            ServerRow = GetRowFromServer(LocalRow)

            If LocalRow.RowState = DataRowState.Deleted AndAlso ServerRow Is Nothing Then
                'Row does not exist on the server for a delete operation, so just accept the change
                ConcurrencyHandling = ConcurrencyExceptionHandlingOptions.AcceptServerData
            Else
                Dim Collision As RowCollision
                Dim CollisionArgs As ConcurrencyExceptionEventArgs
                If ServerRow Is Nothing Then
                    'Create the appropriate 'NotExists' type of collision object to pass to the 
                    'notification event.
                    Collision = New RowCollision(_BusinessObject.GetPrimaryKeyValue(LocalRow) _
                        , ServerRowStateOptions.NotExists _
                        , LocalRow.RowState _
                        , New FieldCollisionCollection)
                    'Call VB Basic ConcurrencyCollision event for the BO Table for "NotExists"

                    CollisionArgs = New ConcurrencyExceptionEventArgs(Collision)
                    RaiseEvent ConcurrencyException(CollisionArgs)
                    ConcurrencyHandling = ConcurrencyExceptionHandlingOptions.AcceptServerData
                    ' Added or Modified becomes Unchanged, Delete marks it Deleted, and the second
                    ' AcceptChanges detaches it. The row therefore leaves the local table whatever
                    ' the event handlers decided, and the Defer accept step skips it because it is
                    ' Detached.
                    LocalRow.AcceptChanges()
                    LocalRow.Delete()
                    LocalRow.AcceptChanges()
                Else

                    Dim FieldCollisions As FieldCollisionCollection = BuildFieldCollisions(ServerRow, LocalRow)

                    Collision = New RowCollision(_BusinessObject.GetPrimaryKeyValue(LocalRow) _
                        , ServerRowStateOptions.Exists _
                        , LocalRow.RowState _
                        , FieldCollisions)

                    CollisionArgs = New ConcurrencyExceptionEventArgs(Collision)

                    'Call VB Basic ConcurrencyCollision event for the BO Table for "ValueMismatch"

                    'If there are no collisions to speak of and the local row is not a deletion, attempt
                    'to re-save the row again.
                    If FieldCollisions.Count > 0 OrElse LocalRow.RowState = DataRowState.Deleted Then
                        RaiseEvent ConcurrencyException(CollisionArgs)
                    Else
                        ' With no field collisions, the server values either equal the original
                        ' values or already equal the local edits. The row is resaved without
                        ' asking the caller. Deletions always raise the event, because
                        ' BuildFieldCollisions returns an empty collection for them.
                        CollisionArgs.ResaveRecord = True
                    End If

                    If CollisionArgs.ResaveRecord Then
                        ApplyCollisionDecisionToRow(CollisionArgs.Collision, LocalRow, ServerRow, LocalRow.RowState <> DataRowState.Deleted)
                        ConcurrencyHandling = ConcurrencyExceptionHandlingOptions.ResaveLocalData
                    Else
                        ConcurrencyHandling = ConcurrencyExceptionHandlingOptions.Cancel
                    End If
                End If
            End If

        ElseIf _BusinessObject.GetServerValuesOnConcurrencyException Then
            'Get the server sided row to be used for transportation to the table
            ServerRow = GetRowFromServer(LocalRow)

            If LocalRow.RowState = DataRowState.Deleted AndAlso ServerRow Is Nothing Then
                ConcurrencyHandling = ConcurrencyExceptionHandlingOptions.AcceptServerData
            ElseIf ServerRow Is Nothing Then
                AddNewSaveError(New DBConcurrencyException("Possible concurrency issue encountered."), DataLayerSaveErrorTypeOptions.RowConcurrencyFailedNotExists, LocalRow, Nothing, True)
            Else
                AddNewSaveError(New DBConcurrencyException("Possible concurrency issue encountered."), DataLayerSaveErrorTypeOptions.RowConcurrencyFailedValueMismatch, LocalRow, ServerRow, True)
            End If
        Else
            AddNewSaveError(New DBConcurrencyException("Possible concurrency issue encountered."), DataLayerSaveErrorTypeOptions.RowConcurrencyFailedNoEvent, LocalRow, Nothing, True)
        End If

        Return ConcurrencyHandling
    End Function

    ''' <summary>
    ''' Brings the local row into line with the conflict decision so that the next attempt to write
    ''' it can succeed. IsUpdate is False only for deleted rows, so added rows also take the update
    ''' branch.
    ''' </summary>
    Private Sub ApplyCollisionDecisionToRow(ByVal Collision As RowCollision, ByVal LocalRow As DataRow, ByVal ServerRow As DataRow, ByVal IsUpdate As Boolean)
        If IsUpdate Then
            Select Case _BusinessObject.UpdateConcurrencyType
                Case ConcurrencyTypeOptions.None
                Case ConcurrencyTypeOptions.OptimisticRowVersion, ConcurrencyTypeOptions.OptimisticTimestamp
                    'The local row will be dropped in place of the server row. In this process, the row version field 
                    'will be reset to a Null column value to insure concurrency error will not be thrown during resave.
                    LocalRow(_BusinessObject.RowVersionOrTimestampColumn) = DBNull.Value
                Case ConcurrencyTypeOptions.OptimisticAllFields
                    'The local row will be kept in place of the server row. In this process, the row version field 
                    'will be updated with the server row value in order to throw concurrency error during resave.
                    Dim localrowdefault As DataRow

                    'The concurrency option that was checked for changed/modified server row values is stored temporarily.
                    localrowdefault = LocalRow.Table.NewRow
                    For Each oldcolumn As DataColumn In LocalRow.Table.Columns
                        localrowdefault(oldcolumn) = LocalRow(oldcolumn)
                    Next
                    ' For a Modified row this restores the original values and the Unchanged
                    ' state. The local edits survive only in the copy taken above.
                    LocalRow.RejectChanges()

                    'Server row value for only row version column transfers into the local row.
                    For Each servercolumn As DataColumn In LocalRow.Table.Columns
                        ' Every column the server table shares with the local table is copied, not
                        ' only the row version. Columns that exist only locally keep their
                        ' rejected, original values.
                        If (ServerRow.Table.Columns.Contains(servercolumn.ColumnName)) Then
                            LocalRow(servercolumn) = ServerRow(servercolumn.ColumnName)
                        End If
                    Next
                    'A false modified status of the new local row is set to true for Resave. 
                    LocalRow.AcceptChanges()

                    'Column values are retrieved from the default new row copied above.
                    'The row version column stays the same as in server row.
                    For Each oldcolumn As DataColumn In LocalRow.Table.Columns
                        ' Worked example for a Modified row: original Qty 5, local 7, server 6.
                        ' After the copy from the server and AcceptChanges, the row holds 6 as
                        ' both Original and Current. Writing the saved 7 back leaves it Modified
                        ' with Original 6, so an all-fields comparison on resave matches the
                        ' server row.
                        LocalRow(oldcolumn) = localrowdefault(oldcolumn)
                    Next
            End Select

            ' Fields for which the caller chose server data take the server value as Current. All
            ' other fields keep the local value, so the resave writes a mix of both.
            For Each Collisioneach As FieldCollision In Collision.FieldCollisions
                If Collisioneach.AcceptServerData Then
                    LocalRow.Item(Collisioneach.FieldName) = Collisioneach.ServerValue
                End If
            Next
        Else
            Select Case _BusinessObject.DeleteConcurrencyType
                Case ConcurrencyTypeOptions.OptimisticAllFields
                    'The new local row will be kept in place of the server row. In this process, the row version field 
                    'will be updated with the server row value in order to throw concurrency error during resave.
                    Dim localrowdefault As DataRow

                    'The concurrency option that was checked for changed/modified server row values is stored temporarily.
                    LocalRow.RejectChanges()
                    ' RejectChanges has just turned the Deleted row back to Unchanged. This is
                    ' required because the current values of a Deleted row cannot be read, and the
                    ' copy below would fail.
                    localrowdefault = LocalRow.Table.NewRow
                    For Each oldcolumn As DataColumn In LocalRow.Table.Columns
                        localrowdefault(oldcolumn) = LocalRow(oldcolumn)
                    Next

                    'Server row value for only row version column transfers into the local row.
                    For Each servercolumn As DataColumn In LocalRow.Table.Columns
                        If (ServerRow.Table.Columns.Contains(servercolumn.ColumnName)) Then
                            LocalRow(servercolumn) = ServerRow(servercolumn.ColumnName)
                        End If
                    Next
                    'A false modified status of the new local row is set to true for Resave. 
                    LocalRow.AcceptChanges()

                    'Column values are retrieved from the default new row copied above.
                    'The row version column stays the same as in server row.
                    For Each oldcolumn As DataColumn In LocalRow.Table.Columns
                        LocalRow(oldcolumn) = localrowdefault(oldcolumn)
                    Next
                    ' Deleting again leaves the row Deleted, with the server values as its
                    ' Original version. The all-fields DELETE is built from that version.
                    LocalRow.Delete()

                ' The row version is cleared while the row is Unchanged and then accepted. The
                ' Deleted row therefore carries DBNull as its original row version.
                Case ConcurrencyTypeOptions.OptimisticRowVersion, ConcurrencyTypeOptions.OptimisticTimestamp
                    'Delete the saved row so it will be deleted.
                    LocalRow.RejectChanges()
                    LocalRow(_BusinessObject.RowVersionOrTimestampColumn) = DBNull.Value
                    LocalRow.AcceptChanges()
                    LocalRow.Delete()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A field collides only when the server value differs from the local original and also from
    ''' the local current value. Example: original 5, local 7, server 6 gives a collision. Server 7
    ''' is no collision, because both sides made the same change. Server 5 means that field did not
    ''' change on the server.
    ''' </summary>
    Private Function BuildFieldCollisions(ByVal ServerRow As DataRow, ByVal LocalRow As DataRow) As FieldCollisionCollection
        Dim ReturnCollection As New FieldCollisionCollection()
        Dim Column As DataColumn

        If LocalRow.RowState <> DataRowState.Deleted Then

            ' Only columns that exist in both tables are compared. Columns that exist only on the
            ' server are ignored.
            For Each Column In ServerRow.Table.Columns
                'Does the local table have this column?
                If LocalRow.Table.Columns.Contains(Column.ColumnName) Then
                    'Yes it does.

                    Dim SValue As Object = ServerRow(Column)
                    Dim OValue As Object = LocalRow(Column.ColumnName, DataRowVersion.Original)
                    Dim LValue As Object = LocalRow(Column.ColumnName)

                    If AreEqual(SValue, OValue) = False Then
                        'The server row value is not equal to the original local value. This signifies a concurrency issue.

                        If AreEqual(SValue, LValue) = False Then
                            'The server value is also not equal to the local changed value, thus not falling back to being equal
                            'with the original local value.
                            Dim Collision As New FieldCollision(Column.ColumnName, _BusinessObject.GetFieldDescription(Column.ColumnName), SValue, LValue)
                            ReturnCollection.Add(Collision)
                        End If

                    End If
                End If
            Next
        End If

        Return ReturnCollection
    End Function

    'Other objects
    Friend Function SaveByForm(ByVal TableToSave As DataTable _
                            , ByVal Transactional As Boolean _
                            , ByVal TransactionKey As String) As SaveByFormResults

        Dim NumberSaved As Integer = 0
        Dim AfterArgs As AfterSaveUndoEventArgs
        Dim BeforeArgs As New BeforeSaveUndoEventArgs

        Try

            RaiseBeforeSaveEvent(BeforeArgs)

            If Not (BeforeArgs.Cancel) Then
                NumberSaved = UpdateDataTable(TableToSave, Transactional, TransactionKey)

                If _SaveResult = SaveUndoResult.NoChange Then
                    AfterArgs = New AfterSaveUndoEventArgs(NumberSaved)
                    RaiseAfterSaveEvent(AfterArgs)
                End If

                _HasServerDataChanges = False
            Else
                _SaveResult = SaveUndoResult.SaveCanceled
            End If

        Catch ex As Exception
            'Set any pre-raised exceptions here
            Throw
        End Try

        Return New SaveByFormResults(NumberSaved, _SaveResult, _SaveException)

    End Function

    ''' <summary>
    ''' Messages for the same row are joined with CRLF. For example, "A" and then "B" give "A" &amp;
    ''' vbCrLf &amp; "B". The dictionary is shared by all instances and keyed by table, and only
    ''' SetAllErrorsOnRows clears a table's entry.
    ''' </summary>
    Public Shared Sub AddRowError(ByVal Row As DataRow, ByVal ErrorMessage As String)
        SyncLock _RowErrors
            'Determines whether the row has an associated error in the _RowErrors table.
            'If so, then appends it.  If not, then creates it.
            If _RowErrors.ContainsKey(Row.Table) Then
                If _RowErrors(Row.Table).ContainsKey(Row) Then
                    _RowErrors(Row.Table).Item(Row) &= vbCrLf & ErrorMessage
                Else
                    _RowErrors(Row.Table).Add(Row, ErrorMessage)
                End If
            Else
                _RowErrors.Add(Row.Table, New Dictionary(Of DataRow, String))
                _RowErrors(Row.Table).Add(Row, ErrorMessage)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Primary key parameters take their values from PKValue by position in PrimaryKeyFields, so
    ''' both must list the keys in the same order. Other input parameters are read from Row at the
    ''' parameter's SourceVersion, or set to DBNull when Row is Nothing. That is why all-fields
    ''' concurrency is refused without a row. The delete is never transactional, and the local table
    ''' is not changed.
    ''' </summary>
    Public Function DeleteByPrimaryKey(ByVal PKValue As PrimaryKeyValue, ByVal Row As DataRow) As Integer
        Dim AffectedRows As Integer = 0

        If Row Is Nothing AndAlso _BusinessObject.DeleteConcurrencyType = ConcurrencyTypeOptions.OptimisticAllFields Then
            Throw New NotSupportedException("The DeleteByPrimaryKey method cannot be used with optimistic all fields concurrency " & _
                "when the row is not contained within the current data table.")
        End If

        Dim Info As QueryInformation = BuildDeleteInfo(_BusinessObject.CurrentDataTable, False, String.Empty)
        Dim Command As DbCommand = _DataSource.CreateDbCommand(Info)
        Dim Param As DbParameter
        Dim PkIndex As Integer = 0

        ' The command is disposed however the delete ends.
        Try
        'Set the current values on the pk fields.
        For Each Param In Command.Parameters
            If Param.Direction = ParameterDirection.Input OrElse Param.Direction = ParameterDirection.InputOutput Then
                PkIndex = Array.IndexOf(_BusinessObject.PrimaryKeyFields, Param.SourceColumn)
                If PkIndex > -1 Then
                    Param.Value = PKValue.Item(PkIndex)
                Else
                    If Not (Row Is Nothing) Then
                        Param.Value = Row(Param.SourceColumn, Param.SourceVersion)
                    Else
                        Param.Value = DBNull.Value
                    End If
                End If
            End If
        Next

        'Execute the command.
        AffectedRows = _DataSource.ExecuteNonQuery(Command)

        'If sprocs, set the affected rows accordingly.
        If Info.UseStoredProcedure Then
            For Each Param In Command.Parameters
                If Param.Direction = ParameterDirection.Output Then
                    AffectedRows = CInt(Param.Value)
                    Exit For
                End If
            Next
        End If

        Finally
        Command.Dispose()
        End Try

        Return AffectedRows
    End Function

    Public Sub ResetDataSource()
        'If no database was provided, then assume the default business object one based upon the key
        'stored within the object itself.
        SetDataSource(_BusinessObject.DataSourceKey)
    End Sub

    'Transaction functions
    Public Shared Sub TransactionBegin(ByVal DataSourceKey As String, ByVal TransactionKey As String, ByVal IsoLevel As IsolationLevel)
        'begin a transaction
        DataSources(DataSourceKey).TransactionBegin(TransactionKey, IsoLevel)

    End Sub

    Public Shared Sub TransactionRollback(ByVal DataSourceKey As String, ByVal TransactionKey As String)
        'roll back the transaction
        DataSources(DataSourceKey).TransactionRollback(TransactionKey)
    End Sub

    ''' <summary>
    ''' Transactional saves do not accept row changes themselves; the commit accepts the rows of the
    ''' tables saved in the transaction.
    ''' </summary>
    Public Shared Sub TransactionCommit(ByVal DataSourceKey As String, ByVal TransactionKey As String)
        'commit the transaction
        DataSources(DataSourceKey).TransactionCommit(TransactionKey)
    End Sub

    Public Function Save(ByVal TableToSave As DataTable) As SaveByFormResults
        Return Save(TableToSave, False, "")
    End Function

    ''' <summary>
    ''' The transaction key is checked before BeforeSave is raised. Exceptions from BeforeSave
    ''' handlers escape unwrapped. During the save, DataLayerSavingException passes through and
    ''' anything else is wrapped in DataLayerException.
    ''' </summary>
    Public Function Save(ByVal TableToSave As DataTable _
                            , ByVal Transactional As Boolean _
                            , ByVal TransactionKey As String) As SaveByFormResults

        Dim NumberSaved As Integer = 0
        Dim BeforeArgs As New BeforeSaveUndoEventArgs

        If Transactional AndAlso Not (_DataSource.Transactions.ContainsKey(TransactionKey)) Then
            Throw New DataLayerException("Save cannot continue because a transaction with the key [" & _
                TransactionKey & "] has not been started.")
        End If

        RaiseBeforeSaveEvent(BeforeArgs)

        Try
            If BeforeArgs.Cancel Then
                _SaveResult = SaveUndoResult.SaveCanceled
            Else
                NumberSaved = UpdateDataTable(TableToSave, Transactional, TransactionKey)

                If _SaveResult = SaveUndoResult.NoChange Then
                    Dim AfterArgs As New AfterSaveUndoEventArgs(NumberSaved)
                    RaiseAfterSaveEvent(AfterArgs)
                    _HasServerDataChanges = False
                End If
            End If


        Catch ex As DataLayerSavingException
            'Set any pre-raised exceptions here
            Throw
        Catch ex As Exception
            Throw New DataLayerException("An error occurred while saving the data to the server.", ex)
        End Try

        Return New SaveByFormResults(NumberSaved, _SaveResult, _SaveException)
    End Function

    'This function is called by the business layer when a row needs to be updated.
    'It is a shared public function because it was filled with parameters which
    'tended to make it not very "object oriented"
    Public Shared Function Create(ByVal BusinessObject As BusinessLayer) As DataLayer
        Return Create(BusinessObject, Nothing, True)
    End Function

    ''' <summary>
    ''' Returns Nothing, rather than throwing, when CheckDesignTime is True and the process is
    ''' Visual Studio (devenv), so callers must handle a null result. An unregistered DataSourceKey
    ''' throws before that check.
    ''' </summary>
    Public Shared Function Create(ByVal BusinessObject As BusinessLayer, ByVal SyncObject As ISynchronizeInvoke, ByVal CheckDesignTime As Boolean) As DataLayer
        Dim Instance As DataLayer = Nothing

        If BusinessObject Is Nothing Then
            Throw New ArgumentNullException("The argument 'BusinessObject' cannot be null.")
        End If

        If Not (DataSources.ContainsKey(BusinessObject.DataSourceKey)) Then
            Throw New DataLayerException("The DataSourceKey [" & BusinessObject.DataSourceKey & "] is not defined.")
        End If

        'Dont allow the creation of this object if the BO class is being created under design time.
        If CheckDesignTime = False OrElse System.Diagnostics.Process.GetCurrentProcess.ProcessName.Equals("devenv", StringComparison.OrdinalIgnoreCase) = False Then
            Instance = New DataLayer()
            Instance._SyncObject = SyncObject
            Instance._BusinessObject = BusinessObject
            Instance.SetDataSource(BusinessObject.DataSourceKey)
        End If

        Return Instance
    End Function

    ''' <summary>
    ''' Rows with any RowError stay pending, so they are written again on the next save.
    ''' </summary>
    Public Shared Sub AcceptChangesOnTable(ByVal TableToAccept As DataTable)
        'Retrieve the changed rows of the table.
        Dim UpdatingRow As DataRow
        Dim UpdatingRows() As DataRow = TableToAccept.Select("", "", DataViewRowState.ModifiedCurrent Or DataViewRowState.Added Or DataViewRowState.Deleted)

        'Handle the updating of each row
        For Each UpdatingRow In UpdatingRows
            If Not UpdatingRow.HasErrors Then
                UpdatingRow.AcceptChanges()
            End If
        Next
    End Sub

    'Data extraction commands
    Public Function ExecuteScalar(ByVal Statement As String) As Object
        Return _DataSource.ExecuteScalar(Statement)
    End Function

    Public Function ExecuteScalar(ByVal Command As DbCommand) As Object
        Return _DataSource.ExecuteScalar(Command)
    End Function

    Public Function ExecuteScalar(ByVal QueryInfo As QueryInformation) As Object
        ' The business object's setting overwrites whatever the caller put in QueryInfo.
        QueryInfo.ShouldNativeDbTypesBeConverted = _BusinessObject.ShouldNativeDbTypesBeConverted
        Return _DataSource.ExecuteScalar(QueryInfo)
    End Function

    Public Function ExecuteNonQuery(ByVal Statement As String) As Integer
        Return _DataSource.ExecuteNonQuery(Statement)
    End Function

    Public Function ExecuteNonQuery(ByVal Command As DbCommand) As Integer
        Return _DataSource.ExecuteNonQuery(Command)
    End Function

    Public Function ExecuteNonQuery(ByVal QueryInfo As QueryInformation) As Integer
        QueryInfo.ShouldNativeDbTypesBeConverted = _BusinessObject.ShouldNativeDbTypesBeConverted
        Return _DataSource.ExecuteNonQuery(QueryInfo)
    End Function

    Public Function ExecuteStoredProcedure(ByVal SprocName As String, ByVal ExecutionType As DbCommandExecutionType, ByVal Parameters() As DbParameter) As Object
        Return _DataSource.ExecuteStoredProcedure(SprocName, ExecutionType, Parameters)
    End Function

    ''' <summary>
    ''' This overload never registers for change notifications.
    ''' </summary>
    Public Function GetDataTable(ByVal Statement As String) As DataTable
        Return _DataSource.GetDataTable(Statement, Nothing)
    End Function

    Public Function GetDataTable(ByVal Command As DbCommand, ByVal RegisterNotification As Boolean) As DataTable
        Dim DT As DataTable

        If RegisterNotification Then
            DT = _DataSource.GetDataTable(Command, AddressOf NotificationReceived)
        Else
            DT = _DataSource.GetDataTable(Command, Nothing)
        End If

        Return DT
    End Function

    Public Function GetDataTable(ByVal QueryInfo As QueryInformation, ByVal RegisterNotification As Boolean) As DataTable
        QueryInfo.ShouldNativeDbTypesBeConverted = _BusinessObject.ShouldNativeDbTypesBeConverted

        Dim DT As DataTable

        If RegisterNotification Then
            DT = _DataSource.GetDataTable(QueryInfo, AddressOf NotificationReceived)
        Else
            DT = _DataSource.GetDataTable(QueryInfo, Nothing)
        End If

        Return DT
    End Function

    Public Function GetDataTable(ByVal Statement As String, ByVal RegisterNotification As Boolean) As DataTable
        Dim DT As DataTable

        If RegisterNotification Then
            DT = _DataSource.GetDataTable(Statement, AddressOf NotificationReceived)
        Else
            DT = _DataSource.GetDataTable(Statement, Nothing)
        End If

        Return DT
    End Function

    Private disposed As Boolean = False

    ''' <summary>
    ''' This class releases nothing here; the flag only records that Dispose was called.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If
        End If
        Me.disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        ' Therefore, you should call GC.SupressFinalize to
        ' take this object off the finalization queue
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub


End Class

End Namespace
