Imports System.ComponentModel

Namespace Business
    ''' <summary>
    ''' The property descriptors of a business object class by field name, in the order they were
    ''' added. A business object class returns one from its PropertyDescriptors property.
    ''' </summary>
    Public Class PropertyDescriptorDictionary

        Private _Descriptors As New Dictionary(Of String, FieldPropertyDescriptor)
        Private _Order As New List(Of FieldPropertyDescriptor)

        ''' <summary>
        ''' Adds the descriptor of a field.
        ''' </summary>
        Public Sub Add(ByVal FieldName As String, ByVal Descriptor As FieldPropertyDescriptor)
            SyncLock _Descriptors
                _Descriptors.Add(FieldName, Descriptor)
                _Order.Add(Descriptor)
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
        ''' Gets the descriptor of a field for the given business object.
        ''' </summary>
        Public Function TryGetValue(ByVal FieldName As String, ByVal BusinessObject As BusinessLayer, ByRef Descriptor As FieldPropertyDescriptor) As Boolean
            SyncLock _Descriptors
                Return _Descriptors.TryGetValue(FieldName, Descriptor)
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns the descriptors that apply to the given business object, for data binding.
        ''' </summary>
        Public Function ToCollection(ByVal BusinessObject As BusinessLayer) As PropertyDescriptorCollection
            Dim descriptors As New List(Of PropertyDescriptor)
            SyncLock _Descriptors
                For Each descriptor As FieldPropertyDescriptor In _Order
                    Dim reflectionDescriptor As ReflectionPropertyDescriptor = TryCast(descriptor, ReflectionPropertyDescriptor)
                    If reflectionDescriptor Is Nothing OrElse reflectionDescriptor.CanBind(BusinessObject) Then
                        descriptors.Add(descriptor)
                    End If
                Next
            End SyncLock
            Return New PropertyDescriptorCollection(descriptors.ToArray())
        End Function
    End Class
End Namespace
