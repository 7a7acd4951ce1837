Imports System.Security

Namespace Business

	''' <summary>
	''' Base EventArgs for field security tests
	''' </summary>
    ''' <remarks>Contains the information needed to check whether or not to permission to alter a field
    ''' contained within a data layer.</remarks>
    Public MustInherit Class CheckFieldSecurityEventArgsBase
		Inherits EventArgs

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="CustomField">Custom field.</param>
        ''' <param name="PermissionKey">Permission key.</param>
        ''' <param name="Perm"><seealso cref="BusinessLayer.DefaultPermissionInfo"/></param>
        Public Sub New(ByVal CustomField As String, ByVal PermissionKey As String, ByVal Perm As StrataFrame.Security.PermissionInfo)
			_CustomFieldName = CustomField
			' Action, BlockedMessageOrKey and DenyAction are copied out of Perm at construction.
			' Setting these properties later changes only this object.
			_PermissionAction = Perm.Action
			_PermissionKey = PermissionKey
			_BlockedMessageOrKey = Perm.BlockedMessageOrKey
			_DeniedAction = Perm.DenyAction
		End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Gets or sets the message to display when as security blocks a field.
        ''' </summary>
		Public Property BlockedMessageOrKey() As String
			Get
				Return _BlockedMessageOrKey
			End Get
			Set(ByVal Value As String)
				_BlockedMessageOrKey = Value
			End Set
		End Property
		''' <summary>
		''' This initializer is always overwritten by the constructor with Perm.BlockedMessageOrKey.
		''' </summary>
		Private _BlockedMessageOrKey As String = String.Empty

        ''' <summary>
        ''' Gets or sets the character to display in place of the blocked characters.
        ''' </summary>
		Public Property BlockedReplacementChar() As Char
			Get
				Return _BlockedReplacementChar
			End Get
			Set(ByVal Value As Char)
				_BlockedReplacementChar = Value
			End Set
		End Property
		''' <summary>
		''' The replacement character is not taken from Perm. It starts from the SecurityBasics
		''' default read when the instance is created.
		''' </summary>
		Private _BlockedReplacementChar As Char = StrataFrame.Security.SecurityBasics.BlockedReplacementCharacter


        ''' <summary>
        ''' Gets or sets the BlockedReplacementRegex.
        ''' </summary>
		Public Property BlockedReplacementRegex() As String
			Get
				Return _BlockedReplacementRegex
			End Get
			Set(ByVal Value As String)
				_BlockedReplacementRegex = Value
			End Set
		End Property
		''' <summary>
		''' The replacement pattern likewise starts from the SecurityBasics default, not from Perm.
		''' </summary>
		Private _BlockedReplacementRegex As String = StrataFrame.Security.SecurityBasics.BlockedReplacementRegex

		''' <summary>
		''' Gets the custom name for the field.
        ''' </summary>
        ''' <value>A field name.</value>
        Public ReadOnly Property CustomFieldName() As String
			Get
				Return _CustomFieldName
			End Get
		End Property
		Private _CustomFieldName As String = String.Empty

		''' <summary>
		''' Gets or sets the action to take when a Security Denied event occurs.
		''' </summary>
		''' <value>This property contains the action that should be taken when a Security Denied exception occurs.</value>
		Public Property DeniedAction() As StrataFrame.Security.DeniedActions
			Get
				Return _DeniedAction
			End Get
			Set(ByVal Value As StrataFrame.Security.DeniedActions)
				_DeniedAction = Value
			End Set
		End Property
		''' <summary>
		''' This initializer is the enum's default value and is always overwritten by the
		''' constructor.
		''' </summary>
		Private _DeniedAction As StrataFrame.Security.DeniedActions = Nothing


        ''' <summary>
        ''' Gets or sets what type if permission action is being tested.
        ''' </summary>
        ''' <value>The permission action the user has.</value>
        Public Property PermissionAction() As StrataFrame.Security.PermissionAction
            Get
                Return _PermissionAction
            End Get
            Set(ByVal Value As StrataFrame.Security.PermissionAction)
                _PermissionAction = Value
            End Set
        End Property
        ''' <summary>
        ''' This starts as Perm.Action, and handlers can replace it.
        ''' </summary>
        Private _PermissionAction As StrataFrame.Security.PermissionAction

        ''' <summary>
        ''' Gets the permission key of the Permission being tested.
        ''' </summary>
        ''' <value>Permission key</value>
        Public ReadOnly Property PermissionKey() As String
            Get
                Return _PermissionKey
            End Get
        End Property
        Private _PermissionKey As String = String.Empty

#End Region ' End Properties

	End Class

    ''' <summary>
    ''' EventArgs for generic field class to test for security.
    ''' </summary>
    ''' <typeparam name="TEnum">The Enum type that represents the fields of the layer.</typeparam>
    ''' <remarks>Contains the information needed to check whether or not to permission to alter a field
    ''' contained within a data layer.</remarks>
    Public Class CheckFieldSecurityEventArgs(Of TEnum As Structure)
		Inherits CheckFieldSecurityEventArgsBase

#Region " Constructors "

		''' <summary>
		''' Initializes a new instance of the CheckFieldSecurityEventArgs class.
		''' </summary>
		''' <param name="Field">The field being tested for security, represented as an enum.</param>
		''' <param name="CustomField">The field being tested for security, represented as a string.</param>
		''' <param name="PermissionKey">Permission key of the permission.</param>
		''' <param name="Perm">Whether the permission allows create, read, or update.</param>
        Public Sub New(ByVal Field As Object, ByVal CustomField As String, ByVal PermissionKey As String, ByVal Perm As StrataFrame.Security.PermissionInfo)
			' The base constructor copies the permission data before Field is cast.
			MyBase.New(CustomField, PermissionKey, Perm)
			' A value that cannot be cast to TEnum throws here, at construction, instead of later
			' when Field is read.
			_Field = CType(Field, TEnum)
		End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Enum value for the requested field.
        ''' </summary>
        ''' <value>Enumeration value representing a business layer field.</value>
        Public ReadOnly Property Field() As TEnum
            Get
				Return _Field
			End Get
		End Property
		Private _Field As TEnum

#End Region ' End Properties

    End Class
End Namespace
