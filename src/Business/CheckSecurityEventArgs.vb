Namespace Business
	''' <summary>
	''' Event arguments for checking whether the user has a specific permission.
	''' </summary>
	Public Class CheckSecurityEventArgs
		Inherits EventArgs

#Region " Constructors "

		''' <summary>
		''' Creates a new instance using the current user's permission for the key.
		''' </summary>
		''' <param name="PermissionKey">Permission key to test.</param>
		Public Sub New(ByVal PermissionKey As String)
			' The permission is looked up on SecurityBasics.CurrentUser once, at construction.
			' Later changes to the user are not reflected.
			Me.New(PermissionKey, StrataFrame.Security.SecurityBasics.CurrentUser.GetPermission(PermissionKey))
		End Sub

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		''' <param name="PermissionKey">Permission key to test.</param>
		''' <param name="Info">Permission info object.</param>
		Public Sub New(ByVal PermissionKey As String, ByVal Info As StrataFrame.Security.PermissionInfo)
			_PermissionInfo = Info
			_PermissionKey = PermissionKey
		End Sub

#End Region ' End Constructors

#Region " Properties "

		''' <summary>
		''' Gets or sets the permission information for the permission key tested.
		''' </summary>
		''' <value>Permission info.</value>
		Public Property PermissionInfo() As StrataFrame.Security.PermissionInfo
			Get
				Return _PermissionInfo
			End Get
			Set(ByVal Value As StrataFrame.Security.PermissionInfo)
				' A handler can replace the permission info, while PermissionKey stays fixed.
				_PermissionInfo = Value
			End Set
		End Property
		Private _PermissionInfo As StrataFrame.Security.PermissionInfo

		''' <summary>
		''' Gets the permission key being tested.
		''' </summary>
		''' <value>The permission key.</value>
		Public ReadOnly Property PermissionKey() As String
			Get
				Return _PermissionKey
			End Get
		End Property
		Private _PermissionKey As String

#End Region ' End Properties

	End Class
End Namespace
