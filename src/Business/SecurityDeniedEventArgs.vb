Imports System.Security

Namespace Business
	''' <summary>
	''' Event arguments for when the user is denied a permission to perform a specific permission action.
	''' </summary>
	Public Class SecurityDeniedEventArgs
		Inherits EventArgs

#Region " Constructors "

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		''' <param name="PermissionKey">Permission key expressing the denied permission.
		''' </param>
		''' <param name="PermissionInfo">Permission info object
		''' </param>
		Public Sub New(ByVal PermissionKey As String, ByVal PermissionInfo As StrataFrame.Security.PermissionInfo)
			' Both values are fixed at construction and exposed read-only to handlers.
			_PermissionInfo = PermissionInfo
			_PermissionKey = PermissionKey
		End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Gets the permission information about permissions granted on the permission key
        ''' tested.
        ''' </summary>
        ''' <value>Permission info.</value>
        Public ReadOnly Property PermissionInfo() As StrataFrame.Security.PermissionInfo
            Get
                Return _PermissionInfo
            End Get
        End Property
        Private _PermissionInfo As StrataFrame.Security.PermissionInfo

        ''' <summary>
        ''' Gets the permission key representing the permission that is denied.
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
