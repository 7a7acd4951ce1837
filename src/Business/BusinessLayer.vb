' Declares the BusinessLayer class's change-notification events as custom events, each keeping its
' subscribers in its own multicast delegate field through hand-written add, remove and raise
' blocks. In most raise blocks, a sync object that reports InvokeRequired sends the handlers to
' InvokeHelper.Invoke, with their arguments packed in an object array; otherwise the handlers run
' directly on the raising thread. Navigated and the row-index move always run RefreshBoundControls
' before their handlers; table initialization, table refill and parent change do so only on the
' InvokeRequired path. Overridable On methods raise the events so derived classes can intercept
' them. OnBeforeSave, OnAfterSave and OnConcurrencyException are wired by Handles to the internal
' data layer's events and forward them.
Imports VelmeNex.StrataFrame.Business.CommonBusinessLogic
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.ComponentModel
Imports VelmeNex.StrataFrame.UI
Imports VelmeNex.StrataFrame.Data
Imports System.ComponentModel
Imports System.Data.Common

Namespace Business

  Partial Public Class BusinessLayer
    Inherits BusinessLayerBase

#Region "Change Notification Code for UI Support"

#Region " Events "

#Region " AfterAddNew "

    ' AfterAddNew event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event AfterAddNew As AfterAddNewEventHandler
      AddHandler(ByVal value As AfterAddNewEventHandler)
        ' When a delegate is already stored, Delegate.Combine appends the new handler to its
        ' invocation list, so handlers run in subscription order. Otherwise the new handler
        ' becomes the whole list. Subscribing the same handler twice leaves two entries, and it is
        ' then called twice per raise.
        If _Handler_AfterAddNew IsNot Nothing Then
          ' Delegate.Combine returns the base Delegate type, so DirectCast restores
          ' AfterAddNewEventHandler before the result is stored in the field.
          _Handler_AfterAddNew = DirectCast([Delegate].Combine(_Handler_AfterAddNew, value), AfterAddNewEventHandler)
        Else
          _Handler_AfterAddNew = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As AfterAddNewEventHandler)
        ' Delegate.Remove drops the last matching entry in the list and returns Nothing when the
        ' only entry goes. That resets the field, and the raise block then skips. Removing a
        ' handler that was never added leaves the list as it was.
        If _Handler_AfterAddNew IsNot Nothing Then
          _Handler_AfterAddNew = DirectCast([Delegate].Remove(_Handler_AfterAddNew, value), AfterAddNewEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As EventArgs)
        ' With no stored handler, raising does nothing. Otherwise a set sync object that reports
        ' InvokeRequired sends the delegate to InvokeHelper.Invoke. With no sync object, or when
        ' already on its thread, every handler runs directly and in order on the calling thread.
        If _Handler_AfterAddNew IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            ' The object array must match the delegate's parameter list. AfterAddNewEventHandler
            ' takes only e, so the array holds one element.
            InvokeHelper.Invoke(_SyncObject, _Handler_AfterAddNew, New Object() {e})
          Else
            _Handler_AfterAddNew.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    ''' <summary>
    ''' InternalAfterAddNew is Friend, so only code in the same assembly can subscribe. It has its
    ''' own delegate field, so its subscribers never mix with those of the public AfterAddNew,
    ''' although both use the same combine, remove and marshalling steps.
    ''' </summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Friend Custom Event InternalAfterAddNew As InternalAfterAddNewEventHandler
      AddHandler(ByVal value As InternalAfterAddNewEventHandler)
        If _Handler_InternalAfterAddNew IsNot Nothing Then
          _Handler_InternalAfterAddNew = DirectCast([Delegate].Combine(_Handler_InternalAfterAddNew, value), InternalAfterAddNewEventHandler)
        Else
          _Handler_InternalAfterAddNew = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As InternalAfterAddNewEventHandler)
        If _Handler_InternalAfterAddNew IsNot Nothing Then
          _Handler_InternalAfterAddNew = DirectCast([Delegate].Remove(_Handler_InternalAfterAddNew, value), InternalAfterAddNewEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As EventArgs)
        If _Handler_InternalAfterAddNew IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_InternalAfterAddNew, New Object() {e})
          Else
            _Handler_InternalAfterAddNew.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    ' AfterAddNew event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnAfterAddNew(ByVal e As EventArgs)
      ' Instance subscribers hear of the new row first, and only then is this business object
      ' passed to _SharedTables.RaiseSharedAfterAddNew. An override that does not call the base
      ' method suppresses both notifications.
      RaiseEvent AfterAddNew(e)
      _SharedTables.RaiseSharedAfterAddNew(Me)
    End Sub

    ''' <summary>
    ''' Unlike OnAfterAddNew, this raises only the Friend event and does not notify _SharedTables.
    ''' </summary>
    Protected Overridable Sub OnInternalAfterAddNew(ByVal e As EventArgs)
      RaiseEvent InternalAfterAddNew(e)
    End Sub

#End Region

