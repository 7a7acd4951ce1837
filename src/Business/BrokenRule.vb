Namespace Business
	''' <summary>
	''' Represents a rule that has been broken along with the description of the broken rule.
	''' </summary>
	<Serializable()> _
    Public Class BrokenRule

#Region " Properties "

		''' <summary>
		''' Gets the description of the broken rule.
		''' </summary>
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Friend Set(ByVal Value As String)
                ' The setter is Friend, so only code in this assembly can change the text.
                ' BrokenRulesCollection.Add uses it to append a merged description.
                _Description = Value
            End Set
        End Property
        Private _Description As String = ""

		''' <summary>
		''' Gets the field name affected by the rule.
		''' </summary>
		''' <value>The name of the field.</value>
		Public ReadOnly Property FieldName() As String = ""


		''' <summary>
		''' Gets the key to use in the Localization Service Provider. Leave empty to use
		''' the Description property and not use localization defined in that service.
		''' </summary>
		''' <value>Key in the Localization service</value>
		Public ReadOnly Property LocalizationKey() As String = ""

		''' <summary>
		''' Gets the row index (in the DataTable.Rows collection) of the Row affected. 
		''' </summary>
		Public ReadOnly Property RowIndex() As Integer

		''' <summary>
		''' Gets the key for this BrokenRule object.
		''' </summary>
		Public ReadOnly Property CollectionKey() As String
			Get
				' The key is rebuilt from RowIndex and FieldName on every read, so two rules for
				' the same row and field always share a key. BrokenRulesCollection.Add uses that
				' shared key to merge them.
				Return BrokenRule.GenerateKey(_RowIndex, _FieldName)
			End Get
		End Property

		''' <summary>
		''' Generates the unique key value.
		''' </summary>
		''' <param name="RowIndex">Row index</param>
		''' <param name="FieldName">Field name</param>
		''' <returns>Unique, reproducible key.</returns>
		Friend Shared Function GenerateKey(ByVal RowIndex As Integer, ByVal FieldName As String) As String
			' Example: row 3 with field "Name" gives "3_Name", and row -1 gives "-1_Name". The
			' text of an integer never contains an underscore, so the first underscore always
			' splits row from field and different pairs give different keys.
			Return RowIndex.ToString() & "_" & FieldName
		End Function

#End Region ' End Properties

#Region " Constructors "

		''' <summary>
		''' Initializes a new instance of the <see cref="BrokenRule"/>.
		''' </summary>
		''' <param name="FieldNameArg">Name of the field.</param>
		''' <param name="DescriptionArg">Description of the broken rule.</param>
		''' <param name="RowIndex">Row index of the DataTable.Rows collection or -1 for the current row pointer Index.</param>
		Public Sub New(ByVal FieldNameArg As String, ByVal DescriptionArg As String, ByVal RowIndex As Integer)
			' A RowIndex of -1 is stored as given and not resolved to a real row here. Such rules
			' are keyed and counted under -1.
			_FieldName = FieldNameArg
			_Description = DescriptionArg
			_RowIndex = RowIndex
		End Sub

		''' <summary>
		''' Initializes a new instance of the <see cref="BrokenRule"/>.
		''' </summary>
		''' <param name="FieldNameArg">Name of the field.</param>
		''' <param name="DescriptionArg">Description of the broken rule.</param>
		''' <param name="LocalizationKeyArg">Key into the localization service.</param>
		''' <param name="RowIndex">Row index of the DataTable.Rows collection or -1 for the current row pointer Index.</param>
		Public Sub New(ByVal FieldNameArg As String, ByVal DescriptionArg As String, ByVal LocalizationKeyArg As String, ByVal RowIndex As Integer)
			' This overload is the only way to set LocalizationKey; the other constructor leaves
			' it "".
			_FieldName = FieldNameArg
			_Description = DescriptionArg
			_LocalizationKey = LocalizationKeyArg
			_RowIndex = RowIndex
		End Sub

#End Region ' End Constructors

	End Class

End Namespace
