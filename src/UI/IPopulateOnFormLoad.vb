Namespace UI
  ''' <summary>
  ''' Specifies that a control can populate itself when a form is loaded.
  ''' </summary>
  Public Interface IPopulateOnFormLoad
    Inherits IInitOnFormLoad

    ''' <summary>
    ''' Determines if and how a list control will be populated
    ''' when the IBusObjectMgr.LoadUI method is being called.
    ''' </summary>
    Property PopulateOnLoad() As Base.PopulateOnLoadOptions

  End Interface

End Namespace