#Region " Navigating "

    ''' <summary>
    ''' Navigating passes NavigatingEventArgs to its handlers and does no refresh of bound controls.
    ''' That contrasts with Navigated, whose raise block always refreshes.
    ''' </summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event Navigating As NavigatingEventHandler
      AddHandler(ByVal value As NavigatingEventHandler)
        If _Handler_Navigating IsNot Nothing Then
          _Handler_Navigating = DirectCast([Delegate].Combine(_Handler_Navigating, value), NavigatingEventHandler)
        Else
          _Handler_Navigating = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As NavigatingEventHandler)
        If _Handler_Navigating IsNot Nothing Then
          _Handler_Navigating = DirectCast([Delegate].Remove(_Handler_Navigating, value), NavigatingEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As NavigatingEventArgs)
        ' Same guard order as AfterAddNew: check for handlers, then the sync object, then invoke
        ' either through InvokeHelper or directly.
        If _Handler_Navigating IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_Navigating, New Object() {e})
          Else
            _Handler_Navigating.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    Protected Overridable Sub OnNavigating(ByVal e As NavigatingEventArgs)
      RaiseEvent Navigating(e)
    End Sub

#End Region

#Region " Navigated "

    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event Navigated As NavigatedEventHandler
      AddHandler(ByVal value As NavigatedEventHandler)
        If _Handler_Navigated IsNot Nothing Then
          _Handler_Navigated = DirectCast([Delegate].Combine(_Handler_Navigated, value), NavigatedEventHandler)
        Else
          _Handler_Navigated = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As NavigatedEventHandler)
        If _Handler_Navigated IsNot Nothing Then
          _Handler_Navigated = DirectCast([Delegate].Remove(_Handler_Navigated, value), NavigatedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As NavigatedEventArgs)
        ' Unlike most events here, Navigated does work even with no subscribers:
        ' RefreshBoundControls always runs, and it runs before any handler, so handlers see
        ' controls that already show the new position. When InvokeRequired, the refresh and the
        ' handlers are two separate InvokeHelper.Invoke calls.
        If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
          ' RefreshBoundControls is wrapped in a NoDataDelegate, and Nothing is passed as the
          ' argument array because it takes no parameters.
          InvokeHelper.Invoke(_SyncObject, New NoDataDelegate(AddressOf RefreshBoundControls), Nothing)
          If _Handler_Navigated IsNot Nothing Then
            InvokeHelper.Invoke(_SyncObject, _Handler_Navigated, New Object() {e})
          End If
        Else
          ' On the owning thread, the refresh still comes first, so the order of refresh and
          ' handlers is the same on both paths.
          RefreshBoundControls()
          If _Handler_Navigated IsNot Nothing Then
            _Handler_Navigated.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    ''' <summary>
    ''' Because the raise block refreshes unconditionally, calling OnNavigated also refreshes bound
    ''' controls even when nothing has subscribed to Navigated.
    ''' </summary>
    Protected Overridable Sub OnNavigated(ByVal e As NavigatedEventArgs)
      RaiseEvent Navigated(e)
    End Sub

#End Region

#Region " Security Denied "

    ' SecurityDenied event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event SecurityDenied As SecurityDeniedEventHandler
      AddHandler(ByVal value As SecurityDeniedEventHandler)
        ' SecurityDenied uses a two-parameter handler (sender, e), so its raise block differs from
        ' the single-argument events above.
        If _Handler_SecurityDenied IsNot Nothing Then
          _Handler_SecurityDenied = DirectCast([Delegate].Combine(_Handler_SecurityDenied, value), SecurityDeniedEventHandler)
        Else
          _Handler_SecurityDenied = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As SecurityDeniedEventHandler)
        If _Handler_SecurityDenied IsNot Nothing Then
          _Handler_SecurityDenied = DirectCast([Delegate].Remove(_Handler_SecurityDenied, value), SecurityDeniedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal sender As Object, ByVal e As SecurityDeniedEventArgs)
        ' For two-parameter delegates the object array holds sender first and then e, matching the
        ' delegate's signature order; a different order would fail when the delegate is invoked.
        If _Handler_SecurityDenied IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_SecurityDenied, New Object() {sender, e})
          Else
            _Handler_SecurityDenied.Invoke(sender, e)
          End If
        End If
      End RaiseEvent
    End Event

    ''' <summary>
    ''' The sender is always Me, so a handler shared by several business objects can tell which one
    ''' was denied.
    ''' </summary>
    Protected Overridable Sub OnSecurityDenied(ByVal e As SecurityDeniedEventArgs)
      RaiseEvent SecurityDenied(Me, e)
    End Sub

#End Region

#Region " CheckSecurity "

    ' CheckSecurity event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event CheckSecurity As CheckSecurityEventHandler
      AddHandler(ByVal value As CheckSecurityEventHandler)
        ' CheckSecurity keeps its own subscriber list with the same append-in-order rule; handlers
        ' run in the order they were added.
        If _Handler_CheckSecurity IsNot Nothing Then
          _Handler_CheckSecurity = DirectCast([Delegate].Combine(_Handler_CheckSecurity, value), CheckSecurityEventHandler)
        Else
          _Handler_CheckSecurity = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As CheckSecurityEventHandler)
        If _Handler_CheckSecurity IsNot Nothing Then
          _Handler_CheckSecurity = DirectCast([Delegate].Remove(_Handler_CheckSecurity, value), CheckSecurityEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal sender As Object, ByVal e As CheckSecurityEventArgs)
        ' Raised with (sender, e) like SecurityDenied and marshalled the same way when the sync
        ' object requires invoke.
        If _Handler_CheckSecurity IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_CheckSecurity, New Object() {sender, e})
          Else
            _Handler_CheckSecurity.Invoke(sender, e)
          End If
        End If
      End RaiseEvent
    End Event

    ' CheckSecurity event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnCheckSecurity(ByVal e As CheckSecurityEventArgs)
      ' The sender is always Me, and the caller's CheckSecurityEventArgs object is the one handed
      ' to every handler in the list.
      RaiseEvent CheckSecurity(Me, e)
    End Sub

