Imports System.Collections.Generic

Namespace Business

    ''' <summary>
    ''' Represents the collection of BrokenRule.
    ''' Please note that multiple BrokenRule with the same CollectionKey will
    ''' be joined into a single element. In other words, there will never be more than one
    ''' <seealso cref="BrokenRule"/> object with the same CollectionKey value.
    ''' </summary>
    <Serializable()> _
    Public Class BrokenRulesCollection
        Inherits DictionaryBase

#Region "Methods"

        ''' <summary>
        ''' Adds an instance of BrokenRule to the collection.
        ''' </summary>
        ''' <remarks>Please note that multiple BrokenRule with the same CollectionKey will
        ''' be joined into a single element. In other words, there will never be more than one <see cref="BrokenRule"/>
        ''' with the same CollectionKey value.</remarks>
        ''' <param name="Item">The item.</param>
        Public Sub Add(ByVal Item As BrokenRule)
			' A second rule with the same row and field is not stored. Only its Description is
			' appended, so its LocalizationKey is dropped.
			If Contains(Item.CollectionKey) Then
				Dim BrokenRuleFromCollection As BrokenRule = DirectCast(Dictionary(Item.CollectionKey), BrokenRule)
                ' Example: adding "Required" and then "Too long" for row 0, field Name leaves one
                ' rule whose text is "Required", a new line, then "Too long". The stored instance
                ' is changed in place.
                BrokenRuleFromCollection.Description += (vbCrLf + Item.Description)
			Else
                Dictionary.Add(Item.CollectionKey, Item)
			End If
        End Sub

        ''' <summary>
        ''' Removes an instance of BrokenRule from the collection.
        ''' </summary>
        ''' <param name="Key">The key.</param>
		Public Sub Remove(ByVal Key As String)
            ' A key that is not in the collection is ignored rather than raising an error.
            Dictionary.Remove(Key)
        End Sub

        ''' <summary>
        ''' Determines whether the collection contains the item represented by the specified key.
        ''' </summary>
        ''' <param name="Key">The key.</param>
        ''' <returns>
        ''' <c>true</c> if the collection contains the specified key; otherwise, <c>false</c>.
        ''' </returns>
		Public Function Contains(ByVal Key As String) As Boolean
            Return Dictionary.Contains(Key)
        End Function


        ''' <summary>
        ''' Determines whether the collection contains the item at the specified row and field name.
        ''' </summary>
        ''' <param name="RowIndex">Row index of the DataTable.Rows collection.
        '''   <seealso cref="BrokenRule.GenerateKey"/>
        ''' </param>
        ''' <param name="FieldName">Field name.
        '''   <seealso cref="BrokenRule.GenerateKey"/>
        ''' </param>
        ''' <returns>
        ''' <c>true</c> if the collection contains the specified key; otherwise, <c>false</c>.
        ''' </returns>
		Public Function Contains(ByVal RowIndex As Integer, ByVal FieldName As String) As Boolean
            Return Contains(BrokenRule.GenerateKey(RowIndex, FieldName))
        End Function

#End Region ' End Methods

#Region " Properties "

        ''' <summary>
        ''' Indexer for the <see cref="BrokenRulesCollection"/>. Represents BrokenRules indexed by key.
        ''' </summary>
        Public Default Property Item(ByVal Key As String) As BrokenRule
            Get
                ' A missing key returns Nothing instead of throwing.
                Return DirectCast(Dictionary(Key), BrokenRule)
            End Get
            Set(ByVal Value As BrokenRule)
                ' Unlike Add, this replaces whatever is stored under Key and merges no
                ' descriptions.
                Dictionary(Key) = Value
            End Set
        End Property

        ''' <summary>
        ''' Indexer for the <see cref="BrokenRulesCollection"/>. Represents BrokenRules indexed by Row Index (from DataTable.Rows collection) and field name.
        ''' </summary>
		Public Default Property Item(ByVal RowIndex As Integer, ByVal FieldName As String) As BrokenRule
            Get
				Return Item(BrokenRule.GenerateKey(RowIndex, FieldName))
            End Get
            Set(ByVal Value As BrokenRule)
				Item(BrokenRule.GenerateKey(RowIndex, FieldName)) = Value
            End Set
		End Property

		''' <summary>
		''' Returns a copy of the underlying list represented as an array.
		''' </summary>
		''' <returns>Array of <see cref="BrokenRule"/></returns>
		Public Function ToArray() As BrokenRule()
			Dim BrokenRules As New List(Of BrokenRule)()
			Dim BrokenRule As BrokenRule
			' Items come out in hash table order, not in insertion or row order.
			For Each BrokenRule In Dictionary.Values
				BrokenRules.Add(BrokenRule)
			Next
			Return BrokenRules.ToArray()
        End Function

        ''' <summary>
        ''' Returns the count of broken rules for a specific row.
        ''' </summary>
        ''' <param name="RowIndex">Row index (in the DataTable.Rows collection).</param>
        ''' <returns>Number of broken rules for the row.</returns>
        Public Function CountByRowIndex(ByVal RowIndex As Integer) As Integer
            ' This counts entries, not messages. Several rules merged into one field count once,
            ' and a row with none gives 0.
            Dim Result As Integer = 0
            Dim BrokenRule As BrokenRule
            For Each BrokenRule In Dictionary.Values
                If BrokenRule.RowIndex = RowIndex Then
                    Result += 1
                End If
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Returns an array of broken rules for a specific row.
        ''' </summary>
        ''' <param name="RowIndex">Row index (in the DataTable.Rows collection).</param>
        ''' <returns>Array of <see cref="BrokenRule"/></returns>
        Public Function ItemsByRowIndex(ByVal RowIndex As Integer) As BrokenRule()
            Dim BrokenRules As New List(Of BrokenRule)()
            Dim BrokenRule As BrokenRule
            For Each BrokenRule In Dictionary.Values
                If BrokenRule.RowIndex = RowIndex Then
                    BrokenRules.Add(BrokenRule)
                End If
            Next
            Return BrokenRules.ToArray()
        End Function

        ''' <summary>
        ''' Clears all broken rules for a specific row.
        ''' </summary>
        ''' <param name="RowIndex">Row index (in the DataTable.Rows collection).</param>
        Public Overloads Sub Clear(ByVal RowIndex As Integer)
            ' Matches are gathered first because removing entries while enumerating
            ' Dictionary.Values would invalidate the enumerator.
            Dim BrokenRules As New List(Of BrokenRule)()
            Dim BrokenRule As BrokenRule
            For Each BrokenRule In Dictionary.Values
                If BrokenRule.RowIndex = RowIndex Then
                    BrokenRules.Add(BrokenRule)
                End If
            Next
            For Each BrokenRule In BrokenRules
				' Each rule is removed by its own CollectionKey.
				Me.Dictionary.Remove(BrokenRule.CollectionKey)
            Next
        End Sub

#End Region ' End Properties

	End Class

End Namespace
