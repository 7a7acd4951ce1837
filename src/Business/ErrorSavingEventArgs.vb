Imports VelmeNex.StrataFrame.Data


Namespace Business

    ''' <summary>
    ''' Event arguments for ErrorSaving Event
    ''' </summary>
    Public Class ErrorSavingEventArgs
        Inherits AfterSaveUndoEventArgs

#Region " Constructors "

        ''' <summary>
        ''' Create a new instance.
        ''' </summary>
        ''' <param name="RowsAffected">Rows affected.</param>
        ''' <param name="SaveResultArg">Result from save.</param>
        ''' <param name="SaveExceptionArg">Exception.</param>
        Public Sub New(ByVal RowsAffected As Integer, ByVal SaveResultArg As SaveUndoResult, _
         ByVal SaveExceptionArg As Exception)
            ' RowsAffected is handed to AfterSaveUndoEventArgs and is not stored here.
            MyBase.New(RowsAffected)
            _SaveUndoResult = SaveResultArg
            _SaveUndoException = SaveExceptionArg
        End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Gets the result of the SaveUndo operation.
        ''' </summary>
        Public ReadOnly Property SaveUndoResult() As SaveUndoResult
            Get
                Return _SaveUndoResult
            End Get
        End Property
        ''' <summary>
        ''' This default is always overwritten, because the only constructor assigns the field.
        ''' </summary>
        Private _SaveUndoResult As SaveUndoResult = SaveUndoResult.BusinessExceptionSqlUndoError

        ''' <summary>
        ''' Gets the exception which generated the error.
        ''' </summary>
        Public ReadOnly Property SaveUndoException() As Exception
            Get
                Return _SaveUndoException
            End Get
        End Property
        ''' <summary>
        ''' This stays Nothing if the caller passes no exception.
        ''' </summary>
        Private _SaveUndoException As Exception = Nothing

#End Region ' End Properties

    End Class
End Namespace
