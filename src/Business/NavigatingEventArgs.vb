Namespace Business

	''' <summary>
	'''  Provides data for the <seealso cref="BusinessLayer.Navigating"/> event of the <seealso cref="BusinessLayer"/> class.
	''' </summary>
	Public Class NavigatingEventArgs
		Inherits EventArgs

#Region " Constructors "

		''' <summary>
		''' Initializes a new instance.
        ''' </summary>
        ''' <param name="NavigationType">Navigation type.</param>
		''' <param name="CurrentRowIndex">The current row index or -1 if no rows are in the DataTable.Rows collection.</param>
		''' <param name="BusinessObject">BusinessLayer object being navigated.</param>
        ''' <param name="AbsoluteTargetIndex">Index in the DataTable.Rows collection
        '''  of the row representing the target of the navigation.
        ''' </param>
        ''' <param name="PrimaryKeyValues">Array containing the target primary key fields
        ''' for the target row.
        ''' </param>
        ''' <param name="IsCurrentDataTableRefilled">Flag indicating whether the DataTable was refilled.</param>
        Public Sub New(ByVal NavigationType As BusinessNavigationDirection, ByVal CurrentRowIndex As Integer, ByVal BusinessObject As BusinessLayer, ByVal AbsoluteTargetIndex As Integer, ByVal PrimaryKeyValues As Object(), ByVal IsCurrentDataTableRefilled As Boolean)
            Me._NavigationType = NavigationType
            ' This is -1 when the table has no rows.
            Me._CurrentRowIndex = CurrentRowIndex
            Me._BusinessObject = BusinessObject
            ' -1 means the target index could not be known before all rows were retrieved.
            Me._AbsoluteTargetIndex = AbsoluteTargetIndex
            ' The array is kept by reference, so changes made through PrimaryKeyValues alter the
            ' caller's array.
            Me._PrimaryKeyValue = PrimaryKeyValues
            Me._IsCurrentDataTableRefilled = IsCurrentDataTableRefilled
		End Sub

#End Region ' End Constructors

#Region " Properties "

        ''' <summary>
        ''' Gets the absolute row index in the DataTable.Rows collection or -1 if it cannot
        ''' be determined before retrieving all the data rows of the DataTable.
        ''' </summary>
        ''' <value>The absolute row index value.</value>
        Public ReadOnly Property AbsoluteTargetIndex() As Integer
			Get
				Return _AbsoluteTargetIndex
            End Get
        End Property
        ''' <summary>
        ''' This -1 default is always overwritten by the constructor argument.
        ''' </summary>
        Private _AbsoluteTargetIndex As Integer = -1

		''' <summary>
		''' Gets the business object reference.
        ''' </summary>
        ''' <value>A <seealso cref="BusinessLayer"/> reference.</value>
        Public ReadOnly Property BusinessObject() As BusinessLayer
			Get
				Return _BusinessObject
			End Get
        End Property
        Private _BusinessObject As BusinessLayer = Nothing


        ''' <summary>
        ''' Gets or sets whether the Navigate operation is Canceled.
        ''' </summary>
        ''' <value><c>true</c> if cancelled; <c>false</c> otherwise.</value>
        Public Property Cancel() As Boolean
			Get
				' Cancel starts False and is the only member a handler can change.
				Return _Cancel
			End Get
			Set(ByVal Value As Boolean)
				_Cancel = Value
			End Set
        End Property
        Private _Cancel As Boolean = False

		''' <summary>
		''' Gets the index (in the DataTable.Rows collection) of the current row.
		''' </summary>
		''' <value>The current row index or <c>-1</c></value>
		Public ReadOnly Property CurrentRowIndex() As Integer
			Get
				Return _CurrentRowIndex
			End Get
        End Property
		Private _CurrentRowIndex As Integer

		''' <summary>
		''' Gets whether the <seealso cref="DataTable"/> was refilled in order to perform the filling
		''' operation.
        ''' </summary>
        ''' <value><c>true</c> if the data table is refilled; <c>false</c> otherwise.</value>
        Public ReadOnly Property IsCurrentDataTableRefilled() As Boolean
            Get
                Return _IsCurrentDataTableRefilled
            End Get
        End Property
        ''' <summary>
        ''' This default is always overwritten by the constructor argument.
        ''' </summary>
        Private _IsCurrentDataTableRefilled As Boolean = False


        ''' <summary>
        ''' Gets the navigation type.
        ''' </summary>
        ''' <value>The BusinessNavigationDirection</value>
        Public ReadOnly Property NavigationType() As BusinessNavigationDirection
            Get
                Return _NavigationType
            End Get
		End Property
		Private _NavigationType As BusinessNavigationDirection

		''' <summary>
		''' Gets the target row primary key values.
		''' </summary>
		''' <value>The array of primary key field values.</value>
		Public ReadOnly Property PrimaryKeyValues() As Object()
			Get
				Return _PrimaryKeyValue
			End Get
		End Property
		Private _PrimaryKeyValue As Object() = Nothing

#End Region ' End Properties

    End Class
End Namespace