#End Region

#Region " Filter "

    ' FilterChanged event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event FilterChanged As FilterChangedEventHandler
      AddHandler(ByVal value As FilterChangedEventHandler)
        ' FilterChanged follows the same null-checked combine as the other events.
        If _Handler_FilterChanged IsNot Nothing Then
          _Handler_FilterChanged = DirectCast([Delegate].Combine(_Handler_FilterChanged, value), FilterChangedEventHandler)
        Else
          _Handler_FilterChanged = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As FilterChangedEventHandler)
        If _Handler_FilterChanged IsNot Nothing Then
          _Handler_FilterChanged = DirectCast([Delegate].Remove(_Handler_FilterChanged, value), FilterChangedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As EventArgs)
        ' This block does not refresh bound controls. Any refresh after a filter change has to
        ' come from a handler or from the caller.
        If _Handler_FilterChanged IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_FilterChanged, New Object() {e})
          Else
            _Handler_FilterChanged.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    ' FilterChanged event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnFilterChanged(ByVal e As EventArgs)
      ' Raises FilterChanged with the args the caller supplies; nothing else happens here.
      RaiseEvent FilterChanged(e)
    End Sub

#End Region

#Region " CurrentRowIndexChanged "

    ''' <summary>
    ''' CurrentRowIndexMoved is Friend and takes (sender, e). Its raise block has the Navigated
    ''' shape: the refresh is unconditional and precedes the handlers.
    ''' </summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Friend Custom Event CurrentRowIndexMoved As CurrentRowIndexMovedEventHandler
      AddHandler(ByVal value As CurrentRowIndexMovedEventHandler)
        If _Handler_CurrentRowIndexMoved IsNot Nothing Then
          _Handler_CurrentRowIndexMoved = DirectCast([Delegate].Combine(_Handler_CurrentRowIndexMoved, value), CurrentRowIndexMovedEventHandler)
        Else
          _Handler_CurrentRowIndexMoved = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As CurrentRowIndexMovedEventHandler)
        If _Handler_CurrentRowIndexMoved IsNot Nothing Then
          _Handler_CurrentRowIndexMoved = DirectCast([Delegate].Remove(_Handler_CurrentRowIndexMoved, value), CurrentRowIndexMovedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        ' Off the owning thread, the refresh and then the handlers are sent through InvokeHelper,
        ' so bound controls are touched only on the sync object's thread.
        If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
          ' The refresh is marshalled even when no handler is attached, so controls are updated
          ' whenever the event is raised.
          InvokeHelper.Invoke(_SyncObject, New NoDataDelegate(AddressOf RefreshBoundControls), Nothing)
          If _Handler_CurrentRowIndexMoved IsNot Nothing Then
            InvokeHelper.Invoke(_SyncObject, _Handler_CurrentRowIndexMoved, New Object() {sender, e})
          End If
        Else
          ' On the owning thread too, the refresh runs regardless of subscribers and before them.
          RefreshBoundControls()
          If _Handler_CurrentRowIndexMoved IsNot Nothing Then
            _Handler_CurrentRowIndexMoved.Invoke(sender, e)
          End If
        End If
      End RaiseEvent
    End Event

    ' CurrentRowIndexChanged event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnCurrentRowIndexMoved()
      ' The sender is always Me and the args are always EventArgs.Empty, so handlers get no index
      ' from the event itself and must read the position from the sender.
      RaiseEvent CurrentRowIndexMoved(Me, EventArgs.Empty)
    End Sub

#End Region

#Region " EditingStateChanged "

    ''' <summary>
    ''' Occurs when entering or exiting edit mode
    ''' </summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event EditingStateChanged As EditingStateChangedEventHandler
      AddHandler(ByVal value As EditingStateChangedEventHandler)
        ' EditingStateChanged keeps its subscribers in the usual combined delegate list.
        If _Handler_EditingStateChanged IsNot Nothing Then
          _Handler_EditingStateChanged = DirectCast([Delegate].Combine(_Handler_EditingStateChanged, value), EditingStateChangedEventHandler)
        Else
          _Handler_EditingStateChanged = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As EditingStateChangedEventHandler)
        If _Handler_EditingStateChanged IsNot Nothing Then
          _Handler_EditingStateChanged = DirectCast([Delegate].Remove(_Handler_EditingStateChanged, value), EditingStateChangedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As EditingStateChangedEventArgs)
        ' The raise block does no refresh of its own; the optional refresh lives in
        ' OnEditingStateChanged below.
        If _Handler_EditingStateChanged IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_EditingStateChanged, New Object() {e})
          Else
            _Handler_EditingStateChanged.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    ' EditingStateChanged event raising logic.
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnEditingStateChanged(ByVal e As EditingStateChangedEventArgs, ByVal RefreshControls As Boolean)
      ' When RefreshControls is True, bound controls are refreshed before the event fires,
      ' marshalled the same way as the events' own refreshes. When it is False, only the event is
      ' raised.
      If RefreshControls Then
        If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
          InvokeHelper.Invoke(_SyncObject, New NoDataDelegate(AddressOf RefreshBoundControls), Nothing)
        Else
          RefreshBoundControls()
        End If
      End If
      ' The event is raised whether or not the refresh ran, so handlers get it even when
      ' RefreshControls is False.
      RaiseEvent EditingStateChanged(e)
    End Sub

#End Region

#Region " IsDirtyChanged "

    ''' <summary>
    ''' IsDirtyChanged uses the plain EventHandler delegate, so handlers get the business object as
    ''' sender and EventArgs.Empty as args.
    ''' </summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event IsDirtyChanged As EventHandler
      AddHandler(ByVal value As EventHandler)
        If _Handler_IsDirtyChanged IsNot Nothing Then
          _Handler_IsDirtyChanged = DirectCast([Delegate].Combine(_Handler_IsDirtyChanged, value), EventHandler)
        Else
          _Handler_IsDirtyChanged = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As EventHandler)
        If _Handler_IsDirtyChanged IsNot Nothing Then
          _Handler_IsDirtyChanged = DirectCast([Delegate].Remove(_Handler_IsDirtyChanged, value), EventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        ' The sync-object check uses the same rule as the other events, so UI handlers reached
        ' through InvokeHelper run where the sync object requires.
        If _Handler_IsDirtyChanged IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_IsDirtyChanged, New Object() {sender, e})
          Else
            _Handler_IsDirtyChanged.Invoke(sender, e)
          End If
        End If
      End RaiseEvent
    End Event

    ''' <summary>
    ''' The event fires only when DirtyShouldBe differs from the cached _CurrentIsDirty. For
    ''' example, with the cache False, a call with True sets it and raises once; a second call with
    ''' True does nothing; a call with False then raises again. Callers can therefore report the
    ''' flag after every edit without flooding subscribers.
    ''' </summary>
    Protected Overridable Sub OnIsDirtyChanged(ByVal DirtyShouldBe As Boolean)
      If _CurrentIsDirty <> DirtyShouldBe Then
        ' The cache is updated before raising, so a handler that calls back in with the same value
        ' sees no change and triggers no second raise.
        _CurrentIsDirty = DirtyShouldBe
        RaiseEvent IsDirtyChanged(Me, EventArgs.Empty)
      End If
    End Sub

#End Region

#Region " CurrentDataTableInitialized "

    ''' <summary>
    ''' CurrentDataTableInitialized takes no arguments, so the handler list is invoked with an empty
    ''' parameter list.
    ''' </summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event CurrentDataTableInitialized As CurrentDataTableInitializedEventHandler
      AddHandler(ByVal value As CurrentDataTableInitializedEventHandler)
        If _Handler_CurrentDataTableInitialized IsNot Nothing Then
          _Handler_CurrentDataTableInitialized = DirectCast([Delegate].Combine(_Handler_CurrentDataTableInitialized, value), CurrentDataTableInitializedEventHandler)
        Else
          _Handler_CurrentDataTableInitialized = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As CurrentDataTableInitializedEventHandler)
        If _Handler_CurrentDataTableInitialized IsNot Nothing Then
          _Handler_CurrentDataTableInitialized = DirectCast([Delegate].Remove(_Handler_CurrentDataTableInitialized, value), CurrentDataTableInitializedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent()
        ' When InvokeRequired, bound controls are refreshed and then the handlers are invoked,
        ' both through InvokeHelper with Nothing as the argument array. On the owning thread this
        ' block only calls the handlers and does not run RefreshBoundControls, so the two paths
        ' differ in whether a refresh happens here.
        If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
          InvokeHelper.Invoke(_SyncObject, New NoDataDelegate(AddressOf RefreshBoundControls), Nothing)
          If _Handler_CurrentDataTableInitialized IsNot Nothing Then
            InvokeHelper.Invoke(_SyncObject, _Handler_CurrentDataTableInitialized, Nothing)
          End If
        ElseIf _Handler_CurrentDataTableInitialized IsNot Nothing Then
          ' Reached only when no invoke is needed and at least one handler exists; with neither,
          ' nothing happens.
          _Handler_CurrentDataTableInitialized.Invoke()
        End If
      End RaiseEvent
    End Event

    ' CurrentDataTableInitializedchanged event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnCurrentDataTableInitialized()
      RaiseEvent CurrentDataTableInitialized()
    End Sub

#End Region

#Region " CurrentDataTableRefilled "

    ''' <summary>
    ''' CurrentDataTableRefilled is also parameterless and stores its handlers in a field separate
    ''' from the initialization event.
    ''' </summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event CurrentDataTableRefilled As CurrentDataTableRefilledEventHandler
      AddHandler(ByVal value As CurrentDataTableRefilledEventHandler)
        If _Handler_CurrentDataTableRefilled IsNot Nothing Then
          _Handler_CurrentDataTableRefilled = DirectCast([Delegate].Combine(_Handler_CurrentDataTableRefilled, value), CurrentDataTableRefilledEventHandler)
        Else
          _Handler_CurrentDataTableRefilled = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As CurrentDataTableRefilledEventHandler)
        If _Handler_CurrentDataTableRefilled IsNot Nothing Then
          _Handler_CurrentDataTableRefilled = DirectCast([Delegate].Remove(_Handler_CurrentDataTableRefilled, value), CurrentDataTableRefilledEventHandler)
        End If
      End RemoveHandler
      RaiseEvent()
        ' Same two-path shape as CurrentDataTableInitialized: refresh then handlers off the owning
        ' thread, handlers alone on it.
        If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
          InvokeHelper.Invoke(_SyncObject, New NoDataDelegate(AddressOf RefreshBoundControls), Nothing)
          If _Handler_CurrentDataTableRefilled IsNot Nothing Then
            InvokeHelper.Invoke(_SyncObject, _Handler_CurrentDataTableRefilled, Nothing)
          End If
        ElseIf _Handler_CurrentDataTableRefilled IsNot Nothing Then
          _Handler_CurrentDataTableRefilled.Invoke()
        End If
      End RaiseEvent
    End Event

    ' CurrentDataTableRefilled event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnCurrentDataTableRefilled()
      ' Handlers run first and ForceNavigatedAndBoundRefresh(True) is called afterwards. The call
      ' is made even when no one has subscribed, so a refill always leads to that refresh request.
      RaiseEvent CurrentDataTableRefilled()
      ForceNavigatedAndBoundRefresh(True)
    End Sub

#End Region

#Region " ParentBusinessObjectChanged "

    ''' <summary>
    ''' Raised when the ParentBusinessObject property has been changed.
    ''' </summary>
    <Description("Raised when the ParentBusinessObject property has been changed."), _
    Category("StrataFrame: Events")> _
    Public Custom Event ParentBusinessObjectChanged As ParentBusinessObjectChangedEventHandler
      AddHandler(ByVal value As ParentBusinessObjectChangedEventHandler)
        ' ParentBusinessObjectChanged appends handlers in subscription order like the rest.
        If _Handler_ParentBusinessObjectChanged IsNot Nothing Then
          _Handler_ParentBusinessObjectChanged = DirectCast([Delegate].Combine(_Handler_ParentBusinessObjectChanged, value), ParentBusinessObjectChangedEventHandler)
        Else
          _Handler_ParentBusinessObjectChanged = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As ParentBusinessObjectChangedEventHandler)
        If _Handler_ParentBusinessObjectChanged IsNot Nothing Then
          _Handler_ParentBusinessObjectChanged = DirectCast([Delegate].Remove(_Handler_ParentBusinessObjectChanged, value), ParentBusinessObjectChangedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As ParentBusinessObjectChangedEventArgs)
        ' Bound controls are refreshed here only on the InvokeRequired path. On the owning thread
        ' only the handlers are called, as with the table events.
        If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
          InvokeHelper.Invoke(_SyncObject, New NoDataDelegate(AddressOf RefreshBoundControls), Nothing)
          If _Handler_ParentBusinessObjectChanged IsNot Nothing Then
            InvokeHelper.Invoke(_SyncObject, _Handler_ParentBusinessObjectChanged, New Object() {e})
          End If
        ElseIf _Handler_ParentBusinessObjectChanged IsNot Nothing Then
          _Handler_ParentBusinessObjectChanged.Invoke(e)
        End If
      End RaiseEvent
    End Event

    ''' <summary>
    ''' Call this method to raise the ParentBusinessObjectChanged event.
    ''' </summary>
    ''' <param name="e">ParentBusinessObjectChangedEventArgs containing the new parent business object.</param>
    Protected Overridable Sub OnParentBusinessObjectChanged(ByVal e As ParentBusinessObjectChangedEventArgs)
      ' Handlers receive the caller's args object unchanged.
      RaiseEvent ParentBusinessObjectChanged(e)
    End Sub

