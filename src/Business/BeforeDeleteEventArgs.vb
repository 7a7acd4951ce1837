Namespace Business
	''' <summary>
	''' Event arguments for the BeforeDelete event of the BusinessLayer class.
	''' </summary>
	Public Class BeforeDeleteEventArgs
		Inherits EventArgs

#Region " Properties "

		''' <summary>
		'''  Gets or sets whether the delete operation is canceled.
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
		''' Cancel starts False. Handlers share this instance, so the last value written wins.
		''' </summary>
		Private _Cancel As Boolean = False

		''' <summary>
		'''  Gets BusinessObject whose data is about to be deleted.
		''' </summary>
		Public ReadOnly Property BusinessObject() As BusinessLayer
			Get
				Return _BusinessObject
			End Get
		End Property
		Private _BusinessObject As BusinessLayer = Nothing

#End Region ' End Properties

#Region " Constructors "

        ''' <summary>
        ''' Initializes a new instance.
        ''' </summary>
        ''' <param name="BusinessObjectArg">The business object.</param>
        Public Sub New(ByVal BusinessObjectArg As BusinessLayer)
			MyBase.New()
			' The business object is fixed at construction and may be Nothing.
			_BusinessObject = BusinessObjectArg
		End Sub

#End Region ' End Constructors

	End Class
End Namespace
