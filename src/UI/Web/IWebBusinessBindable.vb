Namespace UI.Web
    ''' <summary>
    ''' A web control bound to a business object.
    ''' </summary>
    Public Interface IWebBusinessBindable
    End Interface
End Namespace