#End Region

#Region " ParentFormLoading "

    ''' <summary>
    ''' Implementing IInitOnFormLoad.ParentFormLoading means code that holds this object through
    ''' that interface subscribes to this same delegate field. The event has no arguments and no
    ''' designer attributes.
    ''' </summary>
    Public Custom Event ParentFormLoading As IInitOnFormLoad.ParentFormLoadingEventHandler Implements IInitOnFormLoad.ParentFormLoading
      AddHandler(ByVal value As IInitOnFormLoad.ParentFormLoadingEventHandler)
        If _Handler_ParentFormLoading IsNot Nothing Then
          _Handler_ParentFormLoading = DirectCast([Delegate].Combine(_Handler_ParentFormLoading, value), IInitOnFormLoad.ParentFormLoadingEventHandler)
        Else
          _Handler_ParentFormLoading = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As IInitOnFormLoad.ParentFormLoadingEventHandler)
        If _Handler_ParentFormLoading IsNot Nothing Then
          _Handler_ParentFormLoading = DirectCast([Delegate].Remove(_Handler_ParentFormLoading, value), IInitOnFormLoad.ParentFormLoadingEventHandler)
        End If
      End RemoveHandler
      RaiseEvent()
        ' As the delegate takes no parameters, Nothing is passed as the argument array when the
        ' call goes through InvokeHelper.
        If _Handler_ParentFormLoading IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_ParentFormLoading, Nothing)
          Else
            _Handler_ParentFormLoading.Invoke()
          End If
        End If
      End RaiseEvent
    End Event

    ''' <summary>
    ''' OnParentFormLoading raises the event and does nothing else, so an override can run code
    ''' before or after subscribers are told.
    ''' </summary>
    Protected Overridable Sub OnParentFormLoading()
      RaiseEvent ParentFormLoading()
    End Sub

#End Region

#Region " ServerDataChanged "

    ' ServerDataChanged event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event ServerDataChanged As ServerDataChangedEventHandler
      AddHandler(ByVal value As ServerDataChangedEventHandler)
        ' ServerDataChanged has no Overridable raising method beside it in this region, so there
        ' is no On override point for it here.
        If _Handler_ServerDataChanged IsNot Nothing Then
          _Handler_ServerDataChanged = DirectCast([Delegate].Combine(_Handler_ServerDataChanged, value), ServerDataChangedEventHandler)
        Else
          _Handler_ServerDataChanged = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As ServerDataChangedEventHandler)
        If _Handler_ServerDataChanged IsNot Nothing Then
          _Handler_ServerDataChanged = DirectCast([Delegate].Remove(_Handler_ServerDataChanged, value), ServerDataChangedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As ServerDataChangedEventArgs)
        ' When raised, it follows the standard pattern: skip with no handlers, otherwise marshal
        ' through InvokeHelper or invoke directly.
        If _Handler_ServerDataChanged IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_ServerDataChanged, New Object() {e})
          Else
            _Handler_ServerDataChanged.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

#End Region

#Region " BusinessRulesChecked "

    ' BusinessRulesChecked event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event BusinessRulesChecked As BusinessRulesCheckedEventHandler
      AddHandler(ByVal value As BusinessRulesCheckedEventHandler)
        ' BusinessRulesChecked stores its handlers in its own combined delegate list.
        If _Handler_BusinessRulesChecked IsNot Nothing Then
          _Handler_BusinessRulesChecked = DirectCast([Delegate].Combine(_Handler_BusinessRulesChecked, value), BusinessRulesCheckedEventHandler)
        Else
          _Handler_BusinessRulesChecked = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As BusinessRulesCheckedEventHandler)
        If _Handler_BusinessRulesChecked IsNot Nothing Then
          _Handler_BusinessRulesChecked = DirectCast([Delegate].Remove(_Handler_BusinessRulesChecked, value), BusinessRulesCheckedEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As BusinessRulesCheckedEventArgs)
        ' No refresh of bound controls happens for this event; handlers alone are called.
        If _Handler_BusinessRulesChecked IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_BusinessRulesChecked, New Object() {e})
          Else
            _Handler_BusinessRulesChecked.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'BusinessRulesChecked event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnBusinessRulesChecked(ByVal e As BusinessRulesCheckedEventArgs)
      ' The caller's BusinessRulesCheckedEventArgs object goes to every handler in turn.
      RaiseEvent BusinessRulesChecked(e)
    End Sub

#End Region

#Region " CheckRulesOnCurrentRow "

    ' CheckRulesOnCurrentRow event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event CheckRulesOnCurrentRow As CheckRulesOnCurrentRowEventHandler
      AddHandler(ByVal value As CheckRulesOnCurrentRowEventHandler)
        ' The event is named CheckRulesOnCurrentRow, but its raise block and raising method take
        ' CheckRulesEventArgs.
        If _Handler_CheckRulesOnCurrentRow IsNot Nothing Then
          _Handler_CheckRulesOnCurrentRow = DirectCast([Delegate].Combine(_Handler_CheckRulesOnCurrentRow, value), CheckRulesOnCurrentRowEventHandler)
        Else
          _Handler_CheckRulesOnCurrentRow = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As CheckRulesOnCurrentRowEventHandler)
        If _Handler_CheckRulesOnCurrentRow IsNot Nothing Then
          _Handler_CheckRulesOnCurrentRow = DirectCast([Delegate].Remove(_Handler_CheckRulesOnCurrentRow, value), CheckRulesOnCurrentRowEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As CheckRulesEventArgs)
        ' Marshalling follows the standard rule: handlers run where the sync object needs them
        ' when InvokeRequired is true, and directly otherwise.
        If _Handler_CheckRulesOnCurrentRow IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_CheckRulesOnCurrentRow, New Object() {e})
          Else
            _Handler_CheckRulesOnCurrentRow.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'CheckRulesOnCurrentRow event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnCheckRulesOnCurrentRow(ByVal e As CheckRulesEventArgs)
      ' Passes the caller's CheckRulesEventArgs straight to the handler list.
      RaiseEvent CheckRulesOnCurrentRow(e)
    End Sub

#End Region

#Region " ErrorSaving "

    ' ErrorSaving event declaration
    '''<summary>
    '''Allows development code to trap for failures that occur if an attempt is made to save a whole record set.
    ''' Note, this event will tell you the error, something went wrong.  It may not tell you why.</summary>
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event ErrorSaving As ErrorSavingEventHandler
      AddHandler(ByVal value As ErrorSavingEventHandler)
        ' ErrorSaving combines handlers like every other event in this class.
        If _Handler_ErrorSaving IsNot Nothing Then
          _Handler_ErrorSaving = DirectCast([Delegate].Combine(_Handler_ErrorSaving, value), ErrorSavingEventHandler)
        Else
          _Handler_ErrorSaving = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As ErrorSavingEventHandler)
        If _Handler_ErrorSaving IsNot Nothing Then
          _Handler_ErrorSaving = DirectCast([Delegate].Remove(_Handler_ErrorSaving, value), ErrorSavingEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As ErrorSavingEventArgs)
        ' Even on a failed save the handlers are marshalled to the sync object's thread when
        ' required, so error handlers that touch the UI run where it needs them.
        If _Handler_ErrorSaving IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_ErrorSaving, New Object() {e})
          Else
            _Handler_ErrorSaving.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    ' ErrorSaving event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnErrorSaving(ByVal e As ErrorSavingEventArgs)
      ' Raises ErrorSaving with the caller's args and adds no other processing.
      RaiseEvent ErrorSaving(e)
    End Sub

