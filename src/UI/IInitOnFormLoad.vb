Namespace UI
    ''' <summary>
    ''' An object that the form it sits on initializes when the form loads.
    ''' </summary>
    Public Interface IInitOnFormLoad
        Delegate Sub ParentFormLoadingEventHandler()

        Event ParentFormLoading As ParentFormLoadingEventHandler

        ReadOnly Property InitializationPriority() As Integer

        Sub InitializeObject()

        Sub RaiseParentFormLoadingEvent()
    End Interface
End Namespace
