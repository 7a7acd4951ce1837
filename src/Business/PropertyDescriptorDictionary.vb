Imports System.ComponentModel

Namespace Business
    ''' <summary>
    ''' The property descriptors of business objects by field name, in the order they were added. A
    ''' business object class returns one from its PropertyDescriptors property. A name may hold
    ''' descriptors of several classes' properties; a business object gets the one that applies to
    ''' it (a ReflectionPropertyDescriptor applies only to the class that declares the property).
    ''' </summary>
    Public Class PropertyDescriptorDictionary

        Private _Descriptors As New Dictionary(Of String, List(Of FieldPropertyDescriptor))
        Private _Names As New List(Of String)

        ''' <summary>
        ''' Adds a descriptor for a field.
        ''' </summary>
        Public Sub Add(ByVal FieldName As String, ByVal Descriptor As FieldPropertyDescriptor)
            SyncLock _Descriptors
                If Not _Descriptors.ContainsKey(FieldName) Then
                    _Descriptors.Add(FieldName, New List(Of FieldPropertyDescriptor))
                    _Names.Add(FieldName)
                End If
                _Descriptors(FieldName).Add(Descriptor)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Adds descriptors under their own names; Nothing adds none.
        ''' </summary>
        Public Sub AddRange(ByVal Descriptors As FieldPropertyDescriptor())
            If Descriptors IsNot Nothing Then
                For Each descriptor As FieldPropertyDescriptor In Descriptors
                    Add(descriptor.Name, descriptor)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gets the descriptor of a field that applies to the business object.
        ''' </summary>
        Public Function TryGetValue(ByVal FieldName As String, ByVal BusinessObject As BusinessLayer, ByRef Descriptor As FieldPropertyDescriptor) As Boolean
            Dim candidates As List(Of FieldPropertyDescriptor) = Nothing
            Descriptor = Nothing
            SyncLock _Descriptors
                If _Descriptors.TryGetValue(FieldName, candidates) Then
                    Descriptor = candidates.Find(Function(candidate) AppliesTo(candidate, BusinessObject))
                End If
            End SyncLock
            Return Descriptor IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns, for data binding, the descriptor of each field that applies to the business
        ''' object.
        ''' </summary>
        Public Function ToCollection(ByVal BusinessObject As BusinessLayer) As PropertyDescriptorCollection
            Dim descriptors As New List(Of PropertyDescriptor)
            Dim descriptor As FieldPropertyDescriptor = Nothing
            SyncLock _Descriptors
                For Each fieldName As String In _Names
                    If TryGetValue(fieldName, BusinessObject, descriptor) Then
                        descriptors.Add(descriptor)
                    End If
                Next
            End SyncLock
            Return New PropertyDescriptorCollection(descriptors.ToArray())
        End Function

        Private Shared Function AppliesTo(ByVal Descriptor As FieldPropertyDescriptor, ByVal BusinessObject As BusinessLayer) As Boolean
            Dim reflectionDescriptor As ReflectionPropertyDescriptor = TryCast(Descriptor, ReflectionPropertyDescriptor)
            Return reflectionDescriptor Is Nothing OrElse reflectionDescriptor.CanBind(BusinessObject)
        End Function
    End Class
End Namespace
