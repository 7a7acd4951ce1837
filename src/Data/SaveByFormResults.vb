Namespace Data
    ''' <summary>
    ''' The result of saving one business object's table: rows saved, the outcome and the
    ''' exception that stopped it, if any.
    ''' </summary>
    Public Class SaveByFormResults
        Inherits AfterSaveUndoEventArgs

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        Public Sub New(ByVal RowsAffected As Integer, ByVal Result As SaveUndoResult, ByVal SaveException As Exception)
            MyBase.New(RowsAffected)
            _SaveUndoResult = Result
            _SaveUndoException = SaveException
        End Sub

        ''' <summary>
        ''' Gets the outcome of the save.
        ''' </summary>
        Public ReadOnly Property SaveUndoResult() As SaveUndoResult
            Get
                Return _SaveUndoResult
            End Get
        End Property
        Private _SaveUndoResult As SaveUndoResult

        ''' <summary>
        ''' Gets the exception raised while saving, or Nothing.
        ''' </summary>
        Public ReadOnly Property SaveUndoException() As Exception
            Get
                Return _SaveUndoException
            End Get
        End Property
        Private _SaveUndoException As Exception
    End Class
End Namespace
