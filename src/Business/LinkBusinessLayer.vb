Namespace Business

	''' <summary>
	''' Class used to group three BusinessLayer representing a N..N Relationship.
	''' </summary>
	''' <typeparam name="TTable1">First Business Layer class.</typeparam>
	''' <typeparam name="TTable2">Second Business Layer class.</typeparam>
	''' <typeparam name="TTableLink">Link Business Layer between the two Business Layer.</typeparam>
	Public Class LinkBusinessLayer(Of TTable1 As {New, BusinessLayer}, TTable2 As {New, BusinessLayer}, TTableLink As {New, BusinessLayer})

#Region " Constructors "

		''' <summary>
		''' Create a new instance.
		''' </summary>
		Public Sub New()
			' Each instance creates three new, separate business objects with their parameterless
			' constructors. Nothing here links or fills them.
			_Table1 = New TTable1()
			_Table2 = New TTable2()
			_TableLink = New TTableLink()
		End Sub

#End Region ' End Constructors

#Region " Properties "

		''' <summary>
		''' Gets the first Business.
		''' </summary>
		Public ReadOnly Property Table1() As TTable1
			Get
				Return _Table1
			End Get
		End Property
		Private _Table1 As TTable1

		''' <summary>
		''' Gets the second Business.
		''' </summary>
		Public ReadOnly Property Table2() As TTable2
			Get
				Return _Table2
			End Get
		End Property
		Private _Table2 As TTable2

		''' <summary>
		''' Gets the Link Business.
		''' </summary>
		Public ReadOnly Property TableLink() As TTableLink
			Get
				Return _TableLink
			End Get
		End Property
		Private _TableLink As TTableLink

#End Region ' End Properties

	End Class

End Namespace
