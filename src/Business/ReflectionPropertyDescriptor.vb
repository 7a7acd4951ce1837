Imports System.Reflection

Namespace Business
    ''' <summary>
    ''' The descriptor of a public property of a business object class, read and written through
    ''' reflection.
    ''' </summary>
    Public Class ReflectionPropertyDescriptor
        Inherits FieldPropertyDescriptor

        Private _PropertyInfo As PropertyInfo

        ''' <summary>
        ''' Creates a descriptor for the property.
        ''' </summary>
        Public Sub New(ByVal Info As PropertyInfo)
            MyBase.New(Info.Name, Info.PropertyType)
            _PropertyInfo = Info
        End Sub

        ''' <summary>
        ''' Returns whether the property belongs to the business object's class.
        ''' </summary>
        Public Function CanBind(ByVal BusinessObject As BusinessLayer) As Boolean
            Return _PropertyInfo.DeclaringType.IsInstanceOfType(BusinessObject)
        End Function

        Public Overrides ReadOnly Property ComponentType() As Type
            Get
                Return _PropertyInfo.DeclaringType
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return _PropertyInfo.GetValue(component, Nothing)
        End Function

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            If Not Object.Equals(Me.GetValue(component), value) Then _PropertyInfo.SetValue(component, value, Nothing)
        End Sub
    End Class
End Namespace
