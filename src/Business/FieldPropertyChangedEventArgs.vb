Namespace Business

    ''' <summary>
    ''' Provides data for the <seealso cref="BusinessLayer.FieldPropertyChanged"/> event.
    ''' </summary>
    Public Class FieldPropertyChangedEventArgs : Inherits EventArgs

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="FieldProperty">Field property enumeration value.</param>
        Public Sub New(ByVal FieldProperty As [Enum])
            _FieldChanged = FieldProperty
        End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Gets the Field Property value.
        ''' </summary>
        Protected ReadOnly Property Field() As [Enum]
            Get
                ' This is Protected, so only a derived class can read which field changed.
                Return _FieldChanged
            End Get
        End Property
        Private _FieldChanged As [Enum]

#End Region ' End Properties

    End Class

End Namespace
