Namespace Business
	''' <summary>
	''' EventArgs returned in the <seealso cref="BusinessLayer.ParentBusinessObjectChanged"/>.
	''' </summary>
	Public Class ParentBusinessObjectChangedEventArgs : Inherits EventArgs

#Region " Constructors "

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		''' <param name="previousBO">The parent <seealso cref="BusinessLayer"/> before the change.</param>
		''' <param name="newBO">The new parent <seealso cref="BusinessLayer"/>.</param>
        Public Sub New(ByVal previousBO As BusinessLayer, ByVal newBO As BusinessLayer)
            ' The parameter order is previous, then new; swapped arguments at a call site are not
            ' detected. Either may be Nothing.
            _NewParentBusinessObject = newBO
            _PreviousParentBusinessObject = previousBO
        End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Gets or sets the new <seealso cref="BusinessLayer"/> to use as parent.
        ''' </summary>
        ''' <value>A <seealso cref="BusinessLayer"/> instance.</value>
        Public Property NewParentBusinessObject() As BusinessLayer
            Get
                Return _NewParentBusinessObject
            End Get
            Set(ByVal Value As BusinessLayer)
				' Both parents are settable, so a handler can substitute the parent that is passed
				' on.
				_NewParentBusinessObject = Value
			End Set
		End Property
		Private _NewParentBusinessObject As BusinessLayer = Nothing

        ''' <summary>
        ''' Gets or sets the previous parent <seealso cref="BusinessLayer"/>.
        ''' </summary>
        ''' <value>A <seealso cref="BusinessLayer"/> instance.</value>
        Public Property PreviousParentBusinessObject() As BusinessLayer
            Get
                Return _PreviousParentBusinessObject
            End Get
            Set(ByVal Value As BusinessLayer)
				_PreviousParentBusinessObject = Value
			End Set
		End Property
		Private _PreviousParentBusinessObject As BusinessLayer = Nothing

#End Region ' End Properties

	End Class

End Namespace
