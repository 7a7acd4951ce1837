Imports System.ComponentModel

Namespace Business

    ''' <summary>
    ''' This class allows a simple way to create PropertyDescriptor
    ''' for Field Property generated in the designer (designer.vb).
    ''' </summary>
    Public MustInherit Class FieldPropertyDescriptor

        Inherits PropertyDescriptor

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="fieldName">Name of the field.</param>
        ''' <param name="propertyType">Type of the property.</param>
        Public Sub New(ByVal fieldName As String, ByVal propertyType As Type)
            ' No attributes are passed to the base. Derived classes must still supply
            ' ComponentType, GetValue and SetValue, which PropertyDescriptor leaves abstract.
            MyBase.New(fieldName, Nothing)
            _PropertyType = propertyType
        End Sub

        ''' <summary>
        ''' Adds an event handler for the ValueChanged event by calling the relevant 
        ''' Add(FieldItem)PropertyChanged method in the BusinessLayer object.
        ''' </summary>
        ''' <param name="component">BusinessLevel object instance.</param>
        ''' <param name="handler">The delegate to add as an event handler.</param>
        Public Overrides Sub AddValueChanged(ByVal component As Object, ByVal handler As EventHandler)
            ' The component must be a BusinessLayer, or DirectCast throws InvalidCastException.
            ' Handlers are registered under Name, so Name has to match the field name the business
            ' object uses.
            DirectCast(component, BusinessLayer).AddPropertyChangedHandler(Name, handler)
        End Sub

        ''' <summary>
        ''' Always returns false, since Field Properties cannot be reset.
        ''' </summary>
        ''' <param name="component">A BusinessLayer object instance.</param>
        ''' <returns>False.</returns>
        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            ' Returning False keeps property grids from offering a reset, which matches the empty
            ' ResetValue below.
            Return False
        End Function

        ''' <summary>
        ''' Do nothing because Field properties cannot be reset.
        ''' </summary>
        ''' <param name="component">The BusinessLayer object instance of which the value is reset.</param>
        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        ''' <summary>
        ''' Removes a ValueChanged event handler by calling the relevant 
        ''' Remove(FieldItem)PropertyChanged method in the BusinessLayer object.
        ''' </summary>
        ''' <param name="component">A BusinessLayer object instance.</param>
        ''' <param name="handler">The delegate to remove as an event handler.</param>
        Public Overrides Sub RemoveValueChanged(ByVal component As Object, ByVal handler As EventHandler)
            ' Same cast and Name rule as AddValueChanged. Removal only matches a handler added
            ' under the same field name.
            DirectCast(component, BusinessLayer).RemovePropertyChangedHandler(Name, handler)
        End Sub

        ''' <summary>
        ''' Always returns false, since Field Properties cannot be serialized.
        ''' </summary>
        ''' <param name="component">The BusinessLayer object instance.</param>
        ''' <returns>Always returns false.</returns>
        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            ' False tells designers not to persist this value in generated code.
            Return False
        End Function

        ''' <summary>
        ''' Returns false as the Field Property can be written.
        ''' </summary>
        Public Overrides ReadOnly Property IsReadOnly() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns the property type.
        ''' </summary>
        Public Overrides ReadOnly Property PropertyType() As Type
            Get
                Return _PropertyType
            End Get
        End Property
        Private _PropertyType As Type

        ''' <summary>
        ''' Always return True since ValueChanged events are supported for all Field Properties.
        ''' </summary>
        Public Overrides ReadOnly Property SupportsChangeEvents() As Boolean
            Get
                ' True makes data binding subscribe through AddValueChanged instead of treating
                ' the property as silent.
                Return True
            End Get
        End Property

    End Class

    ''' <summary>
    ''' This generics class allows a simple way to create PropertyDescriptor
    ''' for Field Property generated in the designer (designer.vb).
    ''' </summary>
    ''' <typeparam name="T">Enum representing the field properties.</typeparam>
    Public MustInherit Class FieldPropertyDescriptor(Of T As Structure)

        Inherits FieldPropertyDescriptor

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="field">The field description.</param>
        ''' <param name="fieldType">Type of the field.</param>
        Public Sub New(ByVal field As T, ByVal fieldType As Type)
            ' The name comes from ToString on the field. For an enum member called Name the
            ' descriptor name is "Name". T only has to be a Structure, so non-enum value types are
            ' also accepted.
            MyBase.New(field.ToString(), fieldType)
            _Field = field
        End Sub

        ''' <summary>
        ''' Gets the Enum value represented by this Property Descriptor.
        ''' </summary>
        Protected ReadOnly Property Field() As T
            Get
                Return _Field
            End Get
        End Property
        Private _Field As T

    End Class

End Namespace