#End Region

#Region " BeforeSave "

    ' BeforeSave event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event BeforeSave As BeforeSaveEventHandler
      AddHandler(ByVal value As BeforeSaveEventHandler)
        ' BeforeSave shares BeforeSaveUndoEventArgs with BeforeUndo, so one handler shape serves
        ' both.
        If _Handler_BeforeSave IsNot Nothing Then
          _Handler_BeforeSave = DirectCast([Delegate].Combine(_Handler_BeforeSave, value), BeforeSaveEventHandler)
        Else
          _Handler_BeforeSave = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As BeforeSaveEventHandler)
        If _Handler_BeforeSave IsNot Nothing Then
          _Handler_BeforeSave = DirectCast([Delegate].Remove(_Handler_BeforeSave, value), BeforeSaveEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As BeforeSaveUndoEventArgs)
        ' The standard guard applies: without subscribers the data layer's BeforeSave notification
        ' goes no further.
        If _Handler_BeforeSave IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_BeforeSave, New Object() {e})
          Else
            _Handler_BeforeSave.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'BeforeSave event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnBeforeSave(ByVal e As BeforeSaveUndoEventArgs) Handles _InternalDataLayer.BeforeSave
      ' The Handles clause subscribes this method to _InternalDataLayer's BeforeSave, so the data
      ' layer's args object passes straight to this class's subscribers. An override changes what
      ' subscribers see on every save the data layer performs.
      RaiseEvent BeforeSave(e)
    End Sub

