Imports System.Collections.Generic

Namespace Business
	''' <summary>
	'''   Represents a collection of key-pair value where the Key is the value assigned
	'''   before saving a data record (Pre value) and the Value is the value assigned after
	'''   saving the data record (Post value).
    ''' </summary>
    ''' <remarks>The StrataFrame data layer uses a <seealso cref="PrePostPkValuesDictionary"/>
    ''' to persist information about the Primary Key values assigned to each data record
    ''' before and after saving. This information is used when performing maintenance to the relationships
    ''' of these data records with child records in the database.
    ''' </remarks>
    Public Class PrePostPkValuesDictionary

#Region " Methods "

		''' <summary>
		''' Returns the Pre Pk value before SaveUndo given the Post Pk value after SaveUndo.
		''' </summary>
		''' <param name="PostValue">Pk Value.</param>
		''' <returns>Pk Value.</returns>
		Public Function GetPreValue(ByVal PostValue As Object) As Object
			' Matching uses Equals, so a boxed Integer 5 does not match a boxed Long 5. A missing
			' value gives index -1, and the lookup below throws ArgumentOutOfRangeException; check
			' ContainsPostPkValue first.
			Dim Index As Integer = _PostPkValues.IndexOf(PostValue)
			' If the same post value was added twice, the first entry wins.
			Return _PrePkValues(Index)
		End Function

		''' <summary>
		''' Returns the Post Pk value after SaveUndo given the Pre Pk value before SaveUndo.
		''' </summary>
		''' <param name="PreValue">Pk Value.</param>
		''' <returns>Pk Value.</returns>
		Public Function GetPostValue(ByVal PreValue As Object) As Object
			' The same rules apply: a missing PreValue throws, and the first match wins.
			Dim Index As Integer = _PrePkValues.IndexOf(PreValue)
			Return _PostPkValues(Index)
		End Function

		''' <summary>
		''' Determines whether the specific value before SaveUndo is already listed in the dictionary or not.
		''' </summary>
		''' <param name="PreValue">Pk Value.</param>
		''' <returns>Boolean.</returns>
		Public Function ContainsPrePkValue(ByVal PreValue As Object) As Boolean
			Return _PrePkValues.Contains(PreValue)
		End Function

		''' <summary>
		''' Determines whether the specific value after SaveUndo is already listed in the dictionary or not.
		''' </summary>
		''' <param name="PostValue">Pk Value.</param>
		''' <returns>Boolean.</returns>
		Public Function ContainsPostPkValue(ByVal PostValue As Object) As Boolean
			Return _PostPkValues.Contains(PostValue)
		End Function

		''' <summary>
		''' Adds a new entry to the Pre/Post records collection.
		''' </summary>
		''' <param name="PostValue">PK field value after SaveUndo.</param>
		''' <param name="PreValue">PK field value before SaveUndo.</param>
		Public Sub Add(ByVal PostValue As Object, ByVal PreValue As Object)
			' The two lists are kept parallel, so index i in each belongs to the same record.
			' Example: Add(42, 7) makes GetPostValue(7) return 42 and GetPreValue(42) return 7.
			_PostPkValues.Add(PostValue)
			' Duplicates are not checked, so repeated values make later entries unreachable by
			' value.
			_PrePkValues.Add(PreValue)
		End Sub

		''' <summary>
		''' Clears the Pre/Post records collection.
		''' </summary>
		Public Sub Clear()
			' Both lists are cleared together so their indexes stay aligned.
			_PrePkValues.Clear()
			_PostPkValues.Clear()
		End Sub

#End Region ' End Methods

#Region " Properties "

        ''' <summary>
        ''' Gets, for the specified index in the collection, the pre Pk value.
        ''' </summary>
        ''' <param name="Index">Index of the record in the collection.</param>
        ''' <value>The PK field value as an object.</value>
        Public ReadOnly Property PreValue(ByVal Index As Integer) As Object
            Get
                Return _PrePkValues.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Gets, for the specified index in the collection, the post Pk value.
        ''' </summary>
        ''' <param name="Index">Index of the record in the collection.</param>
        ''' <value>The PK field value as an object.</value>
        Default Public ReadOnly Property PostValue(ByVal Index As Integer) As Object
            Get
                ' This is the default property, so indexing the dictionary with i returns the post
                ' value.
                Return _PostPkValues.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Gets the count of items in the collection.
        ''' </summary>
        ''' <value>The number of items in the collection.</value>
        Public ReadOnly Property Count() As Integer
            Get
                ' The pre list count always equals the post list count, because Add and Clear
                ' change both lists together.
                Return _PrePkValues.Count
            End Get
        End Property

        ' PostPk values.
        Private _PostPkValues As New List(Of Object)()

        ' PrePk values.
        Private _PrePkValues As New List(Of Object)()

#End Region ' End Properties

    End Class

End Namespace
