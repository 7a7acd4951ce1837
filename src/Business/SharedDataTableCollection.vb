Namespace Business

    Partial Public Class BusinessLayer
        Inherits BusinessLayerBase

        ''' <summary>
        ''' The data tables that business objects share by SharedDataTableKey: for each key, the
        ''' table and the business objects that use it. It moves a business object's change
        ''' notifications to the table it shows, hands a refilled table to every user of the key and
        ''' passes row moves to those that share the row index.
        ''' </summary>
        Friend NotInheritable Class SharedDataTableCollection

            Private _Tables As New Dictionary(Of String, DataTable)
            Private _BusinessObjects As New Dictionary(Of String, List(Of BusinessLayer))

            ''' <summary>
            ''' Gets the table shared under the key, or Nothing when no business object uses it.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal SharedDataTableKey As String) As DataTable
                Get
                    Dim table As DataTable = Nothing
                    SyncLock _Tables
                        _Tables.TryGetValue(SharedDataTableKey, table)
                    End SyncLock
                    Return table
                End Get
            End Property

            ''' <summary>
            ''' Registers a business object under its key: the first one shares its own table, the
            ''' others show that table from now on.
            ''' </summary>
            Public Sub AddBusinessObjectTable(ByVal BusinessObject As BusinessLayer)
                Dim key As String = BusinessObject._SharedDataTableKey
                Dim ownTable As DataTable = BusinessObject._CurrentDataTable(True)
                Dim table As DataTable = Nothing
                SyncLock _Tables
                    If Not _Tables.TryGetValue(key, table) Then
                        _Tables.Add(key, ownTable)
                        _BusinessObjects.Add(key, New List(Of BusinessLayer))
                    ElseIf table IsNot ownTable Then
                        RemoveHandler ownTable.DefaultView.ListChanged, AddressOf BusinessObject.CurrentView_ListChanged
                        AddHandler table.DefaultView.ListChanged, AddressOf BusinessObject.CurrentView_ListChanged
                    End If
                    _BusinessObjects(key).Add(BusinessObject)
                End SyncLock
            End Sub

            ''' <summary>
            ''' Unregisters a business object from its key; it goes back to its own table, and the
            ''' key is dropped with its last user.
            ''' </summary>
            Public Sub RemoveReferencesToBusinessObject(ByVal BusinessObject As BusinessLayer)
                Dim key As String = BusinessObject._SharedDataTableKey
                Dim users As List(Of BusinessLayer) = Nothing
                SyncLock _Tables
                    If _BusinessObjects.TryGetValue(key, users) AndAlso users.Remove(BusinessObject) Then
                        Dim table As DataTable = _Tables(key)
                        Dim ownTable As DataTable = BusinessObject._InternalCurrentDataTable
                        If ownTable IsNot Nothing AndAlso table IsNot ownTable Then
                            RemoveHandler table.DefaultView.ListChanged, AddressOf BusinessObject.CurrentView_ListChanged
                            AddHandler ownTable.DefaultView.ListChanged, AddressOf BusinessObject.CurrentView_ListChanged
                        End If
                        If users.Count = 0 Then
                            _Tables.Remove(key)
                            _BusinessObjects.Remove(key)
                        End If
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' Shares the table a business object was just given with the other users of its key;
            ''' they show it from its first row.
            ''' </summary>
            Public Sub ChangeDataTable(ByVal BusinessObject As BusinessLayer)
                Dim key As String = BusinessObject._SharedDataTableKey
                Dim newTable As DataTable = BusinessObject._InternalCurrentDataTable
                Dim oldTable As DataTable = Nothing
                SyncLock _Tables
                    If Not _Tables.TryGetValue(key, oldTable) OrElse oldTable Is newTable Then
                        Return
                    End If
                    _Tables(key) = newTable
                End SyncLock
                For Each bo As BusinessLayer In GetOtherBusinessObjects(BusinessObject)
                    RemoveHandler oldTable.DefaultView.ListChanged, AddressOf bo.CurrentView_ListChanged
                    AddHandler newTable.DefaultView.ListChanged, AddressOf bo.CurrentView_ListChanged
                    bo.ResetNavigationPointers()
                    bo.OnCurrentDataTableRefilled()
                Next
            End Sub

            ''' <summary>
            ''' Moves the users of the key that share the row index to the business object's row.
            ''' </summary>
            Public Sub ChangeRowIndex(ByVal BusinessObject As BusinessLayer)
                For Each bo As BusinessLayer In GetOtherBusinessObjects(BusinessObject)
                    If bo._SharedDataTableShareRowIndex AndAlso bo._CurrentRowIndexInternal <> BusinessObject._CurrentRowIndexInternal Then
                        bo.SetSharedCurrentRowIndex(BusinessObject._CurrentRowIndexInternal)
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Moves the business object to the row of a user of its key that shares the row index.
            ''' </summary>
            Public Sub SetCurrentRowIndexIfAvailable(ByVal BusinessObject As BusinessLayer)
                For Each bo As BusinessLayer In GetOtherBusinessObjects(BusinessObject)
                    If bo._SharedDataTableShareRowIndex Then
                        If bo._CurrentRowIndexInternal <> BusinessObject._CurrentRowIndexInternal Then
                            BusinessObject.SetSharedCurrentRowIndex(bo._CurrentRowIndexInternal)
                        End If
                        Exit For
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Tells the other users of the key that a row was added to their table.
            ''' </summary>
            Public Sub RaiseSharedAfterAddNew(ByVal BusinessObject As BusinessLayer)
                For Each bo As BusinessLayer In GetOtherBusinessObjects(BusinessObject)
                    bo.OnInternalAfterAddNew(EventArgs.Empty)
                Next
            End Sub

            Private Function GetOtherBusinessObjects(ByVal BusinessObject As BusinessLayer) As List(Of BusinessLayer)
                Dim others As New List(Of BusinessLayer)
                Dim users As List(Of BusinessLayer) = Nothing
                SyncLock _Tables
                    If _BusinessObjects.TryGetValue(BusinessObject._SharedDataTableKey, users) Then
                        others.AddRange(users)
                        others.Remove(BusinessObject)
                    End If
                End SyncLock
                Return others
            End Function

        End Class

    End Class

End Namespace
