Namespace Business
    ''' <summary>
    ''' Provides data for the <seealso cref="BusinessLayer.UnsavedChangesExist"/> event of the <seealso cref="BusinessLayer"/> class.
    ''' </summary>
    Public Class UnsavedChangesExistEventArgs : Inherits EventArgs

#Region " Instance Properties "

        ''' <summary>
		''' Gets or sets the exit status of the exit operation.
        ''' </summary>
        ''' <value>The exit status can either be ExitStatusSuccess or ExitStatusFail.</value>
        Public Property ExitStatus() As ExitStatus
            Get
                Return _ExitStatus
            End Get
            Set(ByVal Value As ExitStatus)
				_ExitStatus = Value
			End Set
		End Property
		''' <summary>
		''' This starts as ExitStatusFail, so the status is fail unless a handler sets it.
		''' </summary>
		Private _ExitStatus As ExitStatus = ExitStatus.ExitStatusFail

#End Region ' Instance Properties

	End Class
End Namespace
