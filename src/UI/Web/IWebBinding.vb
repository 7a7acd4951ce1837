Namespace UI.Web
    ''' <summary>
    ''' One binding of a web control: the business object field, the control property it fills
    ''' and the format used.
    ''' </summary>
    Public Interface IWebBinding
        ReadOnly Property BindingField() As String
        ReadOnly Property BindingProperty() As String
        ReadOnly Property BindingFormat() As String
    End Interface

    ''' <summary>
    ''' The additional bindings of a web control.
    ''' </summary>
    Public Class WebBindingCollection
        Inherits System.Collections.ObjectModel.Collection(Of IWebBinding)
    End Class
End Namespace
