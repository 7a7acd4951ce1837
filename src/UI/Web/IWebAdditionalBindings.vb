Namespace UI.Web

  ''' <summary>
  ''' When implemented on a control, it forces the control to be derived
  ''' from IBindingSettings and provides a property for managing additional bindings.
  ''' </summary>
  Public Interface IWebAdditionalBindings

#Region " Collections "

    ''' <summary>
    ''' Retrieves the collection used to store dynamic Web Bindings
    ''' </summary>
    ReadOnly Property AdditionalBindings() As WebBindingCollection

#End Region

  End Interface

End Namespace
