Namespace Business
	''' <summary>
	'''  Provides data for the <seealso cref="BusinessLayer.Navigated"/> event of the <seealso cref="BusinessLayer"/> class.
	''' </summary>
	Public Class NavigatedEventArgs : Inherits EventArgs

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		''' <param name="NavigatedPositionArg">Enumeration indicating the type navigation event.</param>
		''' <param name="CurrentRowIndexArg">Index of the current row in the DataTable.Rows collection.</param>
        ''' <param name="IsCurrentDataTableRefilled">True if the data table was refilled in order to perform this navigation;False otherwise.</param>
        Public Sub New(ByVal NavigatedPositionArg As BusinessNavigatedPosition, ByVal CurrentRowIndexArg As Integer, ByVal IsCurrentDataTableRefilled As Boolean)
			' Every value is fixed at construction. Unlike NavigatingEventArgs, there is no
			' Cancel, so handlers can only observe.
			Me._CurrentRowIndex = CurrentRowIndexArg
            Me._IsCurrentDataTableRefilled = IsCurrentDataTableRefilled
            ' The position kind and the row index are stored independently; nothing here checks
            ' that they agree.
            Me._NavigatedPosition = NavigatedPositionArg
		End Sub

		''' <summary>
		''' Gets the current row index.
		''' </summary>
		''' <value>The index of the current row in the DataTable.Rows collection.</value>
		Public ReadOnly Property CurrentRowIndex() As Integer
			Get
				Return _CurrentRowIndex
			End Get
		End Property
		Private _CurrentRowIndex As Integer

		''' <summary>
		''' Gets whether the <seealso cref="DataTable"/> was refilled in order to perform the navigation.
        ''' </summary>
        ''' <value><c>true</c> if the data table was refilled due to the navigation; otherwise, <c>false</c>.</value>
        Public ReadOnly Property IsCurrentDataTableRefilled() As Boolean
            Get
                Return _IsCurrentDataTableRefilled
            End Get
        End Property
        Private _IsCurrentDataTableRefilled As Boolean

		''' <summary>
		''' Gets the navigation type.
        ''' </summary>
        ''' <value>The BusinessNavigatedPosition type.</value>
        Public ReadOnly Property NavigatedPosition() As BusinessNavigatedPosition
			Get
				Return _NavigatedPosition
			End Get
        End Property
        Private _NavigatedPosition As BusinessNavigatedPosition
	End Class
End Namespace
