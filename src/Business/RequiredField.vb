Namespace Business
	''' <summary>
	''' Information regarding fields that are required in a database table.
	''' </summary>
	Public Class RequiredField : Implements IRequiredField

#Region " Properties "

		''' <summary>
		''' Gets or sets the name of the required field.
		''' </summary>
		Public Property FieldName() As String Implements IRequiredField.FieldName
			Get
				' This is a plain holder with no checks. FieldName may be Nothing, and FieldType
				' keeps the enum default until it is set.
				Return _FieldName
			End Get
			Set(ByVal Value As String)
				_FieldName = Value
			End Set
		End Property
		Private _FieldName As String

		''' <summary>
		''' Gets or sets the Sql type of the required field.
		''' </summary>
        Public Property FieldType() As SqlDbType Implements IRequiredField.FieldType
            Get
                Return _FieldType
            End Get
            Set(ByVal Value As SqlDbType)
                _FieldType = Value
            End Set
        End Property
        Private _FieldType As SqlDbType

#End Region ' End Properties

    End Class
End Namespace
