Namespace Business
	''' <summary>
	''' Event arguments for when the editing state of a business object changes.
	''' </summary>
	Public Class EditingStateChangedEventArgs
		Inherits EventArgs

#Region " Constructors "

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		''' <param name="BusinessObject">The business object whose editing state changed.</param>
		''' <param name="EditingState">The new editing state.</param>
		Public Sub New(ByVal BusinessObject As BusinessLayer, ByVal EditingState As BusinessEditingState)
			_BusinessObject = BusinessObject
			' Only the new state is carried; the previous state is not available from this object.
			_EditingState = EditingState
		End Sub

#End Region ' End Constructors

#Region " Properties "

		''' <summary>
		''' Gets the business object whose editing state changed.
		''' </summary>
		''' <value>A <seealso cref="BusinessLayer"/> reference.</value>
		Public ReadOnly Property BusinessObject() As BusinessLayer
			Get
				Return _BusinessObject
			End Get
		End Property
		Private _BusinessObject As BusinessLayer

		''' <summary>
		''' Gets the new editing state.
		''' </summary>
		''' <value>The editing state.</value>
		Public ReadOnly Property EditingState() As BusinessEditingState
			Get
				Return _EditingState
			End Get
		End Property
		Private _EditingState As BusinessEditingState

#End Region ' End Properties

	End Class
End Namespace
