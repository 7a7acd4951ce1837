#Region "Namespace Imports"

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Threading
Imports VelmeNex.StrataFrame.Configuration
Imports VelmeNex.StrataFrame.Data

Imports VelmeNex.StrataFrame.UI
Imports System.IO
#End Region


Namespace Business

#Region "Class Definition"
<Serializable()> _
Partial Public Class BusinessLayer
    Inherits BusinessLayerBase
    Implements ICustomTypeDescriptor, ISerializable, IDataErrorInfo, IInitOnFormLoad, IEditableObject

#Region "Private Member Variables"
    'Core

    'Object References

    'Child Business Objects

    'Error Provider
    Private _ErrorProvider As System.Windows.Forms.ErrorProvider    'Error Provider

    'Not Thread Safe
    Private _IgnoreDisposeIterations As Integer

    'Dirty State
    Private _IsAddedRecord As Boolean                  'Stores a flag indicating if a record was added or not
    Private _IsCheckingRules As Boolean                'Keeps track if we are in the middle of checking rules

    ''' <summary>
    ''' Access is guarded by SyncLock on this dictionary itself.
    ''' </summary>
    Private _PrimaryKeyPostPreSaveValues As PrePostPkValuesDictionary     'This list stores the post/pre primary key values for all updated/inserted rows during the save process

    'Stored Procedures
    Private _DeleteConcurrencyType As ConcurrencyTypeOptions
    Private _DeleteStoredProcedureName As String
    Private _DeleteUsingStoredProcedure As Boolean

    Private _GetServerValuesOnConcurrencyException As Boolean   'Sets whether the server value will be updated in the event of a concurrency exception (ConcurrencyCheck = True)
    Private _InsertStoredProcedureName As String
    Private _InsertUsingStoredProcedure As Boolean

    'Specialized Data Layers
    Private _OracleSequenceName As String       'Sequence Name used for retrieving the primary key value of a newly inserted row
    Private _PrimaryKeyIsAutoIncremented As Boolean   'Determines if this object contains a primary key field that is set to auto increment or not

    Private _StoredProcedureParameterPrefix As String      'Sets the value of the custom stored procedure prefix
    Private _UpdateConcurrencyType As ConcurrencyTypeOptions
    Private _UpdateStoredProcedureName As String
    Private _UpdateUsingStoredProcedure As Boolean
#End Region

#Region "BLOB Data Retrieval/Update Methods"
    Private Function CreateBlobSelect(ByVal columnSelect As String, ByVal pk As PrimaryKeyValue) As SqlCommand

        'Declare command object
        Dim oSQLStatement As New Text.StringBuilder(256)
        Dim oCommand As New SqlCommand

        'This scalar query will pull the length of the varbinary
        oSQLStatement.Append("SELECT ")
        oSQLStatement.Append(columnSelect)
        oSQLStatement.Append(" FROM ")
        oSQLStatement.Append(TableNameAndSchema)

        'Where
        oSQLStatement.Append(" WHERE ")
        For primaryKeyIndex As Integer = 0 To PrimaryKeyFields.Length - 1
            oSQLStatement.Append(PrimaryKeyFields(primaryKeyIndex))
            oSQLStatement.Append(" = @")
            oSQLStatement.Append(PrimaryKeyFields(primaryKeyIndex))
            oSQLStatement.Append(" AND ")

            'Generate the key value
            ' Each key value is paired with PrimaryKeyFields by index, so pk must list its values
            ' in the same order. The SqlDbType comes from the column's native type, not from the
            ' .NET type of the value.
            oCommand.Parameters.AddWithValue(String.Concat("@", PrimaryKeyFields(primaryKeyIndex)), pk(primaryKeyIndex)).SqlDbType = FieldNativeDbTypes(PrimaryKeyFields(primaryKeyIndex))
        Next

        'Chop off and
        oSQLStatement.Length -= 5
        ' The trailing " AND " (5 characters) was cut above, leaving one condition per key field
        ' joined by AND.
        oCommand.CommandText = oSQLStatement.ToString
        Return oCommand
    End Function

    Private Function CreateBlobUpdate(ByVal fieldUpdates As String, ByVal pk As PrimaryKeyValue) As SqlCommand
        'Declare command object
        Dim oSql As New Text.StringBuilder(256)
        Dim oCommand As New SqlCommand

        'This scalar query will pull the length of the varbinary
        oSql.Append("UPDATE ")
        oSql.Append(TableNameAndSchema)
        oSql.Append(" SET ")
        oSql.Append(fieldUpdates)

        'Where
        oSql.Append(" WHERE ")
        For primaryKeyIndex As Integer = 0 To PrimaryKeyFields.Length - 1
            oSql.Append(PrimaryKeyFields(primaryKeyIndex))
            oSql.Append(" = @")
            oSql.Append(PrimaryKeyFields(primaryKeyIndex))
            oSql.Append(" AND ")

            'Generate the key value
            ' Each key value is paired with PrimaryKeyFields by index, so pk must list its values
            ' in the same order. The SqlDbType comes from the column's native type, not from the
            ' .NET type of the value.
            oCommand.Parameters.AddWithValue(String.Concat("@", PrimaryKeyFields(primaryKeyIndex)), pk(primaryKeyIndex)).SqlDbType = FieldNativeDbTypes(PrimaryKeyFields(primaryKeyIndex))
        Next

        'Chop off and
        oSql.Length -= 5
        oCommand.CommandText = oSql.ToString
        Return oCommand
    End Function

    ''' <summary>
    ''' Closing brackets in the field name are doubled so the name stays one quoted identifier. A
    ''' missing row or a NULL field reads as length 0, so the pull loop then does not run.
    ''' </summary>
    Private Function GetBlobLengthFromDatabase(ByVal fieldName As String, ByVal pk As PrimaryKeyValue) As Integer
        'Create scalar command
        Dim oCommand As SqlCommand = CreateBlobSelect(String.Concat("DATALENGTH([", Replace(fieldName, "]", "]]"), "])"), pk)

        'Execute query.
        Dim oResult As Object = ExecuteScalar(oCommand)

        'Return if nothing there
        If oResult Is Nothing OrElse oResult Is DBNull.Value Then
            Return 0
        End If

        Return CType(oResult, Integer)
    End Function

    ''' <summary>
    ''' start and count are written into the SQL as integer text. A NULL result becomes an empty
    ''' array, not Nothing.
    ''' </summary>
    Private Function GetNextBlobPart(ByVal pk As PrimaryKeyValue, ByVal fieldName As String, ByVal start As Integer, ByVal count As Integer) As Byte()
        'This command will get the next part of the file
        Dim oCommand As SqlCommand = CreateBlobSelect(String.Concat("SUBSTRING([", Replace(fieldName, "]", "]]"), "], ", start.ToString, ", ", count.ToString, ")"), pk)

        'Run the query
        Dim oResult As Object = ExecuteScalar(oCommand)

        'Return if the result returns nothing.
        If oResult Is Nothing OrElse oResult Is DBNull.Value Then
            Return New Byte() {}
        End If

        'returns the results
        Return DirectCast(oResult, Byte())
    End Function

    Private Sub TruncateBlobField(ByVal pk As PrimaryKeyValue, ByVal fieldName As String)
        ' A .WRITE with a NULL expression truncates the value at the given offset, so offset 0
        ' empties the field before the parts are appended.
        Dim cmd As SqlCommand = CreateBlobUpdate(String.Concat("[", Replace(fieldName, "]", "]]"), "].Write(NULL, 0, NULL)"), pk)
        ' Exactly one row must be affected. A key that matches no row or several rows raises
        ' BusinessLayerException.
        If ExecuteNonQuery(cmd) <> 1 Then
            Throw New BusinessLayerException("The field could not be truncated.")
        End If
    End Sub

    Private Sub AppendNextBlobPart(ByVal pk As PrimaryKeyValue, ByVal part As Byte(), ByVal currentPos As Integer, ByVal fieldName As String)
        'Append the next part to the field
        Dim oCommand As SqlCommand = CreateBlobUpdate(String.Concat("[", Replace(fieldName, "]", "]]"), "].Write(@Data, @Pos, 0)"), pk)
        ' @Pos is a zero-based offset and the length of 0 replaces nothing, so the bytes are
        ' inserted at that offset.
        oCommand.Parameters.AddWithValue("@Data", part).SqlDbType = SqlDbType.VarBinary
        oCommand.Parameters.AddWithValue("@Pos", currentPos).SqlDbType = SqlDbType.Int
        ' Exactly one row must be affected. A key that matches no row or several rows raises
        ' BusinessLayerException.
        If ExecuteNonQuery(oCommand) <> 1 Then
            Throw New BusinessLayerException("The field could not be updated.")
        End If
    End Sub

    Private Sub PullBlobFieldThread(ByVal parameters As Object)
        'Cast the value
        Dim params As PullBlobParameters = CType(parameters, PullBlobParameters)

        Try
            'Make sure the blob source is setup properly
            If DataLayer.DataSources(_DataSourceKey).SupportsIncrementalBlobRetrieval = False Then
                Throw New NotSupportedException("The data source used by this business object does not support retrieving BLOB (VarBinary) fields in pieces.")
            End If

            'Get the size of the field
            Dim length As Integer = GetBlobLengthFromDatabase(params.FieldName, params.Pk)

            'initial call to the progress dialog
            InvokeProgressDelegate(params.ProgressCallback, params.Synchronized, 0, length, New Byte() {}, params.State)

            'Declare a memory stream that can hold the entire contents of the varbinary
            Dim ms As New MemoryStream(length)

            'Read the blob in pieces
            Dim position As Integer = 1
            Dim increment As Byte()
            ' SUBSTRING is 1-based, so position starts at 1 and is always the stream length plus
            ' 1. For example, with length 10 and increment 4 the reads are 1-4, 5-8 and 9-10, and
            ' progress reports 4, 8 and 10.
            Do While position <= length

                'Load and append the next part
                increment = GetNextBlobPart(params.Pk, params.FieldName, position, params.IncrementSize)

                'Write the next part to the stream
                ms.Write(increment, 0, increment.Length)

                'this is the new position after the increment was loaded
                position = CType(ms.Length, Integer) + 1

                'Send the progress delegate the current count and the total count
                InvokeProgressDelegate(params.ProgressCallback, params.Synchronized, position - 1, length, increment, params.State)
            Loop

            'Complete
            InvokePullCompleteDelegate(params.CompleteCallback, params.Synchronized, ms.ToArray(), params.State)

        Catch ex As Exception
            If params.ErrorCallback IsNot Nothing Then
                InvokeErrorDelegate(params.ErrorCallback, params.Synchronized, ex, params.State)
            Else
                ' Only an Async call without an error callback gets here: the exception leaves the
                ' worker thread unhandled, and .NET then ends the process.
                Throw
            End If
        End Try
    End Sub

    Private Sub PushBlobFieldThread(ByVal parameters As Object)
        'Cast the value
        Dim params As PushBlobParameters = CType(parameters, PushBlobParameters)

        Try
            'Make sure the blob source is setup properly
            If DataLayer.DataSources(_DataSourceKey).SupportsIncrementalBlobRetrieval = False Then
                Throw New NotSupportedException("The data source used by this business object does not support retrieving BLOB (VarBinary) fields in pieces.")
            End If

            'Set Length
            Dim length As Integer = params.Data.Length

            ' Initial progress callback
            InvokeProgressDelegate(params.ProgressCallback, params.Synchronized, 0, params.Data.Length, New Byte() {}, params.State)

            'Empty out the BLOB
            TruncateBlobField(params.Pk, params.FieldName)

            'Start loop
            Dim position As Integer = 0
            Dim increment As Byte()
            ' The offset starts at 0 because .WRITE offsets are zero-based, unlike SUBSTRING on
            ' the pull side. Each part is written at the current end of the truncated field, so
            ' the parts are appended in order.
            Do While position < length

                'Create an appropriately sized buffer
                If length - position - 1 < params.IncrementSize Then
                    ' A VB array bound is its upper index, so this gives exactly length - position
                    ' bytes, the remainder. For example, with length 10 and increment 4 the parts
                    ' are 4, 4 and 2 bytes, and progress reports 4, 8 and 10.
                    increment = New Byte(length - position - 1) {}
                Else
                    increment = New Byte(params.IncrementSize - 1) {}
                End If

                'Copy
                Array.Copy(params.Data, position, increment, 0, increment.Length)

                'Append the next part
                AppendNextBlobPart(params.Pk, increment, position, params.FieldName)

                'this is the new position after the increment was loaded
                position += increment.Length

                'send the progress callback.
                InvokeProgressDelegate(params.ProgressCallback, params.Synchronized, position, length, increment, params.State)
            Loop

            'complete push
            InvokePushCompleteDelegate(params.CompleteCallback, params.Synchronized, params.State)

        Catch ex As Exception
            If params.ErrorCallback IsNot Nothing Then
                InvokeErrorDelegate(params.ErrorCallback, params.Synchronized, ex, params.State)
            Else
                ' Only an Async call without an error callback gets here: the exception leaves the
                ' worker thread unhandled, and .NET then ends the process.
                Throw
            End If
        End Try
    End Sub

    'The next block of code implements the synchronous blob pulls and pushes
    Private Sub PullBlobSyncComplete(ByVal data As Byte(), ByVal state As Object)
        'Cast the object back
        Dim ret As PushPullBlobSyncObject = CType(state, PushPullBlobSyncObject)

        'Load the data on the notification object
        ret.Data = data

        'The initiating thread can now be notified
        ret.Handle.Set()
    End Sub

    ''' <summary>
    ''' This releases the caller waiting in PushBlobField.
    ''' </summary>
    Private Sub PushBlobSyncComplete(ByVal state As Object)
        Dim ret As PushPullBlobSyncObject = CType(state, PushPullBlobSyncObject)
        ret.Handle.Set()
    End Sub

    ''' <summary>
    ''' This keeps the exception for the caller waiting in PullBlobField or PushBlobField, which throws it.
    ''' </summary>
    Private Sub BlobSyncError(ByVal ex As Exception, ByVal state As Object)
        Dim ret As PushPullBlobSyncObject = CType(state, PushPullBlobSyncObject)
        ret.Error = ex
        ret.Handle.Set()
    End Sub

    ''' <summary>
    ''' Each call starts its own foreground thread, so the process stays alive until the transfer
    ''' ends.
    ''' </summary>
    Private Sub PullBlobFieldInternal(ByVal pk As PrimaryKeyValue, ByVal fieldName As String, ByVal incrementSize As Integer, ByVal state As Object, ByVal progressCallback As BlobProgressDelegate, ByVal completeCallback As BlobPullCompleteDelegate, ByVal errorCallback As BlobErrorDelegate, ByVal synchronized As Boolean)
        'Create the parameters object
        Dim params As New PullBlobParameters(pk, fieldName, incrementSize, state, progressCallback, completeCallback, errorCallback, synchronized)

        'Start read thread
        Dim thread As New Thread(AddressOf PullBlobFieldThread)
        thread.Start(params)
    End Sub

    Private Sub PushBlobFieldInternal(ByVal pk As PrimaryKeyValue, ByVal fieldName As String, ByVal data As Byte(), ByVal incrementSize As Integer, ByVal state As Object, ByVal progressCallback As BlobProgressDelegate, ByVal completeCallback As BlobPushCompleteDelegate, ByVal errorCallback As BlobErrorDelegate, ByVal synchronized As Boolean)
        'Create the parameters object
        Dim params As New PushBlobParameters(pk, fieldName, data, incrementSize, state, progressCallback, completeCallback, errorCallback, synchronized)

        'Start write thread
        Dim thread As New Thread(AddressOf PushBlobFieldThread)
        thread.Start(params)
    End Sub

    'This block of code will invoke the delegates
    Private Sub InvokeProgressDelegate(ByVal callback As BlobProgressDelegate, ByVal isSynchronized As Boolean, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal nextIncrement As Byte(), ByVal state As Object)
        If callback IsNot Nothing Then
            ' The callback is marshalled only when synchronization was asked for, a sync object
            ' exists and the caller is on another thread. In every other case it runs on the
            ' worker thread. Invoke blocks the worker until the callback returns.
            If isSynchronized AndAlso _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
                _SyncObject.Invoke(callback, New Object() {currentCount, totalCount, nextIncrement, state})
            Else
                callback.Invoke(currentCount, totalCount, nextIncrement, state)
            End If
        End If
    End Sub

    Private Sub InvokePullCompleteDelegate(ByVal callback As BlobPullCompleteDelegate, ByVal isSynchronized As Boolean, ByVal data As Byte(), ByVal state As Object)
        If callback IsNot Nothing Then
            If isSynchronized AndAlso _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
                _SyncObject.Invoke(callback, New Object() {data, state})
            Else
                callback.Invoke(data, state)
            End If
        End If
    End Sub

    Private Sub InvokePushCompleteDelegate(ByVal callback As BlobPushCompleteDelegate, ByVal isSynchronized As Boolean, ByVal state As Object)
        If callback IsNot Nothing Then
            If isSynchronized AndAlso _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
                _SyncObject.Invoke(callback, New Object() {state})
            Else
                callback.Invoke(state)
            End If
        End If
    End Sub

    Private Sub InvokeErrorDelegate(ByVal callback As BlobErrorDelegate, ByVal isSynchronized As Boolean, ByVal ex As Exception, ByVal state As Object)
        If callback IsNot Nothing Then
            If isSynchronized AndAlso _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
                _SyncObject.Invoke(callback, New Object() {ex, state})
            Else
                callback.Invoke(ex, state)
            End If
        End If
    End Sub

#End Region

#Region "ICustomTypeDesciptor Interface"
    Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        ' Passing True makes TypeDescriptor skip this object's own ICustomTypeDescriptor, so the
        ' call does not come back here.
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Private Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Private Overloads Function ICustomTypeDescriptor_GetEvents(ByVal attributes As System.Attribute()) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return ICustomTypeDescriptor_GetProperties(Nothing)
    End Function

    Private Overloads Function ICustomTypeDescriptor_GetProperties(ByVal attributes As Attribute()) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' At design time the reflected properties are returned. At run time the list comes from
        ' PropertyDescriptors, which derived classes override, and the attributes filter is not
        ' applied.
        If DesignMode Then
            Return TypeDescriptor.GetProperties(Me, attributes, True)
        Else
            InternalGetAdditionalPropertyDescriptors()
            Return PropertyDescriptors.ToCollection(Me)
        End If
    End Function

    ''' <summary>
    ''' Every descriptor acts on this object itself.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
#End Region

#Region "IEditableObject"
    Private Sub IEditableObject_BeginEdit() Implements IEditableObject.BeginEdit
        ' Outside the view range this does nothing, so BeginEdit is safe with no current row.
        If (CurrentRowIndex > -1) AndAlso (CurrentRowIndex < CurrentView.Count) Then
            CurrentView(CurrentRowIndex).BeginEdit()
        End If
    End Sub

    ''' <summary>
    ''' This method is a proxy for the view's CancelEdit method, the ideal usage of this is to let the view call this method.
    ''' </summary>
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        ' CurrentRowIndex must be a valid index into CurrentView here.
        CurrentView.Item(CurrentRowIndex).CancelEdit()
        If _IsAddedRecord Then
            'An undone Added record must be totally undone (removed) when CancelEdit is called
            Undo(BusinessUndoType.AllPending)
            ' This is cleared so a later CancelEdit only cancels the edit and does not undo
            ' pending changes again.
            _IsAddedRecord = False
        End If
    End Sub

    ''' <summary>
    ''' This method is a proxy for the view's EndEdit method, the ideal usage of this is to let the view call this method.
    ''' </summary>
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        CurrentView.Item(CurrentRowIndex).EndEdit()
        ' Once the edit is ended, a later CancelEdit no longer removes the added record.
        _IsAddedRecord = False
    End Sub
#End Region

#Region "Methods"
    'Form-Level Methods
    ''' <summary>
    ''' Adds a handler that runs when the field's value changes (a bound control listening).
    ''' </summary>
    Friend Sub AddPropertyChangedHandler(ByVal PropertyName As String, ByVal Handler As EventHandler)
        Dim propertyChangedHandler As EventHandler = Nothing
        _PropertyChangedHandlers.TryGetValue(PropertyName, propertyChangedHandler)
        _PropertyChangedHandlers(PropertyName) = DirectCast([Delegate].Combine(propertyChangedHandler, Handler), EventHandler)
    End Sub

    ''' <summary>
    ''' Removes a handler added by AddPropertyChangedHandler.
    ''' </summary>
    Friend Sub RemovePropertyChangedHandler(ByVal PropertyName As String, ByVal Handler As EventHandler)
        Dim propertyChangedHandler As EventHandler = Nothing
        If _PropertyChangedHandlers.TryGetValue(PropertyName, propertyChangedHandler) Then
            propertyChangedHandler = DirectCast([Delegate].Remove(propertyChangedHandler, Handler), EventHandler)
            If propertyChangedHandler Is Nothing Then
                _PropertyChangedHandlers.Remove(PropertyName)
            Else
                _PropertyChangedHandlers(PropertyName) = propertyChangedHandler
            End If
        End If
    End Sub

    Public Sub InvokeCustomPropertyChangedHandler(ByVal propertyName As String)
        Dim propertyChangedHandler As EventHandler
        ' A property with no registered handler is ignored.
        If _PropertyChangedHandlers.TryGetValue(propertyName, propertyChangedHandler) Then
            propertyChangedHandler.Invoke(Me, EventArgs.Empty)
        End If
    End Sub

    <System.Security.SecurityCritical()> _
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        'Serialize the binary data - actual representation is the datatable
        If _InternalCurrentDataTable Is Nothing Then
            ' The key is written even when there is no table, so the reading side always finds it.
            info.AddValue("_InternalCurrentDataTable", Nothing, GetType(Byte()))
        Else

            Using strm As New MemoryStream
                ' The schema is written with the data so that columns and types come back with the
                ' rows.
                _InternalCurrentDataTable.WriteXml(strm, XmlWriteMode.WriteSchema)
                info.AddValue("_InternalCurrentDataTable", strm.ToArray(), GetType(Byte()))
            End Using

        End If

        'Save private state properties
        info.AddValue("_BrokenRules", _BrokenRules, GetType(BrokenRulesCollection))

        ' Every key is the field name. Renaming a key or changing its type breaks reading of
        ' objects already serialized.
        info.AddValue("_AcceptRowChangesMode", _AcceptRowChangesMode, GetType(AcceptRowChangesOptions))
        info.AddValue("_AllowNullValuesOnNewRow", _AllowNullValuesOnNewRow, GetType(Boolean))
        info.AddValue("_AutoNavigateToFirstBrokenRow", _AutoNavigateToFirstBrokenRow, GetType(Boolean))
        info.AddValue("_CheckCurrentRowBeforeNavigate", _CheckCurrentRowBeforeNavigate, GetType(Boolean))

        info.AddValue("_ChildAutoFilterOption", _ChildAutoFilterOption, GetType(AutoChildFilterOptions))

        info.AddValue("_CurrentRowIndex", _CurrentRowIndex, GetType(Integer))

        info.AddValue("_DataAccessLayerThreads", _DataAccessLayerThreads, GetType(Integer))
        info.AddValue("_DataSourceKey", _DataSourceKey, GetType(String))

        info.AddValue("_EditingState", _EditingState, GetType(BusinessEditingState))

        info.AddValue("_ErrorSavingMode", _ErrorSavingMode, GetType(ErrorSavingOptions))

        info.AddValue("_IgnoreDisposeIterations", _IgnoreDisposeIterations, GetType(Integer))
        info.AddValue("_InitializationPriority", _InitializationPriority, GetType(Integer))

        info.AddValue("_ManageUIReadOnlyState", _ManageUIReadOnlyState, GetType(Boolean))

        info.AddValue("_ReceiveQueryNotifications", _ReceiveQueryNotifications, GetType(Boolean))

        info.AddValue("_SavedSort", _SavedSort, GetType(String))
        info.AddValue("_ShowDeletedRows", _ShowDeletedRows, GetType(Boolean))

        'Update Stored Procedure Information
        info.AddValue("_DeleteConcurrencyType", _DeleteConcurrencyType, GetType(ConcurrencyTypeOptions))
        info.AddValue("_DeleteStoredProcedureName", _DeleteStoredProcedureName, GetType(String))
        info.AddValue("_DeleteUsingStoredProcedure", _DeleteUsingStoredProcedure, GetType(Boolean))

        info.AddValue("_GetServerValuesOnConcurrencyException", _GetServerValuesOnConcurrencyException, GetType(Boolean))
        info.AddValue("_InsertStoredProcedureName", _InsertStoredProcedureName, GetType(String))
        info.AddValue("_InsertUsingStoredProcedure", _InsertUsingStoredProcedure, GetType(Boolean))

        info.AddValue("_OracleSequenceName", _OracleSequenceName, GetType(String))
        info.AddValue("_PrimaryKeyIsAutoIncremented", _PrimaryKeyIsAutoIncremented, GetType(Boolean))
        info.AddValue("_StoredProcedureParameterPrefix", _StoredProcedureParameterPrefix, GetType(String))

        info.AddValue("_UpdateConcurrencyType", _UpdateConcurrencyType, GetType(ConcurrencyTypeOptions))
        info.AddValue("_UpdateStoredProcedureName", _UpdateStoredProcedureName, GetType(String))
        info.AddValue("_UpdateUsingStoredProcedure", _UpdateUsingStoredProcedure, GetType(Boolean))
    End Sub

    ''' <summary>
    ''' Creates a business object from what GetObjectData wrote: its table, its current row and its
    ''' settings, each key being the name of the field it is read back into.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New()
        For Each entry As SerializationEntry In info
            If entry.Name = "_InternalCurrentDataTable" Then
                If entry.Value IsNot Nothing Then
                    _InternalCurrentDataTable = New DataTable()
                    _InternalCurrentDataTable.ReadXml(New MemoryStream(DirectCast(entry.Value, Byte())))
                    _InternalCurrentDataTable.AcceptChanges()
                    AddHandler _InternalCurrentDataTable.DefaultView.ListChanged, AddressOf CurrentView_ListChanged
                End If
            ElseIf entry.Name = "_CurrentRowIndex" Then
                _CurrentRowIndexInternal = CInt(entry.Value)
            Else
                GetType(BusinessLayer).GetField(entry.Name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Me, entry.Value)
            End If
        Next
        'The current row index counts positions in the sorted view
        RestoreCurrentDataTableSort()
    End Sub

    'These methods pull or push blobs in Synchronized form.
    Protected Function PullBlobField(ByVal pk As PrimaryKeyValue, ByVal fieldName As String, ByVal incrementSize As Integer) As Byte()
        'Create the sync state object
        Dim pullState As New PushPullBlobSyncObject()

        'Call the pull method
        PullBlobFieldInternal(pk, fieldName, incrementSize, pullState, Nothing, AddressOf PullBlobSyncComplete, AddressOf BlobSyncError, False)

        'Wait for the handle to be set
        pullState.Handle.WaitOne()
        If pullState.Error IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(pullState.Error).Throw()

        'Return the data
        Return pullState.Data
    End Function

    ''' <summary>
    ''' The blocking forms pass synchronized False, so completion runs on the worker thread and sets
    ''' the handle there. If it were marshalled to a UI thread that is blocked in WaitOne, neither
    ''' side could continue.
    ''' </summary>
    Protected Sub PushBlobField(ByVal pk As PrimaryKeyValue, ByVal fieldName As String, ByVal data As Byte(), ByVal incrementSize As Integer)
        'Create the sync state object
        Dim pushState As New PushPullBlobSyncObject()

        'Call the push method
        PushBlobFieldInternal(pk, fieldName, data, incrementSize, pushState, Nothing, AddressOf PushBlobSyncComplete, AddressOf BlobSyncError, False)

        'Wait for the handle to be set
        pushState.Handle.WaitOne()
        If pushState.Error IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(pushState.Error).Throw()
    End Sub

    'These methods pull or push blobs asynchronously.
    Protected Sub PullBlobFieldAsync(ByVal pk As PrimaryKeyValue, ByVal fieldName As String, ByVal incrementSize As Integer, ByVal state As Object, ByVal progressCallback As BlobProgressDelegate, ByVal completeCallback As BlobPullCompleteDelegate, ByVal errorCallback As BlobErrorDelegate)
        PullBlobFieldInternal(pk, fieldName, incrementSize, state, progressCallback, completeCallback, errorCallback, True)
    End Sub

    Protected Sub PushBlobFieldAsync(ByVal pk As PrimaryKeyValue, ByVal fieldName As String, ByVal data As Byte(), ByVal incrementSize As Integer, ByVal state As Object, ByVal progressCallback As BlobProgressDelegate, ByVal completeCallback As BlobPushCompleteDelegate, ByVal errorCallback As BlobErrorDelegate)
        PushBlobFieldInternal(pk, fieldName, data, incrementSize, state, progressCallback, completeCallback, errorCallback, True)
    End Sub

    'This function adds a broken rule
    Protected Sub AddBrokenRule(ByVal Field As [Enum], ByVal ErrorMessage As String)
        ' The enum member name becomes the field name, so it must match a column name for the
        ' error to appear on the row.
        AddBrokenRule(Field.ToString, ErrorMessage)
    End Sub
    ''' <summary>
    ''' The rule is tied to _CurrentRowIndex, so it must be added while that index points at the row
    ''' being checked, as CheckRules arranges.
    ''' </summary>
    Protected Sub AddBrokenRule(ByVal FieldName As String, ByVal ErrorMessage As String)

        'Adds the broken rule to the collection for the current row.
        _BrokenRules.Add(New BrokenRule(FieldName, ErrorMessage, _CurrentRowIndex))

    End Sub

    'This function adds a broken rule, using an error message from the localization file (via resource key)
    Protected Sub AddBrokenRuleByKey(ByVal Field As [Enum], ByVal ErrorMessageKey As String)
        AddBrokenRuleByKey(Field.ToString, ErrorMessageKey)
    End Sub
    Protected Sub AddBrokenRuleByKey(ByVal FieldName As String, ByVal ErrorMessageKey As String)
        AddBrokenRule(FieldName, UI.Localization.RetrieveTextValue(ErrorMessageKey))
    End Sub

    Protected Overridable Function ExecuteNonQuery(ByVal SQLStatement As String) As Integer
        'This function will execute the command specified by the SQL statement
        Return _DataLayer.ExecuteNonQuery(SQLStatement)
    End Function
    ''' <summary>
    ''' All BLOB updates go through this overload, so an override here intercepts them.
    ''' </summary>
    Protected Overridable Function ExecuteNonQuery(ByVal CommandToExecute As DbCommand) As Integer
        'This function will execute the command specified by the command
        Return _DataLayer.ExecuteNonQuery(CommandToExecute)
    End Function

    Protected Overridable Function ExecuteScalar(ByVal SQLStatement As String) As Object
        'This function will execute the command specified by the SQL statement
        Return _DataLayer.ExecuteScalar(SQLStatement)
    End Function
    ''' <summary>
    ''' All BLOB queries go through this overload, so an override here intercepts them.
    ''' </summary>
    Protected Overridable Function ExecuteScalar(ByVal CommandToExecute As DbCommand) As Object
        'This function will execute the command specified by the command
        Return _DataLayer.ExecuteScalar(CommandToExecute)
    End Function

    Protected Overridable Function CreateTableSchema() As DataColumn()
        ' An empty array means no extra schema columns are added.
        Return New DataColumn() {}
    End Function

    Protected Overridable Function GetCustomBindablePropertyDescriptors() As FieldPropertyDescriptor()
        ' Nothing means there are no custom bindable descriptors.
        Return Nothing
    End Function

    Protected Overridable Function GetCustomFieldsPermissionKeys() As Dictionary(Of String, String)
        Return Nothing
    End Function

    Protected Overridable ReadOnly Property PropertyDescriptors() As PropertyDescriptorDictionary
        Get
            Return Nothing
        End Get
    End Property

    Protected Overridable ReadOnly Property AreCustomDescriptorsEvaluated() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overridable Sub OnConvertNativeDbTypes()
    End Sub

    Friend Sub AddChildBusinessObject(ByVal ChildBusinessObject As BusinessLayer)
        _ChildBusinessObjects.Add(ChildBusinessObject)
        ' The new child is filtered against this object's current row immediately.
        FilterChildRecords(ChildBusinessObject)
    End Sub

    Friend Sub RemoveChildBusinessObject(ByVal ChildBusinessObject As BusinessLayer)
        _ChildBusinessObjects.Remove(ChildBusinessObject)
    End Sub

    Friend Sub ResetPostPrePrimaryKeyValues()
        'Clears the list of post/pre primary key values
        SyncLock _PrimaryKeyPostPreSaveValues
            ' When the values are kept between saves, pairs from earlier saves stay in the
            ' dictionary.
            If Not _KeepPreAndPostPrimaryKeyValuesBetweenSaves Then
                _PrimaryKeyPostPreSaveValues.Clear()
            End If
        End SyncLock
    End Sub

    Friend Sub AddPostPrePrimaryKeyValues(ByVal NewPrimaryKeyValue As Object, ByVal OldPrimaryKeyValue As Object)
        SyncLock _PrimaryKeyPostPreSaveValues
            _PrimaryKeyPostPreSaveValues.Add(NewPrimaryKeyValue, OldPrimaryKeyValue)
        End SyncLock
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub SetEditingState(ByVal EditState As BusinessEditingState)
        ' The single-argument form always refreshes the controls.
        SetEditingState(EditState, True)
    End Sub
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub SetEditingState(ByVal EditState As BusinessEditingState, ByVal RefreshControls As Boolean)
        _EditingState = EditState

        'Reset broken rules background color.
        If EditState = BusinessEditingState.None AndAlso _ErrorProvider IsNot Nothing Then
            _ErrorProvider.Clear()
        End If

        'Indicate change to IsDirty
        OnIsDirtyChanged(IsDirty)

        'Refresh the controls
        OnEditingStateChanged(New EditingStateChangedEventArgs(Me, _EditingState), RefreshControls)
    End Sub

    Public Function CheckRules(ByVal RaiseCheckedEvent As Boolean) As Boolean
        'This is a user called method that can be used for checking business rules
        Dim iRowIndex As Integer
        Dim iSaveCurrentRowIndex As Integer
        Dim iFirstRowWithBrokenRules As Integer

        'Set working Variables
        iSaveCurrentRowIndex = _CurrentRowIndex
        ' -1 means no broken row has been found yet.
        iFirstRowWithBrokenRules = -1

        'We are now in the process of checking rules
        _IsCheckingRules = True

        'clear existing broken rules
        _BrokenRules.Clear()
        If _ErrorProvider IsNot Nothing Then
            _ErrorProvider.Clear()
        End If
        ' _CurrentRowIndex is moved directly, not through Navigate, so CurrentRow and
        ' AddBrokenRule point at the row being checked without raising navigation events. Below,
        ' it is either restored or moved to the first broken row.
        For iRowIndex = 0 To Count - 1
            _CurrentRowIndex = iRowIndex
            If CheckRulesOnCurrentRowIndex() Then
                'Set if this is the first broken rule
                If _BrokenRules.Count > 0 AndAlso iFirstRowWithBrokenRules = -1 Then
                    ' _BrokenRules was cleared before the loop and only checked rows add to it, so
                    ' the first time the count is above zero it belongs to this row.
                    iFirstRowWithBrokenRules = iRowIndex
                End If
            End If
        Next

        'Go to the first row with broken rules if AutoNavigateToFirstBrokenRow is set.
        If _AutoNavigateToFirstBrokenRow AndAlso iFirstRowWithBrokenRules <> -1 Then
            'Go to the first broken row.
            If Not Navigate(BusinessNavigationDirection.AbsolutePosition, iFirstRowWithBrokenRules, Nothing, False) Then
                _CurrentRowIndex = iSaveCurrentRowIndex
            End If
        Else
            'Restore the current row to the original.
            _CurrentRowIndex = iSaveCurrentRowIndex
        End If

        'Show any broken rules.
        Dim isValid As Boolean = (_BrokenRules.Count = 0) Or ShowBrokenRules(RaiseCheckedEvent)

        'We are no longer in the process of checking rules
        _IsCheckingRules = False

        ' Or does not short-circuit, so ShowBrokenRules runs even when no rule is broken. The
        ' result is True when there are no broken rules or when ShowBrokenRules returns True.
        Return isValid
    End Function

    ''' <summary>
    ''' Clears the current row's errors and, when the row is added or modified, checks its rules and
    ''' attaches the broken ones to it. Returns whether the rules were checked.
    ''' </summary>
    Private Function CheckRulesOnCurrentRowIndex() As Boolean
        CurrentRow.ClearErrors()
        ' Errors are cleared on every row, but rules run only for added and modified rows.
        ' Unchanged and deleted rows never collect broken rules.
        If CurrentRow.RowState = DataRowState.Unchanged OrElse CurrentRow.RowState = DataRowState.Deleted Then
            Return False
        End If

        'First, check the simple required fields
        CheckRequiredFields()

        'Trigger the object specific CheckRules procedure for this row
        OnCheckRulesOnCurrentRow(New CheckRulesEventArgs)

        'Add Errors
        For Each rule As BrokenRule In _BrokenRules.ItemsByRowIndex(_CurrentRowIndex)
            ' A rule whose field name is not a column stays in _BrokenRules and still
            ' counts, but it is not attached to the row.
            If _CurrentDataTable.Columns.Contains(rule.FieldName) Then
                CurrentRow.SetColumnError(rule.FieldName, rule.Description)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Checks the rules of the current row only, the way CheckRules checks each row. Returns True
    ''' when the row has no broken rule or a BusinessRulesChecked handler lets it pass.
    ''' </summary>
    Public Function CheckRulesOnRow(ByVal RaiseCheckedEvent As Boolean) As Boolean
        Dim rowIndex As Integer = _CurrentRowIndex

        If rowIndex = -1 Then
            Return True
        End If
        _IsCheckingRules = True

        _BrokenRules.Clear(rowIndex)
        CheckRulesOnCurrentRowIndex()

        Dim isValid As Boolean = (_BrokenRules.CountByRowIndex(rowIndex) = 0) Or ShowBrokenRules(RaiseCheckedEvent)

        _IsCheckingRules = False
        Return isValid
    End Function

#End Region

End Class
#End Region



End Namespace
