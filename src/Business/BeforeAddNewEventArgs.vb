Namespace Business

	''' <summary>
	''' Provides data for the <seealso cref="BusinessLayer.BeforeAddNew"/> event of the <seealso cref="BusinessLayer"/> class.
	''' </summary>
	Public Class BeforeAddNewEventArgs
		Inherits EventArgs

#Region " Instance Constructors "

		''' <summary>
		''' Initializes a new instance.
        ''' </summary>
        ''' <param name="BusinessObject">A <seealso cref="BusinessLayer"/> reference.</param>
        Public Sub New(ByVal BusinessObject As BusinessLayer)
            MyBase.New()
            ' The business object is fixed at construction; only Cancel can change afterwards.
            Me._BusinessObject = BusinessObject
        End Sub

#End Region ' End Instance Constructors

#Region " Instance Properties "

		''' <summary>
		''' Gets or sets whether the Add New operation is canceled.
		''' </summary>
        Public Property Cancel() As Boolean
			Get
				Return _Cancel
			End Get
			Set(ByVal Value As Boolean)
				_Cancel = Value
			End Set
        End Property
        ''' <summary>
        ''' Cancel starts False. Any handler can set it, and a later handler can set it back.
        ''' </summary>
        Private _Cancel As Boolean = False

        ''' <summary>
        ''' Gets the business object.
        ''' </summary>
        ''' <value>A <seealso cref="BusinessLayer"/> reference.</value>
        Public ReadOnly Property BusinessObject() As BusinessLayer
			Get
				Return _BusinessObject
			End Get
        End Property
        Private _BusinessObject As BusinessLayer = Nothing

#End Region ' End Instance Properties

    End Class
End Namespace
