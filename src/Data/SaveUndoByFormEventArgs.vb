Imports VelmeNex.StrataFrame.Business

Namespace Data
    ''' <summary>
    ''' Event arguments raised by a form before it saves or undoes its business objects.
    ''' </summary>
    Public Class BeforeSaveUndoByFormEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Gets or sets whether the form's save or undo is cancelled.
        ''' </summary>
        Public Property Cancel() As Boolean
    End Class

    ''' <summary>
    ''' Event arguments raised by a form after it saved or undid its business objects: the total
    ''' rows, the combined result and each business object's own result.
    ''' </summary>
    Public Class AfterSaveUndoByFormEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Gets the combined result: Saved unless a business object reported otherwise, then the
        ''' first result that was not Saved.
        ''' </summary>
        Public ReadOnly Property SaveUndoResult() As SaveUndoResult
            Get
                Return _SaveUndoResult
            End Get
        End Property
        Private _SaveUndoResult As SaveUndoResult = SaveUndoResult.Saved

        ''' <summary>
        ''' Gets the rows affected over all business objects.
        ''' </summary>
        Public ReadOnly Property TotalRowsAffected() As Integer
            Get
                Return _TotalRowsAffected
            End Get
        End Property
        Private _TotalRowsAffected As Integer

        ''' <summary>
        ''' Gets the result of each business object.
        ''' </summary>
        Public ReadOnly Property ResultsByBusinessObject() As Dictionary(Of BusinessLayer, AfterSaveUndoEventArgs)
            Get
                Return _ResultsByBusinessObject
            End Get
        End Property
        Private _ResultsByBusinessObject As New Dictionary(Of BusinessLayer, AfterSaveUndoEventArgs)

        ''' <summary>
        ''' Adds a business object's rows to the total.
        ''' </summary>
        Public Sub AddToTotalRowsAffected(ByVal RowsAffected As Integer)
            _TotalRowsAffected += RowsAffected
        End Sub

        ''' <summary>
        ''' Records a result; only the first result other than Saved is kept.
        ''' </summary>
        Public Sub SetSaveUndoResult(ByVal Result As SaveUndoResult)
            If _SaveUndoResult = SaveUndoResult.Saved Then
                _SaveUndoResult = Result
            End If
        End Sub

        ''' <summary>
        ''' Records the result of one business object.
        ''' </summary>
        Public Sub AddBusinessObjectResult(ByVal BusinessObject As BusinessLayer, ByVal Result As AfterSaveUndoEventArgs)
            _ResultsByBusinessObject(BusinessObject) = Result
        End Sub
    End Class
End Namespace