#End Region

#Region " AfterSave "

    ' AfterSave event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event AfterSave As AfterSaveEventHandler
      AddHandler(ByVal value As AfterSaveEventHandler)
        If _Handler_AfterSave IsNot Nothing Then
          _Handler_AfterSave = DirectCast([Delegate].Combine(_Handler_AfterSave, value), AfterSaveEventHandler)
        Else
          _Handler_AfterSave = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As AfterSaveEventHandler)
        If _Handler_AfterSave IsNot Nothing Then
          _Handler_AfterSave = DirectCast([Delegate].Remove(_Handler_AfterSave, value), AfterSaveEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As AfterSaveUndoEventArgs)
        ' AfterSave handlers are invoked with the AfterSaveUndoEventArgs received from the data
        ' layer.
        If _Handler_AfterSave IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_AfterSave, New Object() {e})
          Else
            _Handler_AfterSave.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'AfterSave event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnAfterSave(ByVal e As AfterSaveUndoEventArgs) Handles _InternalDataLayer.AfterSave
      ' Wired by Handles to _InternalDataLayer.AfterSave, so every AfterSave the data layer raises
      ' is forwarded here unchanged.
      RaiseEvent AfterSave(e)
    End Sub

#End Region

#Region " BeforeUndo "

    ' BeforeUndo event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event BeforeUndo As BeforeUndoEventHandler
      AddHandler(ByVal value As BeforeUndoEventHandler)
        If _Handler_BeforeUndo IsNot Nothing Then
          _Handler_BeforeUndo = DirectCast([Delegate].Combine(_Handler_BeforeUndo, value), BeforeUndoEventHandler)
        Else
          _Handler_BeforeUndo = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As BeforeUndoEventHandler)
        If _Handler_BeforeUndo IsNot Nothing Then
          _Handler_BeforeUndo = DirectCast([Delegate].Remove(_Handler_BeforeUndo, value), BeforeUndoEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As BeforeSaveUndoEventArgs)
        ' BeforeUndo is raised with the same args type as BeforeSave and marshalled the same way.
        If _Handler_BeforeUndo IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_BeforeUndo, New Object() {e})
          Else
            _Handler_BeforeUndo.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'BeforeUndo event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnBeforeUndo(ByVal e As BeforeSaveUndoEventArgs)
      ' Unlike OnBeforeSave, this has no Handles clause, so it runs only when this class or a
      ' derived class calls it.
      RaiseEvent BeforeUndo(e)
    End Sub

