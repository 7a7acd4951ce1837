Namespace Data

    ''' <summary>
    ''' What kind of failure a DataLayerSaveError records.
    ''' </summary>
    Public Enum DataLayerSaveErrorTypeOptions
        ''' <summary>Writing the row threw an exception.</summary>
        Exception
        ''' <summary>A concurrency conflict, with no ConcurrencyException event to settle it.</summary>
        RowConcurrencyFailedNoEvent
        ''' <summary>A concurrency conflict: the row no longer exists on the server.</summary>
        RowConcurrencyFailedNotExists
        ''' <summary>A concurrency conflict: the server row holds other values.</summary>
        RowConcurrencyFailedValueMismatch
    End Enum

    ''' <summary>
    ''' One row that could not be saved, and why.
    ''' </summary>
    Public Class DataLayerSaveError

        ''' <summary>
        ''' Records the failure of one row.
        ''' </summary>
        Public Sub New(ByVal Ex As Exception, ByVal ErrorType As DataLayerSaveErrorTypeOptions, ByVal LocalRow As DataRow, ByVal ServerRow As DataRow)
            Me.Exception = Ex
            Me.ErrorType = ErrorType
            Me.LocalRow = LocalRow
            Me.ServerRow = ServerRow
        End Sub

        ''' <summary>
        ''' Gets the exception that describes the failure.
        ''' </summary>
        Public ReadOnly Property Exception As System.Exception

        ''' <summary>
        ''' Gets the kind of failure.
        ''' </summary>
        Public ReadOnly Property ErrorType As DataLayerSaveErrorTypeOptions

        ''' <summary>
        ''' Gets the local row that was being saved.
        ''' </summary>
        Public ReadOnly Property LocalRow As DataRow

        ''' <summary>
        ''' Gets the server's row, when it was read for a concurrency conflict; otherwise Nothing.
        ''' </summary>
        Public ReadOnly Property ServerRow As DataRow

    End Class

    ''' <summary>
    ''' The save errors of one save. Save threads add to it at the same time, so adding and clearing are locked.
    ''' </summary>
    Public Class DataLayerSaveErrorCollection
        Inherits System.Collections.ObjectModel.Collection(Of DataLayerSaveError)

        Private ReadOnly _Lock As New Object()

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DataLayerSaveError)
            SyncLock _Lock
                MyBase.InsertItem(index, item)
            End SyncLock
        End Sub

        Protected Overrides Sub ClearItems()
            SyncLock _Lock
                MyBase.ClearItems()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns the errors held now, taken under the lock.
        ''' </summary>
        Friend Function ToArray() As DataLayerSaveError()
            SyncLock _Lock
                Return Items.ToArray()
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' Thrown when a save has failed. It carries its own copy of the save errors, so a later save that
    ''' clears the data layer's list leaves them in place.
    ''' </summary>
    Public Class DataLayerSavingException
        Inherits Exception

        Private Sub New(ByVal Message As String, ByVal InnerException As Exception, ByVal Errors As DataLayerSaveErrorCollection)
            MyBase.New(Message, InnerException)
            Me.Errors = Errors
        End Sub

        ''' <summary>
        ''' Gets the errors of the failed save.
        ''' </summary>
        Public ReadOnly Property Errors As DataLayerSaveErrorCollection

        ''' <summary>
        ''' Creates the exception from a copy of the given errors. Its inner exception is that of the
        ''' first error, which holds the database's message.
        ''' </summary>
        Public Shared Function CreateNew(ByVal Errors As DataLayerSaveErrorCollection) As DataLayerSavingException
            Dim Copy As New DataLayerSaveErrorCollection()
            For Each SaveError As DataLayerSaveError In Errors.ToArray()
                Copy.Add(SaveError)
            Next

            Return New DataLayerSavingException("The data could not be saved.", If(Copy.Count = 0, Nothing, Copy(0).Exception), Copy)
        End Function

    End Class

End Namespace
