Imports VelmeNex.StrataFrame.Data

Namespace Business

    Partial Public Class BusinessLayer
        Inherits BusinessLayerBase

#Region " Event Delegates "

        ' The delegates of the events, each with the parameters of its event's RaiseEvent block.
        Public Delegate Sub AfterAddNewEventHandler(ByVal e As EventArgs)
        ''' <summary>
        ''' Same parameters as AfterAddNewEventHandler but declared Friend, so the event it types
        ''' can be handled only by code inside this assembly, apart from the public AfterAddNew
        ''' handlers.
        ''' </summary>
        Friend Delegate Sub InternalAfterAddNewEventHandler(ByVal e As EventArgs)
        Public Delegate Sub NavigatingEventHandler(ByVal e As NavigatingEventArgs)
        Public Delegate Sub NavigatedEventHandler(ByVal e As NavigatedEventArgs)
        ''' <summary>
        ''' Unlike most delegates here, SecurityDenied and CheckSecurity pass the sender as well as
        ''' the event arguments, in the standard (sender, e) shape.
        ''' </summary>
        Public Delegate Sub SecurityDeniedEventHandler(ByVal sender As Object, ByVal e As SecurityDeniedEventArgs)
        Public Delegate Sub CheckSecurityEventHandler(ByVal sender As Object, ByVal e As CheckSecurityEventArgs)
        Public Delegate Sub FilterChangedEventHandler(ByVal e As EventArgs)
        ''' <summary>
        ''' Friend and in (sender, e) shape, so only code within this assembly can subscribe to the
        ''' event it types.
        ''' </summary>
        Friend Delegate Sub CurrentRowIndexMovedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Delegate Sub EditingStateChangedEventHandler(ByVal e As EditingStateChangedEventArgs)
        ''' <summary>
        ''' CurrentDataTableInitialized and CurrentDataTableRefilled carry no arguments, so a
        ''' handler learns only that the table was initialized or refilled.
        ''' </summary>
        Public Delegate Sub CurrentDataTableInitializedEventHandler()
        Public Delegate Sub CurrentDataTableRefilledEventHandler()
        Public Delegate Sub ParentBusinessObjectChangedEventHandler(ByVal e As ParentBusinessObjectChangedEventArgs)
        Public Delegate Sub ServerDataChangedEventHandler(ByVal e As ServerDataChangedEventArgs)
        Public Delegate Sub BusinessRulesCheckedEventHandler(ByVal e As BusinessRulesCheckedEventArgs)
        Public Delegate Sub CheckRulesOnCurrentRowEventHandler(ByVal e As CheckRulesEventArgs)
        Public Delegate Sub ErrorSavingEventHandler(ByVal e As ErrorSavingEventArgs)
        ''' <summary>
        ''' Save and undo share argument types: BeforeSave and BeforeUndo both take
        ''' BeforeSaveUndoEventArgs, and AfterSave and AfterUndo both take AfterSaveUndoEventArgs,
        ''' so one handler method can be attached to both events of a pair.
        ''' </summary>
        Public Delegate Sub BeforeSaveEventHandler(ByVal e As BeforeSaveUndoEventArgs)
        Public Delegate Sub AfterSaveEventHandler(ByVal e As AfterSaveUndoEventArgs)
        Public Delegate Sub BeforeUndoEventHandler(ByVal e As BeforeSaveUndoEventArgs)
        Public Delegate Sub AfterUndoEventHandler(ByVal e As AfterSaveUndoEventArgs)
        Public Delegate Sub BeforeAddNewEventHandler(ByVal e As BeforeAddNewEventArgs)
        Public Delegate Sub BeforeDeleteEventHandler(ByVal e As BeforeDeleteEventArgs)
        Public Delegate Sub AfterDeleteEventHandler(ByVal e As AfterDeleteEventArgs)
        Public Delegate Sub ConcurrencyExceptionEventHandler(ByVal e As ConcurrencyExceptionEventArgs)
        Public Delegate Sub SetDefaultValuesEventHandler()

        ''' <summary>
        ''' Fetches the server's version of a row for a concurrency check, in place of the data layer's
        ''' own query.
        ''' </summary>
        Public Delegate Function RetrieveConcurrencyRowDelegate(ByVal PrimaryKey As PrimaryKeyValue) As DataRow

        ''' <summary>
        ''' Private delegates with no event of their own; NoDataDelegate takes no parameters, and
        ''' ForceNavigatedAndBoundRefreshDelegate takes a flag telling whether the data table was
        ''' refilled.
        ''' </summary>
        Private Delegate Sub NoDataDelegate()
        Private Delegate Sub ForceNavigatedAndBoundRefreshDelegate(ByVal dataTableRefilled As Boolean)

#End Region

#Region " Event Handler Fields "

        ''' <summary>
        ''' Each field can hold the combined handler list of one event; a delegate field stays
        ''' Nothing until a handler is combined into it, so any code invoking one must check for
        ''' Nothing first.
        ''' </summary>
        Private _Handler_AfterAddNew As AfterAddNewEventHandler
        Private _Handler_InternalAfterAddNew As InternalAfterAddNewEventHandler
        Private _Handler_Navigating As NavigatingEventHandler
        Private _Handler_Navigated As NavigatedEventHandler
        Private _Handler_SecurityDenied As SecurityDeniedEventHandler
        Private _Handler_CheckSecurity As CheckSecurityEventHandler
        Private _Handler_FilterChanged As FilterChangedEventHandler
        Private _Handler_CurrentRowIndexMoved As CurrentRowIndexMovedEventHandler
        Private _Handler_EditingStateChanged As EditingStateChangedEventHandler
        ''' <summary>
        ''' IsDirtyChanged uses the framework's EventHandler type instead of a delegate declared
        ''' here, so its handlers receive a sender and plain EventArgs.
        ''' </summary>
        Private _Handler_IsDirtyChanged As EventHandler
        Private _Handler_CurrentDataTableInitialized As CurrentDataTableInitializedEventHandler
        Private _Handler_CurrentDataTableRefilled As CurrentDataTableRefilledEventHandler
        Private _Handler_ParentBusinessObjectChanged As ParentBusinessObjectChangedEventHandler
        ''' <summary>
        ''' The handler type of ParentFormLoading is declared by UI.IInitOnFormLoad, not in this
        ''' class.
        ''' </summary>
        Private _Handler_ParentFormLoading As UI.IInitOnFormLoad.ParentFormLoadingEventHandler
        Private _Handler_ServerDataChanged As ServerDataChangedEventHandler
        Private _Handler_BusinessRulesChecked As BusinessRulesCheckedEventHandler
        Private _Handler_CheckRulesOnCurrentRow As CheckRulesOnCurrentRowEventHandler
        Private _Handler_ErrorSaving As ErrorSavingEventHandler
        Private _Handler_BeforeSave As BeforeSaveEventHandler
        Private _Handler_AfterSave As AfterSaveEventHandler
        Private _Handler_BeforeUndo As BeforeUndoEventHandler
        Private _Handler_AfterUndo As AfterUndoEventHandler
        Private _Handler_BeforeAddNew As BeforeAddNewEventHandler
        Private _Handler_BeforeDelete As BeforeDeleteEventHandler
        Private _Handler_AfterDelete As AfterDeleteEventHandler
        Private _Handler_ConcurrencyException As ConcurrencyExceptionEventHandler
        Private _Handler_SetDefaultValues As SetDefaultValuesEventHandler

#End Region

    End Class

End Namespace
