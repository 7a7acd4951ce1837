Imports System.Collections.Generic

Namespace Business
	''' <summary>
	''' A strongly typed collection of <seealso cref="BusinessLayer"/> objects.
	''' </summary>
	Public Class BusinessObjectCollection : Inherits CollectionBase

#Region " Methods "

		''' <summary>
		'''  Adds a BusinessLayer to the collection.
		''' </summary>
		''' <param name="Item">The item to add.</param>
		''' <returns>Index in the collection where the added element is found.</returns>
		Public Function Add(ByVal Item As BusinessLayer) As Integer
			Dim ReturnValue As Integer
			' InnerList is the single lock object used by every mutator in this class.
			SyncLock Me.InnerList
				' Writing to InnerList bypasses CollectionBase's OnValidate and OnInsert hooks.
				' The OnInsert override below only runs for inserts made through List.
				ReturnValue = Me.InnerList.Add(Item)
			End SyncLock
			Return ReturnValue
		End Function

		''' <summary>
		''' Removes the item from the collection. No exception if it doesn't exist.
		''' </summary>
		''' <param name="Item">The item to remove.</param>
		Public Sub Remove(ByVal Item As BusinessLayer)
			SyncLock Me.InnerList
				' An item that is not present is ignored. Only the first occurrence is removed,
				' and Add does not prevent duplicates.
				Me.InnerList.Remove(Item)
			End SyncLock
		End Sub

		''' <summary>
		''' Removes the item at the specified index from collection.
		''' </summary>
		''' <param name="index">Index of item to remove.</param>
		Public Shadows Sub RemoveAt(ByVal index As Integer)
			' This shadows CollectionBase.RemoveAt, so a call through a CollectionBase reference
			' runs the base version instead. An index outside the list throws
			' ArgumentOutOfRangeException.
			SyncLock Me.InnerList
				Me.InnerList.RemoveAt(index)
			End SyncLock
		End Sub

		''' <summary>
		'''  Gets the index in the collection of the value passed in.
		''' </summary>
		''' <param name="Item">The item to locate.</param>
		''' <returns>
		'''  The zero-based index of the object in the collection; -1 if the value
		'''  doesn't exist in the collection.
		''' </returns>
		Public Function IndexOf(ByVal Item As BusinessLayer) As Integer
			Dim ReturnValue As Integer
			SyncLock Me.InnerList
				' Matching uses Equals, and the result is -1 when the item is absent.
				ReturnValue = Me.InnerList.IndexOf(Item)
			End SyncLock
			Return ReturnValue
		End Function

		''' <summary>
		''' Inserts the value into the collection at the specified index.
		''' </summary>
		''' <param name="index">The index of where to insert the item.</param>
		''' <param name="value">The value to insert.</param>
		Public Overloads Sub Insert(ByVal index As Integer, ByVal value As BusinessLayer)
			SyncLock Me.InnerList
				' The index may equal Count to append; anything beyond throws
				' ArgumentOutOfRangeException.
				Me.InnerList.Insert(index, value)
			End SyncLock
		End Sub

		''' <summary>
		''' Determines if the collection contains a BusinessLayer.
		''' </summary>
		''' <param name="Item">The item to check for.</param>
		''' <returns><c>True</c> if the value exists; <c>false</c> otherwise.</returns>
		Public Function Contains(ByVal Item As BusinessLayer) As Boolean
			Return (Me.InnerList.Contains(Item))
		End Function

#End Region ' End Methods

#Region " Properties "

		''' <summary>
		'''  Gets or sets the BusinessLayer at the specified index.
		''' </summary>
		''' <value>The BusinessLayer at the specified index.</value>
		Public Default Property Item(ByVal Index As Integer) As BusinessLayer
			Get
				Return DirectCast(InnerList(Index), BusinessLayer)
			End Get
			Set(ByVal Value As BusinessLayer)
				SyncLock Me.InnerList
					Me.InnerList(Index) = Value
				End SyncLock
			End Set
		End Property

#End Region ' End Properties

#Region " Other "

		''' <summary>
		''' Adds the contents of another collection to the end of the collection.
		''' </summary>
		''' <param name="Items">An array of BusinessLayer to add to the collection.</param>
		Public Sub AddRange(ByVal Items() As BusinessLayer)
			SyncLock Me.InnerList
				' Passing Nothing throws ArgumentNullException. Nothing elements inside the array
				' are added as they are.
				Me.InnerList.AddRange(Items)
			End SyncLock
		End Sub

		''' <summary>
		''' Overrides OnInsert to lock the list when an item is inserted into the collection.
		''' </summary>
		''' <param name="index">Index of the Item added.</param>
		''' <param name="value">The value to add.</param>
		Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
			SyncLock Me.InnerList
				' Monitor locks are re-entrant, so this does not deadlock when the caller already
				' holds the InnerList lock.
				MyBase.OnInsert(index, value)
			End SyncLock
		End Sub

		''' <summary>
		''' Returns a copy of the underlying list represented as an array.
		''' </summary>
		''' <returns>Array of <seealso cref="BusinessLayer"/></returns>
		Public Function ToArray() As BusinessLayer()
			Dim BusinessObjects As New List(Of BusinessLayer)()
			Dim BusinessObject As BusinessLayer
			' Elements are copied in list order, and a Nothing entry stays Nothing in the result.
			For Each BusinessObject In List
				BusinessObjects.Add(BusinessObject)
			Next
			Return BusinessObjects.ToArray()
		End Function

#End Region ' End Other

	End Class

End Namespace
