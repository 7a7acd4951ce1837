Imports VelmeNex.StrataFrame.Data
Imports System.Collections.Generic

Namespace Business
    ''' <summary>
    '''Provides data for the <seealso cref="BusinessLayer.BusinessRulesChecked"/> event of the <seealso cref="BusinessLayer"/> class.
    ''' </summary>
    Public Class BusinessRulesCheckedEventArgs : Inherits EventArgs

#Region " Constructors "

		''' <summary>
		''' Initializes a new instance.
		''' </summary>
		''' <param name="CountCurrentRow">Count of <seealso cref="BrokenRule"/> in the current business object.</param>
		''' <param name="CountTotal">Count of <seealso cref="BrokenRule"/> existing in all business objects.</param>
		''' <param name="AllBrokenRulesArg">Collection of all business objects and their <see cref="BrokenRulesCollection"/> collection indexed by the business object itself.</param>
        ''' <param name="BusinessObject">The business object.</param>
        Public Sub New(ByVal CountCurrentRow As Integer, ByVal CountTotal As Integer, ByVal AllBrokenRulesArg As Dictionary(Of BusinessLayer, BrokenRulesCollection), ByVal BusinessObject As BusinessLayer)
			' The dictionary is kept by reference and replaces the empty one created at the field.
			' Passing Nothing makes AllBrokenRules return Nothing.
			_AllBrokenRules = AllBrokenRulesArg
			_CountOfBrokenRulesTotal = CountTotal
			' The counts are fixed at construction and are not recomputed if AllBrokenRules
			' changes later.
			_CountOfBrokenRulesCurrentRow = CountCurrentRow
            ' Example: 5 rules in total with 2 on the current row gives 3 additional. Nothing
            ' checks the inputs, so a current count above the total gives a negative value.
            _CountOfBrokenRulesAdditionalRows = CountTotal - CountCurrentRow
            _BusinessObject = BusinessObject
        End Sub

#End Region ' End Constructors

#Region " Properties "

		''' <summary>
		'''  Gets collection of all business objects and their <see cref="BrokenRulesCollection"/> collection indexed by the business object itself.
		''' </summary>
        Public ReadOnly Property AllBrokenRules() As Dictionary(Of BusinessLayer, BrokenRulesCollection)
            Get
                Return _AllBrokenRules
            End Get
        End Property
        ''' <summary>
        ''' This empty dictionary is always replaced, because the only constructor assigns the
        ''' field.
        ''' </summary>
        Private _AllBrokenRules As New Dictionary(Of BusinessLayer, BrokenRulesCollection)

        ''' <summary>
        ''' Gets the count of <seealso cref="BrokenRule"/> existing in all business objects.
        ''' </summary>
        ''' <value>Total number of broken rules in all business objects.</value>
        Public ReadOnly Property CountOfBrokenRulesTotal() As Integer
            Get
                Return _CountOfBrokenRulesTotal
            End Get
        End Property
        Private _CountOfBrokenRulesTotal As Integer

        ''' <summary>
        ''' Gets the count of <seealso cref="BrokenRule"/> existing in the current business object.
        ''' </summary>
        ''' <value>Number of broken rules in the current business only.</value>
        Public ReadOnly Property CountOfBrokenRulesCurrentRow() As Integer
            Get
                Return _CountOfBrokenRulesCurrentRow
            End Get
        End Property
        Private _CountOfBrokenRulesCurrentRow As Integer

		''' <summary>
		''' Gets the count of <seealso cref="BrokenRule"/> existing in the other business objects.
		''' </summary>
		''' <value>Number of broken rules in business objects other than the current business object.</value>
        Public ReadOnly Property CountOfBrokenRulesAdditionalRows() As Integer
            Get
                Return _CountOfBrokenRulesAdditionalRows
            End Get
        End Property
        Private _CountOfBrokenRulesAdditionalRows As Integer

        ''' <summary>
        ''' Gets or sets whether the Save operation will force the Save despite existing BrokenRules.
        ''' </summary>
        ''' <value><c>true</c> if save despite broken rules; <c>false</c> otherwise.</value>
        Public Property IgnoreRulesAndForceSave() As Boolean
            Get
                Return _IgnoreRulesAndForceSave
            End Get
            Set(ByVal Value As Boolean)
				_IgnoreRulesAndForceSave = Value
			End Set
		End Property
		''' <summary>
		''' This starts False and is the only value a handler can change on this object.
		''' </summary>
		Private _IgnoreRulesAndForceSave As Boolean = False

		''' <summary>
		'''  Gets the business object whose rules have been checked.
		''' </summary>
		''' <value>A <seealso cref="BusinessLayer"/> reference.</value>
		Public ReadOnly Property BusinessObject() As BusinessLayer
			Get
				Return _BusinessObject
			End Get
		End Property
		Private _BusinessObject As BusinessLayer = Nothing

#End Region ' End Properties

    End Class
End Namespace
