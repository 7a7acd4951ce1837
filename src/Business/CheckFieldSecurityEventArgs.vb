' Carries the state of one field security check: which field is checked, how it should be
' displayed, and the message or message key shown when access is blocked. Field identity is set
' after construction through assembly-only setters, while handlers may change the display option
' and messages.
Namespace Business

	Public Class CheckFieldSecurityEventArgs
		Inherits System.EventArgs

		Private _FieldDisplayOption As FieldDisplayOptions
		Private _Field As System.Enum
		Private _CustomFieldName As String
		Private _BlockedMessage As String
		Private _BlockedMessageKey As String

		''' <summary>
		''' Defaults to Hidden with empty strings; Field stays Nothing until SetField runs.
		''' </summary>
		Public Sub New()
			_FieldDisplayOption = FieldDisplayOptions.Hidden
			_CustomFieldName = ""
			_BlockedMessage = ""
			_BlockedMessageKey = ""
		End Sub

		Public Property FieldDisplayOption() As FieldDisplayOptions
			Get
				Return _FieldDisplayOption
			End Get
			Set(ByVal Value As FieldDisplayOptions)
				_FieldDisplayOption = Value
			End Set
		End Property

		''' <summary>
		''' Protected, so only derived classes can read it.
		''' </summary>
		Protected ReadOnly Property Field() As System.Enum
			Get
				Return _Field
			End Get
		End Property

		Public Property BlockedMessage() As String
			Get
				Return _BlockedMessage
			End Get
			Set(ByVal Value As String)
				_BlockedMessage = Value
			End Set
		End Property

		Public Property BlockedMessageKey() As String
			Get
				Return _BlockedMessageKey
			End Get
			Set(ByVal Value As String)
				_BlockedMessageKey = Value
			End Set
		End Property

		Public ReadOnly Property CustomFieldName() As String
			Get
				Return _CustomFieldName
			End Get
		End Property

		Friend Sub SetField(ByVal FieldToCheck As System.Enum)
			_Field = FieldToCheck
		End Sub

		Friend Sub SetCustomFieldName(ByVal FieldName As String)
			_CustomFieldName = FieldName
		End Sub

	End Class

End Namespace