#End Region

#Region " AfterUndo "

    ' AfterUndo event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event AfterUndo As AfterUndoEventHandler
      AddHandler(ByVal value As AfterUndoEventHandler)
        If _Handler_AfterUndo IsNot Nothing Then
          _Handler_AfterUndo = DirectCast([Delegate].Combine(_Handler_AfterUndo, value), AfterUndoEventHandler)
        Else
          _Handler_AfterUndo = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As AfterUndoEventHandler)
        If _Handler_AfterUndo IsNot Nothing Then
          _Handler_AfterUndo = DirectCast([Delegate].Remove(_Handler_AfterUndo, value), AfterUndoEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As AfterSaveUndoEventArgs)
        ' Here the sync object is tested before the handler, and the handler is tested inside each
        ' branch. The result matches the other events: no handlers means no call, and no refresh
        ' is done.
        If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
          If _Handler_AfterUndo IsNot Nothing Then
            InvokeHelper.Invoke(_SyncObject, _Handler_AfterUndo, New Object() {e})
          End If
        ElseIf _Handler_AfterUndo IsNot Nothing Then
          _Handler_AfterUndo.Invoke(e)
        End If
      End RaiseEvent
    End Event

    'AfterUndo event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnAfterUndo(ByVal e As AfterSaveUndoEventArgs)
      ' Raises AfterUndo with the caller's args and adds no refresh.
      RaiseEvent AfterUndo(e)
    End Sub

#End Region

#Region " BeforeAddNew "

    ' BeforeAddNew event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event BeforeAddNew As BeforeAddNewEventHandler
      AddHandler(ByVal value As BeforeAddNewEventHandler)
        ' BeforeAddNew keeps a list separate from AfterAddNew and InternalAfterAddNew.
        If _Handler_BeforeAddNew IsNot Nothing Then
          _Handler_BeforeAddNew = DirectCast([Delegate].Combine(_Handler_BeforeAddNew, value), BeforeAddNewEventHandler)
        Else
          _Handler_BeforeAddNew = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As BeforeAddNewEventHandler)
        If _Handler_BeforeAddNew IsNot Nothing Then
          _Handler_BeforeAddNew = DirectCast([Delegate].Remove(_Handler_BeforeAddNew, value), BeforeAddNewEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As BeforeAddNewEventArgs)
        ' Standard raise: skip when empty, marshal when the sync object requires it, otherwise
        ' invoke in place.
        If _Handler_BeforeAddNew IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_BeforeAddNew, New Object() {e})
          Else
            _Handler_BeforeAddNew.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'BeforeAddNew event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnBeforeAddNew(ByVal e As BeforeAddNewEventArgs)
      ' Unlike OnAfterAddNew, this does not notify _SharedTables; only instance subscribers are
      ' told.
      RaiseEvent BeforeAddNew(e)
    End Sub

