Namespace Business

  ''' <summary>
  '''   Represents a collection of <see cref="RequiredField">RequiredFields</see>.
  ''' </summary>
  Public Class RequiredFieldsCollection
    Inherits CollectionBase
    Implements IRequiredFieldsCollection

    ''' <summary>
    '''   Adds a property to the collection.
    ''' </summary>
    ''' <param name="Item"> The property to add to the collection.</param>
    Public Overloads Sub Add(ByVal Item As IRequiredField) Implements IRequiredFieldsCollection.Add
      ' Writing to InnerList skips the CollectionBase OnInsert and OnValidate hooks, so the
      ' OnInsert override below is never reached from Add, AddRange or the Item setter. Duplicates
      ' and Nothing are accepted.
      MyBase.InnerList.Add(Item)
    End Sub

    ''' <summary>
    '''   Removes a property from the collection.
    ''' </summary>
    ''' <param name="Item"> The property to remove from the collection.</param>
    Public Overloads Sub Remove(ByVal Item As RequiredField)
      ' Removes only the first match and does nothing when the item is absent.
      MyBase.InnerList.Remove(Item)
    End Sub

    ''' <summary>
    '''   Determines whether the collection contains a reference to the given property.
    ''' </summary>
    ''' <param name="Item"> The property to look for in the collection.</param>
    Public Overloads Function Contains(ByVal Item As RequiredField) As Boolean
      Return MyBase.InnerList.Contains(Item)
    End Function

    ''' <summary>
    '''   Gets the property at the specified ordinal position.
    ''' </summary>
    ''' <value>
    '''   Note that this property is read/write.
    ''' </value>
    ''' <param>
    '''   <name>Index</name>
    '''   <description>
    '''     The ordinal position of the <see cref="RequiredField"/> in
    '''     the collection for which to return the Description.
    '''   </description>
    ''' </param>
    Public Default Property Item(ByVal Index As Integer) As RequiredField
      Get
        ' Only RequiredField instances can be read back here; any other IRequiredField stored
        ' through Add makes this cast throw. An index outside 0 to Count - 1 throws
        ' ArgumentOutOfRangeException.
        Return DirectCast(MyBase.InnerList.Item(Index), RequiredField)
      End Get
      Set(ByVal Value As RequiredField)
        MyBase.InnerList.Item(Index) = Value
      End Set
    End Property

    ''' <summary>
    '''   Adds an array of new properties to the collection.
    ''' </summary>
    ''' <param name="Items">
    '''   The array of properties to add to the collection.
    ''' </param>
    Public Overloads Sub AddRange(ByVal Items() As RequiredField)
      MyBase.InnerList.AddRange(Items)
    End Sub

    ''' <summary>
    '''   Returns an array that contains references to all of the
    '''   properties in the collection.
    ''' </summary>
    Public Overloads Function GetValues() As RequiredField()
      ' VB array bounds are upper bounds, so 3 items give pc(2) with slots 0 to 2, and an empty
      ' collection gives a zero-length array.
      Dim pc(MyBase.InnerList.Count - 1) As RequiredField
      MyBase.InnerList.CopyTo(0, pc, 0, MyBase.InnerList.Count)
      Return pc
    End Function

    ''' <summary>
    '''   Inserts an item into the collection at the specified ordinal
    '''   position.
    ''' </summary>
    ''' <param>
    '''   <name>index</name>
    '''   <description>
    '''     The ordinal position at which to insert the new property.
    '''   </description>
    ''' </param>
    ''' <param>
    '''   <name>value</name>
    '''   <description>
    '''     The property to insert into to the collection.
    '''   </description>
    ''' </param>
    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
      MyBase.OnInsert(index, value)
    End Sub

    ''' <summary>
    '''   Converts the collection to an array of properties.
    ''' </summary>
    Public Function ToArray() As IRequiredField() Implements IRequiredFieldsCollection.ToArray
      Dim arrReturn As New List(Of RequiredField)
      Dim Item As RequiredField
      ' Each element is cast to RequiredField, and the result is a new array that does not follow
      ' later changes.
      For Each Item In List
        arrReturn.Add(Item)
      Next

      Return arrReturn.ToArray
    End Function

    ''' <summary>
    '''   Remove all properties for this collection.
    ''' </summary>
    Public Overloads Sub Clear() Implements IRequiredFieldsCollection.Clear
      MyBase.InnerList.Clear()
    End Sub

  End Class

End Namespace
