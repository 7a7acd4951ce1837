Namespace UI.Windows.Forms
    ''' <summary>
    ''' A container that business objects register with when their ParentContainer is set: it
    ''' keeps them and initializes them when it loads.
    ''' </summary>
    Public Interface IContainerControl
        Sub AddBusinessObject(ByVal BusinessObject As Business.BusinessLayerBase)
        Sub AddObjectToInitOnLoad(ByVal ObjectToInit As IInitOnFormLoad)
    End Interface
End Namespace
