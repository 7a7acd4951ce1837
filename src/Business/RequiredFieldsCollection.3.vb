Option Explicit On
Option Strict On

Imports System.Collections.Generic

Namespace Business

	Public Class RequiredFieldsCollection
		Inherits System.Collections.CollectionBase
		Implements IRequiredFieldsCollection

		Public Sub Add(ByVal Item As IRequiredField) Implements IRequiredFieldsCollection.Add
			InnerList.Add(Item)
		End Sub

		Public Sub Remove(ByVal Item As RequiredField)
			InnerList.Remove(Item)
		End Sub

		Public Function Contains(ByVal Item As RequiredField) As Boolean
			Return InnerList.Contains(Item)
		End Function

		Default Public Property Item(ByVal Index As Integer) As RequiredField
			Get
				Return CType(InnerList(Index), RequiredField)
			End Get
			Set(ByVal Value As RequiredField)
				InnerList(Index) = Value
			End Set
		End Property

		Public Sub AddRange(ByVal Items() As RequiredField)
			InnerList.AddRange(Items)
		End Sub

		Public Function GetValues() As RequiredField()
			' With no items the upper bound is -1, so an empty array comes back rather than
			' Nothing; with 3 items the bounds are 0 to 2.
			Dim ReturnArray(InnerList.Count - 1) As RequiredField
			InnerList.CopyTo(0, ReturnArray, 0, InnerList.Count)
			Return ReturnArray
		End Function

		Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
			MyBase.OnInsert(index, value)
		End Sub

		''' <summary>
		''' Builds a new array, so changing it leaves the collection unchanged. Every stored item
		''' must be a RequiredField or the loop's cast fails.
		''' </summary>
		Public Function ToArray() As IRequiredField() Implements IRequiredFieldsCollection.ToArray
			Dim tmpList As New List(Of RequiredField)
			Dim itm As RequiredField
			For Each itm In List
				tmpList.Add(itm)
			Next
			Return tmpList.ToArray
		End Function

		Public Sub Clear()
			InnerList.Clear()
		End Sub


	End Class
End Namespace
