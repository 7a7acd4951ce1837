Namespace Data

    ''' <summary>
    ''' The registered data sources, by DataSourceKey; the key "" is the default source. Safe for use
    ''' from several threads.
    ''' </summary>
    Public Class DataSourceCollection

        Private ReadOnly _Items As New Dictionary(Of String, DbDataSourceItem)

        ''' <summary>
        ''' Registers a data source under its DataSourceKey. A source already registered under that key
        ''' is replaced and becomes unavailable, so data layers using it look the key up again.
        ''' </summary>
        Public Sub Add(ByVal Item As DbDataSourceItem)
            Dim Replaced As DbDataSourceItem = Nothing
            SyncLock _Items
                If _Items.TryGetValue(Item.DataSourceKey, Replaced) Then
                    Replaced.IsAvailable = False
                End If
                _Items(Item.DataSourceKey) = Item
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns whether a data source is registered under the key.
        ''' </summary>
        Public Function ContainsKey(ByVal DataSourceKey As String) As Boolean
            SyncLock _Items
                Return _Items.ContainsKey(DataSourceKey)
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets the data source registered under the key; an unknown key throws DataLayerException.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal DataSourceKey As String) As DbDataSourceItem
            Get
                Dim Found As DbDataSourceItem = Nothing
                SyncLock _Items
                    If _Items.TryGetValue(DataSourceKey, Found) Then
                        Return Found
                    End If
                End SyncLock
                Throw New DataLayerException("The DataSourceKey [" & DataSourceKey & "] was not found within the available DataSources.")
            End Get
        End Property

    End Class

End Namespace
