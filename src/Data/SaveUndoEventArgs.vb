Namespace Data
    ''' <summary>
    ''' Event arguments raised before a save or an undo; a handler sets Cancel to stop it.
    ''' </summary>
    Public Class BeforeSaveUndoEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Gets or sets whether the save or undo is cancelled.
        ''' </summary>
        Public Property Cancel() As Boolean
    End Class

    ''' <summary>
    ''' Event arguments raised after a save or an undo.
    ''' </summary>
    Public Class AfterSaveUndoEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="RowsAffected">The number of rows saved or undone.</param>
        Public Sub New(ByVal RowsAffected As Integer)
            _RowsAffected = RowsAffected
        End Sub

        ''' <summary>
        ''' Gets the number of rows saved or undone.
        ''' </summary>
        Public ReadOnly Property RowsAffected() As Integer
            Get
                Return _RowsAffected
            End Get
        End Property
        Private _RowsAffected As Integer
    End Class
End Namespace
