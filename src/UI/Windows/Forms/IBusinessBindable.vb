Namespace UI.Windows.Forms
    ''' <summary>
    ''' A Windows Forms control bound to a field of a business object. Setting BusinessObject must
    ''' call the new business object's AddToListOfBoundControls before storing it.
    ''' </summary>
    Public Interface IBusinessBindable
        Property BindingField() As String
        Property BindingProperty() As String
        Property BindingFormat() As String
        Property BindingEditable() As Boolean
        Property BusinessObject() As Business.BusinessLayerBase
        Property IgnoreManageUIReadOnlyState() As Boolean
        Property DataSourceUpdateMode() As System.Windows.Forms.DataSourceUpdateMode
        Property ControlSourceUpdateMode() As System.Windows.Forms.ControlUpdateMode
    End Interface
End Namespace
