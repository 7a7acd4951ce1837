Namespace Business

	''' <summary>
	''' The component that exposes a business object to Windows Forms binding: a BindingSource over
	''' the rows the business object shows (its CurrentView), given the new rows whenever the
	''' business object's table is refilled. The generic BusinessBindingSource(Of TSourceBO)
	''' derives from it for each business object class.
	''' </summary>
	Public MustInherit Class BusinessBindingSource : Inherits System.Windows.Forms.BindingSource

		''' <summary>
		''' Gets or sets the business object this source exposes.
		''' </summary>
		Public Property BusinessObject() As BusinessLayer
			Get
				Return _BusinessObject
			End Get
			Set(ByVal value As BusinessLayer)
				If _BusinessObject IsNot Nothing Then RemoveHandler _BusinessObject.CurrentDataTableRefilled, AddressOf ShowRows
				If _BusinessObject IsNot Nothing Then RemoveHandler _BusinessObject.Navigated, AddressOf FollowBusinessObject
				_BusinessObject = value
				If value IsNot Nothing Then AddHandler value.CurrentDataTableRefilled, AddressOf ShowRows
				If value IsNot Nothing Then AddHandler value.Navigated, AddressOf FollowBusinessObject
				ShowRows()
			End Set
		End Property
		Private _BusinessObject As BusinessLayer

		Private Sub ShowRows()
			DataSource = If(_BusinessObject Is Nothing, Nothing, _BusinessObject.CurrentView)
		End Sub

		''' <summary>
		''' Moves Position to the business object's current row after it navigates.
		''' </summary>
		Private Sub FollowBusinessObject(ByVal e As NavigatedEventArgs)
			Position = e.CurrentRowIndex
		End Sub

		''' <summary>
		''' Navigates the business object to the row Position moved to; nothing is done when it is
		''' already there, so the Position set by FollowBusinessObject goes no further.
		''' </summary>
		Protected Overrides Sub OnPositionChanged(ByVal e As EventArgs)
			MyBase.OnPositionChanged(e)
			If _BusinessObject IsNot Nothing AndAlso Position <> _BusinessObject.CurrentRowIndex Then _BusinessObject.Navigate(BusinessNavigationDirection.AbsolutePosition, Position)
		End Sub

	End Class

	''' <summary>
	''' This class must be inherited for each defined BusinessLayer (BO) class. The inherited class
	''' will only declare a SourceBO property of the same type as the BusinessLayer class. This
	''' allows the designer to limit the choice of BusinessLayer class for this BusinessBindingSource
	''' component.
	''' </summary>
	''' <typeparam name="TSourceBO">BusinessLayer class.</typeparam>
	<System.ComponentModel.ToolboxItem(False)> _
	Public MustInherit Class BusinessBindingSource(Of TSourceBO As {New, BusinessLayer}) : Inherits BusinessBindingSource

#Region " Public Properties "

		''' <summary>
		''' Gets the strongly typed BusinessLayer instance.
		''' </summary>
		''' <value>The backing BusinessLayer instance.</value>
		Public ReadOnly Property SourceBO() As TSourceBO
			Get
				' This is the same instance assigned to BusinessObject in the constructor, typed
				' as TSourceBO.
				Return _SourceBO
			End Get
		End Property
		Private _SourceBO As New TSourceBO()

#End Region ' End Public Properties

#Region " Constructors "

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		Public Sub New()
			MyBase.New()
			' VB runs field initializers after MyBase.New. The base constructor therefore sees no
			' business object, and it is handed over only here.
			Me.BusinessObject = _SourceBO
		End Sub

#End Region ' End Constructors

	End Class

End Namespace
