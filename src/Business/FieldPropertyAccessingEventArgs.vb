Namespace Business

	''' <summary>
	''' Provides data for the <seealso cref="BusinessLayer.FieldPropertyAccessing"/> event.
	''' </summary>
	Public Class FieldPropertyAccessingEventArgs : Inherits EventArgs

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="FieldProperty">Field property enumeration value.</param>
        ''' <param name="Value">Current value.</param>
        Public Sub New(ByVal FieldProperty As [Enum], ByVal Value As Object)
			_FieldAccessing = FieldProperty
            ' ValueToReturn starts as the current value, so a handler that leaves it alone passes
            ' that value on.
            _ValueToReturn = Value
		End Sub

#End Region ' End Constructors

#Region " Properties "

		''' <summary>
		''' Gets the Field Property value.
		''' </summary>
        Protected ReadOnly Property Field() As [Enum]
            Get
                ' This is Protected, so only a derived class can see which field is being read.
                Return _FieldAccessing
            End Get
        End Property
        Private _FieldAccessing As [Enum]

        ''' <summary>
        ''' Gets or sets the property value.
        ''' </summary>
        Public Property ValueToReturn() As Object
            Get
                Return _ValueToReturn
            End Get
            Set(ByVal Value As Object)
				_ValueToReturn = Value
			End Set
		End Property
		Private _ValueToReturn As Object

#End Region ' End Properties

    End Class

End Namespace