#End Region

#Region " BeforeDelete "

    ' BeforeDelete event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event BeforeDelete As BeforeDeleteEventHandler
      AddHandler(ByVal value As BeforeDeleteEventHandler)
        ' BeforeDelete follows the usual null-checked combine.
        If _Handler_BeforeDelete IsNot Nothing Then
          _Handler_BeforeDelete = DirectCast([Delegate].Combine(_Handler_BeforeDelete, value), BeforeDeleteEventHandler)
        Else
          _Handler_BeforeDelete = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As BeforeDeleteEventHandler)
        If _Handler_BeforeDelete IsNot Nothing Then
          _Handler_BeforeDelete = DirectCast([Delegate].Remove(_Handler_BeforeDelete, value), BeforeDeleteEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As BeforeDeleteEventArgs)
        ' Handlers receive the caller's BeforeDeleteEventArgs in subscription order.
        If _Handler_BeforeDelete IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_BeforeDelete, New Object() {e})
          Else
            _Handler_BeforeDelete.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'BeforeDelete event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnBeforeDelete(ByVal e As BeforeDeleteEventArgs)
      ' Raises BeforeDelete and nothing more.
      RaiseEvent BeforeDelete(e)
    End Sub

#End Region

#Region " AfterDelete "

    ' AfterDelete event declaration
    <Description("here")> _
    <Category("StrataFrame: Events")> _
    Public Custom Event AfterDelete As AfterDeleteEventHandler
      AddHandler(ByVal value As AfterDeleteEventHandler)
        ' AfterDelete keeps its own delegate field.
        If _Handler_AfterDelete IsNot Nothing Then
          _Handler_AfterDelete = DirectCast([Delegate].Combine(_Handler_AfterDelete, value), AfterDeleteEventHandler)
        Else
          _Handler_AfterDelete = value
        End If
      End AddHandler
      RemoveHandler(ByVal value As AfterDeleteEventHandler)
        If _Handler_AfterDelete IsNot Nothing Then
          _Handler_AfterDelete = DirectCast([Delegate].Remove(_Handler_AfterDelete, value), AfterDeleteEventHandler)
        End If
      End RemoveHandler
      RaiseEvent(ByVal e As AfterDeleteEventArgs)
        ' Marshalled like the other row-change events, with no refresh of bound controls.
        If _Handler_AfterDelete IsNot Nothing Then
          If _SyncObject IsNot Nothing AndAlso _SyncObject.InvokeRequired Then
            InvokeHelper.Invoke(_SyncObject, _Handler_AfterDelete, New Object() {e})
          Else
            _Handler_AfterDelete.Invoke(e)
          End If
        End If
      End RaiseEvent
    End Event

    'AfterDelete event raising logic. 
    'Protected to allow derived classes to override.
    Protected Overridable Sub OnAfterDelete(ByVal e As AfterDeleteEventArgs)
      ' Raises AfterDelete with the caller's args.
      RaiseEvent AfterDelete(e)
    End Sub

#End Region

#Region " ConcurrencyError "

    ' ConcurrencyError event declaration
    Public Custom Event ConcurrencyException As ConcurrencyExceptionEventHandler
      AddHandler(ByVal value As ConcurrencyExceptionEventHandler)
        ' No null check is needed because Delegate.Combine returns value unchanged when the first
        ' argument is Nothing, so the result matches the other events.
        _Handler_ConcurrencyException = DirectCast([Delegate].Combine(_Handler_ConcurrencyException, value), ConcurrencyExceptionEventHandler)
      End AddHandler
      RemoveHandler(ByVal value As ConcurrencyExceptionEventHandler)
        ' Delegate.Remove returns Nothing when the source list is Nothing, so unsubscribing from
        ' an empty list does not throw.
        _Handler_ConcurrencyException = DirectCast([Delegate].Remove(_Handler_ConcurrencyException, value), ConcurrencyExceptionEventHandler)
      End RemoveHandler
      RaiseEvent(ByVal e As ConcurrencyExceptionEventArgs)
        ' This event never consults the sync object: handlers always run directly on whatever
        ' thread raises it. Since OnConcurrencyException handles the data layer's event, that is
        ' the data layer's raising thread, and handlers that touch controls must do their own
        ' marshalling.
        If _Handler_ConcurrencyException IsNot Nothing Then
          _Handler_ConcurrencyException.Invoke(e)
        End If
      End RaiseEvent
    End Event

    ' ConcurrencyError event raising logic. 
    ' Protected to allow derived classes to override.
    Protected Overridable Sub OnConcurrencyException(ByVal e As ConcurrencyExceptionEventArgs) Handles _InternalDataLayer.ConcurrencyException
      ' The Handles clause wires this to _InternalDataLayer.ConcurrencyException, so the data
      ' layer's args object reaches subscribers unchanged.
      RaiseEvent ConcurrencyException(e)
    End Sub

#End Region

#End Region

#End Region

  End Class

End Namespace
