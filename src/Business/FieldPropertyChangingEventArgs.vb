Namespace Business

	''' <summary>
	''' Provides data for the <seealso cref="BusinessLayer.FieldPropertyChanging"/> event.
	''' </summary>
	Public Class FieldPropertyChangingEventArgs : Inherits EventArgs

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="FieldProperty">Field property enumeration value.</param>
        ''' <param name="PropertyValue">Value being assigned.</param>
        Public Sub New(ByVal FieldProperty As [Enum], ByVal PropertyValue As Object)
            _FieldChanging = FieldProperty
            ' FieldValue starts as the value being assigned.
            _FieldValue = PropertyValue
        End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Gets the Field Property value.
        ''' </summary>
        Protected ReadOnly Property Field() As [Enum]
            Get
                Return _FieldChanging
            End Get
        End Property
        Private _FieldChanging As [Enum]

        ''' <summary>
        ''' Gets or sets the new field value.
        ''' </summary>
        Public Property FieldValue() As Object
            Get
                Return _FieldValue
            End Get
            Set(ByVal Value As Object)
                ' A handler can replace the value being assigned by setting this.
                _FieldValue = Value
            End Set
        End Property
        Private _FieldValue As Object

#End Region ' End Properties

    End Class

End Namespace
