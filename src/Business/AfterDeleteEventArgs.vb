Namespace Business

	''' <summary>
	''' Provides data for the <seealso cref="BusinessLayer.AfterDelete"/> event of the <seealso cref="BusinessLayer"/> class.
	''' </summary>
	Public Class AfterDeleteEventArgs
		Inherits EventArgs

#Region " Instance Constructors "

		''' <summary>
		''' Initializes a new instance.
		''' </summary>
        ''' <param name="BusinessObjectArg">The business object for which the delete
		''' operation was made.</param>
		''' <param name="RowsAffectedArg">Number of rows deleted by the operation.</param>
		Public Sub New(ByVal BusinessObjectArg As BusinessLayer, ByVal RowsAffectedArg As Integer)
			MyBase.New()
			' Both values are stored as passed, and Nothing is accepted. Neither can change after
			' construction.
			Me._BusinessObject = BusinessObjectArg
			Me._RowsAffected = RowsAffectedArg
		End Sub

#End Region ' End Instance Constructors

#Region " Instance Properties "

		''' <summary>
		''' Gets number of rows deleted by the underlying SaveUndo method.
        ''' </summary>
        ''' <value>The number of rows affected</value>
		Public ReadOnly Property RowsAffected() As Integer
			Get
				' This is read-only, so a handler cannot alter the reported count. It may be 0.
				Return _RowsAffected
			End Get
		End Property
		Private _RowsAffected As Integer = 0

		''' <summary>
		''' Gets the business object which was deleted.
        ''' </summary>
        ''' <value>A <seealso cref="BusinessLayer"/> reference</value>
        Public ReadOnly Property BusinessObject() As BusinessLayer
            Get
                Return _BusinessObject
            End Get
        End Property
		Private _BusinessObject As BusinessLayer = Nothing

#End Region ' End Instance Properties

    End Class
End Namespace
