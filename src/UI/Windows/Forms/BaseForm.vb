' Base window for data-entry forms that coordinates a set of business objects: it registers them,
' picks a primary one, and sends Add, Edit, Delete, Navigate, Save and Undo to the subset chosen
' by each IncludeInForm type setting. Business-object events are relayed to form-level events, and
' those are marshalled to the UI thread before their handlers run. Save checks rules on all target
' objects, then raises BeforeSave, saves each object and raises AfterSave or ErrorSaving. The
' first show request runs a one-time view-security check that can abort the form. Load initializes
' registered objects and then restores the stored size, location and maximized state, which
' closing writes back.
Option Explicit On
Option Infer Off
Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.UI
Imports System.ComponentModel
Imports System.Text
Namespace UI.Windows.Forms
#Region " BaseForm "
Partial Public Class BaseForm
    Inherits System.Windows.Forms.Form
    Implements IContainerControl
    Implements IErrorProviderHost
    Implements ILocalizable

#Region " Variable and Control Declarations "
    ''' <summary>
    ''' Value names under RegistryRepositoryKey for the stored window geometry.
    ''' RestoreSizeAndLocation reads these names and SaveSizeAndLocation writes them. Renaming one
    ''' leaves earlier saved values unread, and the form then keeps its current size and position.
    ''' </summary>
    Private Const FORM_HEIGHT_VALUE_NAME As String = "SF_FormHeight"
    Private Const FORM_WIDTH_VALUE_NAME As String = "SF_FormWidth"
    Private Const FORM_X_VALUE_NAME As String = "SF_FormX"
    Private Const FORM_Y_VALUE_NAME As String = "SF_FormY"
    ''' <summary>
    ''' Stored as 1 when the window was maximized and 0 for any other state. RestoreSizeAndLocation
    ''' treats only 1 as maximized, so a form closed while minimized is restored as a normal window.
    ''' </summary>
    Private Const FORM_STATE_VALUE_NAME As String = "SF_FormState"

    ''' <summary>
    ''' Placeholder that the localized-text getters return in design mode when a key is set, because
    ''' the key is not looked up there. The ShouldSerialize methods test for it, so this text is
    ''' never written into the form's designer code.
    ''' </summary>
    Const CANNOT_EVALUATE As String = "Cannot be evaluated at design-time when the corresponding key is set."
    'Constants for default values for the properties
    Const EPRFD_DEFAULT As String = "Business_ErrorProviderRequiredFieldDesc"
    ''' <summary>
    ''' Localization keys, each paired with the English literal used for the field defaults. The
    ''' same key and literal are repeated in the matching ShouldSerialize and Reset methods, so a
    ''' default must be changed in all three places to keep serialization consistent.
    ''' </summary>
    Const ADT_DEFAULT As String = "Business_AutoDeleteTitle"
    Const ADM_DEFAULT As String = "Business_AutoDeleteMessage"
    Const ASCT_DEFAULT As String = "Business_AutoSaveChangesTitle"
    Const ASCM_DEFAULT As String = "Business_AutoSaveChangesMessage"
    Const BRAT_DEFAULT As String = "Business_BrokenRulesAlertTitle"
    Const BRAM_DEFAULT As String = "Business_BrokenRulesAlertText"
    Const BRAMMTOR_DEFAULT As String = "Business_BrokenRulesAlertTextAdditionalRows"

    ''' <summary>
    ''' Backing delegates for the custom events; Nothing means there are no subscribers. Each
    ''' AddHandler or RemoveHandler replaces the field with a new multicast delegate built by
    ''' Delegate.Combine or Delegate.Remove.
    ''' </summary>
    Private _Handler_FormEditingStateChanged As FormEditingStateChangedEventHandler
    Private _Handler_FormNavigated As FormNavigatedEventHandler
    Private _Handler_ConcurrencyException As ConcurrencyExceptionEventHandler
    Private _Handler_CheckSecurity As CheckSecurityEventHandler
    Private _HandlersPushed_CheckSecurity As New Stack(Of [Delegate])
    Private _HandlersToRem_CheckSecurity As [Delegate]
    Private _Handler_SecurityDenied As SecurityDeniedEventHandler

    ''' <summary>
    ''' When True, AddObjectToInitOnLoad and RemoveObjectFromInitOnFormLoad do nothing. The pre-init
    ''' list is not affected by this flag.
    ''' </summary>
    Private _IgnoreObjectInitializationOrders As Boolean = False
    ''' <summary>
    ''' Every business object registered with the form. The All and NotAll include options draw from
    ''' it, while OnFormClosing and RefreshBusinessObjects walk all of it regardless of the include
    ''' settings.
    ''' </summary>
    Private _BusinessObjects As BusinessObjectCollection = New BusinessObjectCollection
    Private _FocusControlOnEdit As Control = Nothing
    Private _FocusControlOnAdd As Control = Nothing
    ''' <summary>
    ''' Set by the first AddBusinessObject call or through the property, and reset to Nothing when
    ''' that object is removed. It drives the PrimaryOnly include option and decides which delete
    ''' and broken-rule events the form reacts to.
    ''' </summary>
    Private _PrimaryBusinessObject As BusinessLayer = Nothing
    Private _UseErrorProvider As Boolean = True
    Private _ErrorProviderIcon As System.Drawing.Icon
    ''' <summary>
    ''' These error provider settings live on the form. They are copied onto the ErrorProvider when
    ''' it is created, and SetErrorProvider copies them again on each call. Alignment and padding
    ''' are applied per control, and only inside SetErrorProvider.
    ''' </summary>
    Private _ErrorProviderIconAlignment As System.Windows.Forms.ErrorIconAlignment = System.Windows.Forms.ErrorIconAlignment.MiddleRight
    Private _ErrorProviderBlinkRate As Integer = 150
    Private _ErrorProviderBlinkStyle As System.Windows.Forms.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
    Private _ErrorProviderIconPadding As Integer = -9
    ''' <summary>
    ''' Created lazily by whichever of ErrorProviderInstance, GetErrorProvider or SetErrorProvider
    ''' runs first. ClearErrorProvider does nothing while it is still Nothing.
    ''' </summary>
    Private _ErrorProvider As ErrorProvider
    ''' <summary>
    ''' Each display string is a Text and Key pair. The Text field starts as
    ''' Localization.RetrieveTextValue of the default key and an English literal. A non-blank Key
    ''' makes the private getter pass that key, together with the Text, to
    ''' Localization.RetrieveTextValue at run time.
    ''' </summary>
    Private _ErrorProviderRequiredFieldDescText As String = Localization.RetrieveTextValue(EPRFD_DEFAULT, "This field requires entry.")
    Private _ErrorProviderRequiredFieldDescKey As String = ""
    Private _AutoShowBrokenRulesAlert As Boolean = True
    Private _BrokenRulesAlertTitleText As String = Localization.RetrieveTextValue(BRAT_DEFAULT, "Broken Rules Exist")
    Private _BrokenRulesAlertTitleKey As String = ""
    Private _BrokenRulesAlertTextText As String = Localization.RetrieveTextValue(BRAM_DEFAULT, "There are {0} broken rules that need to be corrected.")
    Private _BrokenRulesAlertTextKey As String = ""
    Private _BrokenRulesAlertTextMoreThanOneRowText As String = Localization.RetrieveTextValue(BRAMMTOR_DEFAULT, "There are {0} broken rules that need to be corrected on the current record, and there are {1} broken rules on additional records.")
    Private _BrokenRulesAlertTextMoreThanOneRowKey As String = ""
    Private _AutoShowDeleteConfirmation As Boolean = True
    Private _AutoDeleteTitleText As String = Localization.RetrieveTextValue(ADT_DEFAULT, "Delete Record?")
    Private _AutoDeleteTitleKey As String = ""
    Private _AutoDeleteMessageText As String = Localization.RetrieveTextValue(ADM_DEFAULT, "Are you sure you wish to delete the current record?")
    Private _AutoDeleteMessageKey As String = ""
    Private _AutoShowSaveChangesMessage As Boolean = True
    Private _AutoSaveChangesTitleText As String = Localization.RetrieveTextValue(ASCT_DEFAULT, "Save Changes?")
    Private _AutoSaveChangesTitleKey As String = ""
    Private _AutoSaveChangesMessageText As String = Localization.RetrieveTextValue(ASCM_DEFAULT, "Do you want to save changes?")
    Private _AutoSaveChangesMessageKey As String = ""
    Private _AutoHandleCollisions As Boolean = True
    Private _AutoShowSavingErrors As Boolean = True
    Private _AutoShowSecurityDenied As Boolean = True
    ''' <summary>
    ''' Set by SetVisibleCore when the view security check is not granted. After that,
    ''' SetVisibleCore no longer shows the form and OnShown closes it.
    ''' </summary>
    Private _FormAborted As Boolean = False
    ''' <summary>
    ''' Read when a business object's handlers are added and read again when they are removed. It
    ''' decides whether that object's BusinessRulesChecked event is relayed to this form's alert.
    ''' </summary>
    Private _IsChildForm As Boolean = False
    Private _MouseLocation As New System.Drawing.Point(0, 0)
    ''' <summary>
    ''' Objects registered to be initialized during OnLoad. InitializeFormLoadObjects sorts each
    ''' list by load priority and processes the pre-init list before this one.
    ''' </summary>
    Private _ObjectsToInitOnLoad As New List(Of IInitOnFormLoad)
    Private _ObjectsToPreInitOnLoad As New List(Of IPreInitOnFormLoad)
    Private _RegistryStore As New Win32.RegistryRepository
    Private _RememberFormLocation As Boolean = True
    Private _RememberFormMaximizedState As Boolean = True
    Private _RememberFormSize As Boolean = True
    ''' <summary>
    ''' Makes the view security check in SetVisibleCore run once per form instance, on the first
    ''' show request that completes without an exception.
    ''' </summary>
    Private _SecurityChecked As Boolean = False
    Private _ViewSecurityKey As String = String.Empty
    ''' <summary>
    ''' The include defaults are PrimaryOnly for every operation except Save, which is All. The
    ''' ShouldSerialize and Reset methods for these properties encode the same defaults, so both
    ''' must change together.
    ''' </summary>
    Private _IncludeInFormAddType As Business.IncludeInFormTypeOptions = Business.IncludeInFormTypeOptions.PrimaryOnly
    Private _IncludeInFormDeleteType As Business.IncludeInFormTypeOptions = Business.IncludeInFormTypeOptions.PrimaryOnly
    Private _IncludeInFormEditType As Business.IncludeInFormTypeOptions = Business.IncludeInFormTypeOptions.PrimaryOnly
    Private _IncludeInFormNavigateType As Business.IncludeInFormTypeOptions = Business.IncludeInFormTypeOptions.PrimaryOnly
    Private _IncludeInFormSaveType As Business.IncludeInFormTypeOptions = Business.IncludeInFormTypeOptions.All
    Private _IncludeInFormUndoType As Business.IncludeInFormTypeOptions = Business.IncludeInFormTypeOptions.PrimaryOnly
#End Region

#Region " Constructors, Destructors, and Initializers "

    ''' <summary>
    ''' Plain events that are raised only inside the private Invoke helpers below. Form code raises
    ''' them through the Raise*Event helpers, which marshal to the UI thread when needed.
    ''' </summary>
    Public Event BeforeSave(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
    Public Event AfterSave(ByVal e As Data.AfterSaveUndoByFormEventArgs)
    Public Event BeforeUndo(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
    Public Event AfterUndo(ByVal e As Data.AfterSaveUndoByFormEventArgs)
    Public Event BusinessRulesChecked(ByVal e As BusinessRulesCheckedEventArgs)
    Public Event BeforeDelete(ByVal e As BeforeDeleteEventArgs)
    Public Event UnsavedChangesExist(ByVal e As UnsavedChangesExistEventArgs)
    Public Event AfterDelete(ByVal e As AfterDeleteEventArgs)
    Public Event ErrorSaving(ByVal e As ErrorSavingByFormEventArgs)

    ''' <summary>
    ''' When called off the UI thread, the RaiseEvent block marshals through Control.Invoke. Invoke
    ''' is synchronous, so the caller waits until every handler has run. Handlers receive a
    ''' form-wide state built from EditingState, not the business object's own args.
    ''' </summary>
    Public Custom Event FormEditingStateChanged As FormEditingStateChangedEventHandler
        AddHandler(ByVal value As FormEditingStateChangedEventHandler)
            _Handler_FormEditingStateChanged = DirectCast([Delegate].Combine(_Handler_FormEditingStateChanged, value), FormEditingStateChangedEventHandler)
        End AddHandler
        RemoveHandler(ByVal value As FormEditingStateChangedEventHandler)
            _Handler_FormEditingStateChanged = DirectCast([Delegate].Remove(_Handler_FormEditingStateChanged, value), FormEditingStateChangedEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal e As EditingStateChangedEventArgs)
            If _Handler_FormEditingStateChanged IsNot Nothing Then
                ' InvokeRequired is False on the thread that created the form's handle, so in the
                ' usual UI-thread case the multicast delegate is called directly.
                If Me.InvokeRequired Then
                    Me.Invoke(_Handler_FormEditingStateChanged, New Object() {e})
                Else
                    _Handler_FormEditingStateChanged.Invoke(e)
                End If
            End If
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised by Navigate with a position computed there, and by HandleBONavigated with the
    ''' business object's args passed through unchanged. It is marshalled the same way as
    ''' FormEditingStateChanged.
    ''' </summary>
    Public Custom Event FormNavigated As FormNavigatedEventHandler
        AddHandler(ByVal value As FormNavigatedEventHandler)
            _Handler_FormNavigated = DirectCast([Delegate].Combine(_Handler_FormNavigated, value), FormNavigatedEventHandler)
        End AddHandler
        RemoveHandler(ByVal value As FormNavigatedEventHandler)
            _Handler_FormNavigated = DirectCast([Delegate].Remove(_Handler_FormNavigated, value), FormNavigatedEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal e As NavigatedEventArgs)
            If _Handler_FormNavigated IsNot Nothing Then
                If Me.InvokeRequired Then
                    Me.Invoke(_Handler_FormNavigated, New Object() {e})
                Else
                    _Handler_FormNavigated.Invoke(e)
                End If
            End If
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Unlike the other custom events, this one makes no InvokeRequired check. Its handlers run on
    ''' whatever thread HandleBOConcurrencyException is called on.
    ''' </summary>
    Public Custom Event ConcurrencyException As ConcurrencyExceptionEventHandler
        AddHandler(ByVal value As ConcurrencyExceptionEventHandler)
            _Handler_ConcurrencyException = DirectCast([Delegate].Combine(_Handler_ConcurrencyException, value), ConcurrencyExceptionEventHandler)
        End AddHandler
        RemoveHandler(ByVal value As ConcurrencyExceptionEventHandler)
            _Handler_ConcurrencyException = DirectCast([Delegate].Remove(_Handler_ConcurrencyException, value), ConcurrencyExceptionEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal e As Data.ConcurrencyExceptionEventArgs)
            If _Handler_ConcurrencyException IsNot Nothing Then
                _Handler_ConcurrencyException.Invoke(e)
            End If
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Each Invoke helper exists so that a delegate bound to it can be handed to Control.Invoke; it
    ''' raises its plain event on the current thread. SecurityCritical marks the method as critical
    ''' code under the .NET security transparency model.
    ''' </summary>
    <System.Security.SecurityCritical()> _
    Private Sub InvokeErrorSaving(ByVal e As ErrorSavingByFormEventArgs)
        RaiseEvent ErrorSaving(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeAfterDelete(ByVal e As AfterDeleteEventArgs)
        RaiseEvent AfterDelete(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeBeforeDelete(ByVal e As BeforeDeleteEventArgs)
        RaiseEvent BeforeDelete(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeBeforeSave(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
        RaiseEvent BeforeSave(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeAfterSave(ByVal e As Data.AfterSaveUndoByFormEventArgs)
        RaiseEvent AfterSave(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeBeforeUndo(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
        RaiseEvent BeforeUndo(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeAfterUndo(ByVal e As Data.AfterSaveUndoByFormEventArgs)
        RaiseEvent AfterUndo(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeBusinessRulesChecked(ByVal e As BusinessRulesCheckedEventArgs)
        RaiseEvent BusinessRulesChecked(e)
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub InvokeUnsavedChangesExist(ByVal e As UnsavedChangesExistEventArgs)
        RaiseEvent UnsavedChangesExist(e)
    End Sub

    ''' <summary>
    ''' Each Raise helper runs its Invoke helper on the UI thread, either directly or through
    ''' Control.Invoke. Invoke waits and passes the same args object, so callers can read results
    ''' that handlers set. Save reads BeforeSaveArgs.Cancel this way, and OnFormClosing reads
    ''' ExitStatus.
    ''' </summary>
    <System.Security.SecurityCritical()> _
    Private Sub RaiseErrorSavingEvent(ByVal e As ErrorSavingByFormEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New ErrorSaving_Delegate(AddressOf InvokeErrorSaving), New Object() {e})
        Else
            InvokeErrorSaving(e)
        End If
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub RaiseAfterDeleteEvent(ByVal e As AfterDeleteEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New AfterDelete_Delegate(AddressOf InvokeAfterDelete), New Object() {e})
        Else
            InvokeAfterDelete(e)
        End If
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub RaiseBeforeDeleteEvent(ByVal e As BeforeDeleteEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New BeforeDelete_Delegate(AddressOf InvokeBeforeDelete), New Object() {e})
        Else
            InvokeBeforeDelete(e)
        End If
    End Sub

    ''' <summary>
    ''' Save reads Cancel from these args right after this returns. A handler can cancel the whole
    ''' save by setting it, and then no business object is written.
    ''' </summary>
    <System.Security.SecurityCritical()> _
    Private Sub RaiseBeforeSaveEvent(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New BeforeSave_Delegate(AddressOf InvokeBeforeSave), New Object() {e})
        Else
            InvokeBeforeSave(e)
        End If
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub RaiseAfterSaveEvent(ByVal e As Data.AfterSaveUndoByFormEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New AfterSave_Delegate(AddressOf InvokeAfterSave), New Object() {e})
        Else
            InvokeAfterSave(e)
        End If
    End Sub

    ''' <summary>
    ''' Undo reads Cancel from these args after this returns. A cancelled undo returns
    ''' SaveUndoResult.Cancel and touches no business object.
    ''' </summary>
    <System.Security.SecurityCritical()> _
    Private Sub RaiseBeforeUndoEvent(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New BeforeUndo_Delegate(AddressOf InvokeBeforeUndo), New Object() {e})
        Else
            InvokeBeforeUndo(e)
        End If
    End Sub

    <System.Security.SecurityCritical()> _
    Private Sub RaiseAfterUndoEvent(ByVal e As Data.AfterSaveUndoByFormEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New AfterUndo_Delegate(AddressOf InvokeAfterUndo), New Object() {e})
        Else
            InvokeAfterUndo(e)
        End If
    End Sub

    ''' <summary>
    ''' Handled by this form's own BaseForm_BusinessRulesChecked through its Handles clause, which
    ''' shows the broken-rules alert. Outside subscribers also receive it and may set
    ''' IgnoreRulesAndForceSave.
    ''' </summary>
    <System.Security.SecurityCritical()> _
    Private Sub RaiseBusinessRulesCheckedEvent(ByVal e As BusinessRulesCheckedEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New BusinessRulesChecked_Delegate(AddressOf InvokeBusinessRulesChecked), New Object() {e})
        Else
            InvokeBusinessRulesChecked(e)
        End If
    End Sub

    ''' <summary>
    ''' Raised by OnFormClosing only when some business object is dirty. The form's own handler,
    ''' BaseForm_UnsavedChangesExist, asks the user and sets ExitStatus on the shared args.
    ''' </summary>
    <System.Security.SecurityCritical()> _
    Private Sub RaiseUnsavedChangesExistEvent(ByVal e As UnsavedChangesExistEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New UnsavedChangesExist_Delegate(AddressOf InvokeUnsavedChangesExist), New Object() {e})
        Else
            InvokeUnsavedChangesExist(e)
        End If
    End Sub

    ''' <summary>
    ''' Raised from SetVisibleCore through OnCheckSecurity before the form first becomes visible.
    ''' Handlers decide by filling PermissionInfo on the args, which SetVisibleCore then reads. The
    ''' first subscriber is stored as it is, and later ones are combined with it.
    ''' </summary>
    <Category("StrataFrame: Events"), Description("here")> _
    Public Custom Event CheckSecurity As CheckSecurityEventHandler
        AddHandler(ByVal value As CheckSecurityEventHandler)
            If _Handler_CheckSecurity IsNot Nothing Then
                _Handler_CheckSecurity = DirectCast([Delegate].Combine(_Handler_CheckSecurity, value), CheckSecurityEventHandler)
            Else
                _Handler_CheckSecurity = value
            End If
        End AddHandler
        RemoveHandler(ByVal value As CheckSecurityEventHandler)
            ' Removal is skipped while there is no subscriber. Removing the last handler leaves
            ' the field Nothing, so RaiseEvent then does nothing.
            If _Handler_CheckSecurity IsNot Nothing Then
                _Handler_CheckSecurity = DirectCast([Delegate].Remove(_Handler_CheckSecurity, value), CheckSecurityEventHandler)
            End If
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CheckSecurityEventArgs)
            If _Handler_CheckSecurity IsNot Nothing Then
                If Me.InvokeRequired Then
                    Me.Invoke(_Handler_CheckSecurity, New Object() {sender, e})
                Else
                    _Handler_CheckSecurity.Invoke(sender, e)
                End If
            End If
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Overridable hook that lets a derived form run its own permission logic before, after or
    ''' instead of raising CheckSecurity. SetVisibleCore passes it args built from ViewSecurityKey.
    ''' </summary>
    Protected Overridable Sub OnCheckSecurity(ByVal e As CheckSecurityEventArgs)
        RaiseEvent CheckSecurity(Me, e)
    End Sub

    ''' <summary>
    ''' Raised only when the form's own view check is denied. Denials relayed from business objects
    ''' go through OnSecurityDenied with ShouldRaiseEvent False and never reach these subscribers.
    ''' </summary>
    <Category("StrataFrame: Events"), Description("here")> _
    Public Custom Event SecurityDenied As SecurityDeniedEventHandler
        AddHandler(ByVal value As SecurityDeniedEventHandler)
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
            If _Handler_SecurityDenied IsNot Nothing Then
                If Me.InvokeRequired Then
                    Me.Invoke(_Handler_SecurityDenied, New Object() {sender, e})
                Else
                    _Handler_SecurityDenied.Invoke(sender, e)
                End If
            End If
        End RaiseEvent
    End Event

    ''' <summary>
    ''' ShouldRaiseEvent is True when called from SetVisibleCore and False when called from
    ''' HandleSecurityDenied. The form event therefore fires only for the view check, while the
    ''' automatic message below can appear for either source.
    ''' </summary>
    Protected Overridable Sub OnSecurityDenied(ByVal e As SecurityDeniedEventArgs, ByVal ShouldRaiseEvent As Boolean)
        If ShouldRaiseEvent Then
            RaiseEvent SecurityDenied(Me, e)
        End If

        If _AutoShowSecurityDenied Then
            ' Only Deny produces a message; any other non-Grant action shows nothing here.
            ' FailSilently and FailWithLogging show nothing either, as on the business object.
            Select Case e.PermissionInfo.Action
                Case Security.PermissionAction.Deny
                    Select Case e.PermissionInfo.DenyAction
                        Case Security.DeniedActions.FailSilently, Security.DeniedActions.FailWithLogging
                            ' No message.
                        Case Security.DeniedActions.FailWithCustomMessage
                            ' An empty custom message falls back to the default blocked message,
                            ' so the user still sees some text.
                            If String.IsNullOrEmpty(e.PermissionInfo.BlockedMessageOrKey) Then
                                Messaging.MessageForm.ShowMessage(Security.SecurityBasics.DefaultBlockedMsg)
                            Else
                                Messaging.MessageForm.ShowMessage(e.PermissionInfo.BlockedMessageOrKey)
                            End If
                        Case Security.DeniedActions.FailWithCustomMessageKey
                            ' The key variant uses the same fallback: an empty key shows the
                            ' default blocked message key.
                            If String.IsNullOrEmpty(e.PermissionInfo.BlockedMessageOrKey) Then
                                Messaging.MessageForm.ShowMessageByKey(Security.SecurityBasics.DefaultBlockedMsgKey)
                            Else
                                Messaging.MessageForm.ShowMessageByKey(e.PermissionInfo.BlockedMessageOrKey)
                            End If
                    End Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Resolves the current text for one Text and Key pair. In design mode, a non-blank key yields
    ''' the CANNOT_EVALUATE placeholder; otherwise the stored text is returned. At run time, the key
    ''' and text are both passed to Localization.RetrieveTextValue. Example: key "Req" with text
    ''' "Required" gives the placeholder in the designer and the lookup result at run time.
    ''' </summary>
    Private ReadOnly Property _ErrorProviderRequiredFieldDesc() As String
        Get
            If DesignMode Then
                ' Trim makes a key of only spaces count as unset in the designer. At run time the
                ' untrimmed key is still passed to the lookup.
                If _ErrorProviderRequiredFieldDescKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _ErrorProviderRequiredFieldDescText
                End If
            Else
                Return Localization.RetrieveTextValue(_ErrorProviderRequiredFieldDescKey, _ErrorProviderRequiredFieldDescText)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Title of the delete confirmation shown by HandleBOBeforeDelete. It follows the same
    ''' design-time and run-time rules as the getter above.
    ''' </summary>
    Private ReadOnly Property _AutoDeleteTitle() As String
        Get
            If DesignMode Then
                If _AutoDeleteTitleKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _AutoDeleteTitleText
                End If
            Else
                Return Localization.RetrieveTextValue(_AutoDeleteTitleKey, _AutoDeleteTitleText)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Body of the delete confirmation shown by HandleBOBeforeDelete.
    ''' </summary>
    Private ReadOnly Property _AutoDeleteMessage() As String
        Get
            If DesignMode Then
                If _AutoDeleteMessageKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _AutoDeleteMessageText
                End If
            Else
                Return Localization.RetrieveTextValue(_AutoDeleteMessageKey, _AutoDeleteMessageText)
            End If
        End Get
    End Property

    ''' <summary>
    ''' This getter supplies the title, and the next one the body, of the prompt that
    ''' BaseForm_UnsavedChangesExist shows when the form closes with dirty business objects.
    ''' </summary>
    Private ReadOnly Property _AutoSaveChangesTitle() As String
        Get
            If DesignMode Then
                If _AutoSaveChangesTitleKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _AutoSaveChangesTitleText
                End If
            Else
                Return Localization.RetrieveTextValue(_AutoSaveChangesTitleKey, _AutoSaveChangesTitleText)
            End If
        End Get
    End Property

    Private ReadOnly Property _AutoSaveChangesMessage() As String
        Get
            If DesignMode Then
                If _AutoSaveChangesMessageKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _AutoSaveChangesMessageText
                End If
            Else
                Return Localization.RetrieveTextValue(_AutoSaveChangesMessageKey, _AutoSaveChangesMessageText)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Broken-rule alert strings read by BaseForm_BusinessRulesChecked. The two text getters below
    ''' return format strings that receive the rule counts.
    ''' </summary>
    Private ReadOnly Property _BrokenRulesAlertTitle() As String
        Get
            If DesignMode Then
                If _BrokenRulesAlertTitleKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _BrokenRulesAlertTitleText
                End If
            Else
                Return Localization.RetrieveTextValue(_BrokenRulesAlertTitleKey, _BrokenRulesAlertTitleText)
            End If
        End Get
    End Property

    Private ReadOnly Property _BrokenRulesAlertText() As String
        Get
            If DesignMode Then
                If _BrokenRulesAlertTextKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _BrokenRulesAlertTextText
                End If
            Else
                Return Localization.RetrieveTextValue(_BrokenRulesAlertTextKey, _BrokenRulesAlertTextText)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Text used when broken rules also exist on rows other than the current one.
    ''' BaseForm_BusinessRulesChecked chooses it when the additional-row count is above zero.
    ''' </summary>
    Private ReadOnly Property _BrokenRulesAlertTextMoreThanOneRow() As String
        Get
            If DesignMode Then
                If _BrokenRulesAlertTextMoreThanOneRowKey.Trim.Length > 0 Then
                    Return CANNOT_EVALUATE
                Else
                    Return _BrokenRulesAlertTextMoreThanOneRowText
                End If
            Else
                Return Localization.RetrieveTextValue(_BrokenRulesAlertTextMoreThanOneRowKey, _BrokenRulesAlertTextMoreThanOneRowText)
            End If
        End Get
    End Property

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger treat the constructor as non-user code, so it does
    ''' not step into it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()

        MyBase.New()

        Try
            ' The default icon is assigned before InitializeComponent, so an ErrorProviderIcon set
            ' in the designer replaces it. If the resource cannot be loaded, the exception is
            ' swallowed and the icon stays Nothing.
            Me._ErrorProviderIcon = My.Resources.error_provider_16
        Catch
        End Try

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region


#Region " Error Properties "
    ''' <summary>
    ''' Creates the provider on first access with the form's blink and icon settings. Alignment and
    ''' padding are not applied here because they are per control; SetErrorProvider sets them.
    ''' </summary>
    Public ReadOnly Property ErrorProviderInstance() As ErrorProvider Implements IErrorProviderHost.ErrorProviderInstance
        Get
            If _ErrorProvider Is Nothing Then
                _ErrorProvider = New ErrorProvider
                _ErrorProvider.BlinkRate = _ErrorProviderBlinkRate
                _ErrorProvider.BlinkStyle = _ErrorProviderBlinkStyle
                _ErrorProvider.Icon = _ErrorProviderIcon
            End If

            Return _ErrorProvider
        End Get
    End Property
#End Region

#Region " Properties "
    ''' <summary>
    ''' The key is held by the repository object rather than by a field of the form. While it is
    ''' empty, SaveSizeAndLocation writes nothing.
    ''' </summary>
    <Category("StrataFrame: Registry"), DefaultValue(""), _
    Description("The path to the registry key where this form will store settings.")> _
    Public Property RegistryRepositoryKey() As String
        Get
            Return Me._RegistryStore.RegistryKey
        End Get
        Set(ByVal value As String)
            Me._RegistryStore.RegistryKey = value
        End Set
    End Property

    ''' <summary>
    ''' Read by both RestoreSizeAndLocation and SaveSizeAndLocation. Turning it off stops new writes
    ''' and ignores any value stored earlier, without deleting that value.
    ''' </summary>
    <Category("StrataFrame: Registry"), DefaultValue(True), _
    Description("Determines whether this form will remember its location when closed and reopened.")> _
    Public Property RememberFormLocation() As Boolean
        Get
            Return Me._RememberFormLocation
        End Get
        Set(ByVal value As Boolean)
            Me._RememberFormLocation = value
        End Set
    End Property

    <Category("StrataFrame: Registry"), DefaultValue(True), _
    Description("Determines whether this form will remember its maximized state when closed and reopened.")> _
    Public Property RememberFormMaximizedState() As Boolean
        Get
            Return Me._RememberFormMaximizedState
        End Get
        Set(ByVal value As Boolean)
            Me._RememberFormMaximizedState = value
        End Set
    End Property

    <Category("StrataFrame: Registry"), DefaultValue(True), _
    Description("Determines whether this form will remember its size when closed and reopened.")> _
    Public Property RememberFormSize() As Boolean
        Get
            Return Me._RememberFormSize
        End Get
        Set(ByVal value As Boolean)
            Me._RememberFormSize = value
        End Set
    End Property

    ''' <summary>
    ''' These include properties have no DefaultValue attribute. Instead, the designer uses the
    ''' ShouldSerialize and Reset methods further down, which treat PrimaryOnly as the default.
    ''' </summary>
    <Category("StrataFrame: Form Include"), Description("Determines what business objects will be included when Add() is called on the form.")> _
    Public Property IncludeInFormAddType() As Business.IncludeInFormTypeOptions
        Get
            Return Me._IncludeInFormAddType
        End Get
        Set(ByVal value As Business.IncludeInFormTypeOptions)
            Me._IncludeInFormAddType = value
        End Set
    End Property

    <Category("StrataFrame: Form Include"), Description("Determines what business objects will be included when Delete() is called on the form.")> _
    Public Property IncludeInFormDeleteType() As Business.IncludeInFormTypeOptions
        Get
            Return Me._IncludeInFormDeleteType
        End Get
        Set(ByVal value As Business.IncludeInFormTypeOptions)
            Me._IncludeInFormDeleteType = value
        End Set
    End Property

    <Category("StrataFrame: Form Include"), Description("Determines what business objects will be included when Edit() is called on the form.")> _
    Public Property IncludeInFormEditType() As Business.IncludeInFormTypeOptions
        Get
            Return Me._IncludeInFormEditType
        End Get
        Set(ByVal value As Business.IncludeInFormTypeOptions)
            Me._IncludeInFormEditType = value
        End Set
    End Property

    <Category("StrataFrame: Form Include"), Description("Determines what business objects will be included when a Navigate() is called on the form.")> _
    Public Property IncludeInFormNavigateType() As Business.IncludeInFormTypeOptions
        Get
            Return Me._IncludeInFormNavigateType
        End Get
        Set(ByVal value As Business.IncludeInFormTypeOptions)
            Me._IncludeInFormNavigateType = value
        End Set
    End Property

    ''' <summary>
    ''' Save defaults to All, unlike the other operations. Unless this is changed, a form-level Save
    ''' writes every registered business object.
    ''' </summary>
    <Category("StrataFrame: Form Include"), Description("Determines what business objects will be included when Save() is called on the form.")> _
    Public Property IncludeInFormSaveType() As Business.IncludeInFormTypeOptions
        Get
            Return Me._IncludeInFormSaveType
        End Get
        Set(ByVal value As Business.IncludeInFormTypeOptions)
            Me._IncludeInFormSaveType = value
        End Set
    End Property

    <Category("StrataFrame: Form Include"), Description("Determines what business objects will be included when Undo() is called on the form.")> _
    Public Property IncludeInFormUndoType() As Business.IncludeInFormTypeOptions
        Get
            Return Me._IncludeInFormUndoType
        End Get
        Set(ByVal value As Business.IncludeInFormTypeOptions)
            Me._IncludeInFormUndoType = value
        End Set
    End Property

    Public Property UseErrorProvider() As Boolean Implements IErrorProviderHost.UseErrorProvider
        Get
            Return _UseErrorProvider
        End Get
        Set(ByVal Value As Boolean)
            _UseErrorProvider = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the CheckSecurityEventArgs in SetVisibleCore. The check runs only once, so
    ''' changing the key after the form has first been shown has no effect.
    ''' </summary>
    <Category("StrataFrame: Security"), DefaultValue(""), _
    Description("The permission key used to determine whether the current user has permission to open this form."), _
    Editor("VelmeNex.StrataFrame.Extensibility.SecurityKeyTypeEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property ViewSecurityKey() As String
        Get
            Return Me._ViewSecurityKey
        End Get
        Set(ByVal value As String)
            Me._ViewSecurityKey = value
        End Set
    End Property

    Public Property ErrorProviderIcon() As System.Drawing.Icon Implements IErrorProviderHost.ErrorProviderIcon
        Get
            Return _ErrorProviderIcon
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            _ErrorProviderIcon = Value
        End Set
    End Property

    Public Property ErrorProviderIconAlignment() As System.Windows.Forms.ErrorIconAlignment Implements IErrorProviderHost.ErrorProviderIconAlignment
        Get
            Return _ErrorProviderIconAlignment
        End Get
        Set(ByVal Value As System.Windows.Forms.ErrorIconAlignment)
            _ErrorProviderIconAlignment = Value
        End Set
    End Property

    <Category("StrataFrame: Error Provider"), [Browsable](True), _
    Description("The rate at which the error provider icon will blink (in milliseconds)."), _
    DefaultValue(150)> _
    Public Property ErrorProviderBlinkRate() As Integer Implements IErrorProviderHost.ErrorProviderBlinkRate
        Get
            Return _ErrorProviderBlinkRate
        End Get
        Set(ByVal Value As Integer)
            _ErrorProviderBlinkRate = Value
        End Set
    End Property

    Public Property ErrorProviderBlinkStyle() As System.Windows.Forms.ErrorBlinkStyle Implements IErrorProviderHost.ErrorProviderBlinkStyle
        Get
            Return _ErrorProviderBlinkStyle
        End Get
        Set(ByVal Value As System.Windows.Forms.ErrorBlinkStyle)
            _ErrorProviderBlinkStyle = Value
        End Set
    End Property

    Public Property ErrorProviderIconPadding() As Integer Implements IErrorProviderHost.ErrorProviderIconPadding
        Get
            Return _ErrorProviderIconPadding
        End Get
        Set(ByVal Value As Integer)
            _ErrorProviderIconPadding = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores only the literal text. When the key is set, the getter may instead return
    ''' a localized value or the design-time placeholder, so reading back after a set need not
    ''' return what was set.
    ''' </summary>
    Public Overridable Property ErrorProviderRequiredFieldDesc() As String Implements IErrorProviderHost.ErrorProviderRequiredFieldDesc
        Get
            Return _ErrorProviderRequiredFieldDesc
        End Get
        Set(ByVal Value As String)
            _ErrorProviderRequiredFieldDescText = Value
        End Set
    End Property

    ''' <summary>
    ''' The designer calls this through the ShouldSerialize naming pattern. It returns False when a
    ''' key is set and the placeholder would be written, or when the value equals the localized
    ''' default; otherwise it returns True. Example: with the key blank and the text changed to
    ''' "Needed", it returns True.
    ''' </summary>
    Private Function ShouldSerializeErrorProviderRequiredFieldDesc() As Boolean
        If _ErrorProviderRequiredFieldDescKey.Trim.Length > 0 AndAlso _ErrorProviderRequiredFieldDesc.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _ErrorProviderRequiredFieldDesc.Equals(Localization.RetrieveTextValue(EPRFD_DEFAULT, "This field requires entry.")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    ''' <summary>
    ''' The designer's Reset command invokes this through the naming pattern. It restores the
    ''' localized default text and leaves the key unchanged.
    ''' </summary>
    Private Sub ResetErrorProviderRequiredFieldDesc()
        _ErrorProviderRequiredFieldDescText = Localization.RetrieveTextValue(EPRFD_DEFAULT, "This field requires entry.")
    End Sub

    <Category("StrataFrame: Error Provider"), [Browsable](True), _
    Description("The key used to retrieve the ErroProviderRequiredFieldsDesc from the localization database (This property overrides the ErrorProviderRequiredFieldsDesc property.)"), _
    DefaultValue("")> _
    Public Overridable Property ErrorProviderRequiredFieldDescKey() As String
        Get
            Return _ErrorProviderRequiredFieldDescKey
        End Get
        Set(ByVal Value As String)
            _ErrorProviderRequiredFieldDescKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Its value when AddBusinessObject runs decides whether BusinessRulesChecked is subscribed,
    ''' and its value at removal decides whether it is unsubscribed. Set it before business objects
    ''' are registered and keep it unchanged.
    ''' </summary>
    <Category("StrataFrame: Framework"), Description("Determines if the form is a child form.  When set to true, the business layer knows how to interact with form level events.  For example, setting this property and calling the CheckRulesOnRow() method on a business object will allow the error window to display."), _
    DefaultValue(False)> _
    Public Property IsChildForm() As Boolean
        Get
            Return Me._IsChildForm
        End Get
        Set(ByVal Value As Boolean)
            Me._IsChildForm = Value
        End Set
    End Property

    ''' <summary>
    ''' Public, non-serialized view of the protected DesignMode flag, for code outside the form.
    ''' </summary>
    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property InDesignMode() As Boolean
        Get
            Return Me.DesignMode
        End Get
    End Property
    ''' <summary>
    ''' Read by BaseForm_ErrorSaving. When False, ErrorSaving still fires but no dialog is shown.
    ''' </summary>
    <Category("StrataFrame: User Interface Automation"), _
    Description("Determines whether or not the form will automatically show an error message when an exception is encountered while trying to save the business objects on the form."), _
    DefaultValue(True)> _
    Public Property AutoShowSavingErrors() As Boolean
        Get
            Return _AutoShowSavingErrors
        End Get
        Set(ByVal value As Boolean)
            _AutoShowSavingErrors = value
        End Set
    End Property
    ''' <summary>
    ''' Read by OnSecurityDenied, both for the form's own view check and for denials relayed from
    ''' business objects.
    ''' </summary>
    <Category("StrataFrame: User Interface Automation"), _
    Description("Determines whether the form should automatically show messages due to security being denied to the current user."), _
    DefaultValue(True)> _
    Public Property AutoShowSecurityDenied() As Boolean
        Get
            Return _AutoShowSecurityDenied
        End Get
        Set(ByVal value As Boolean)
            _AutoShowSecurityDenied = value
        End Set
    End Property
    <Category("StrataFrame: User Interface Automation"), _
    Description("Determines whether or not the form will automatically handle soft collisions by prompting the user to select the appropriate values."), _
    DefaultValue(True)> _
    Public Property AutoHandleCollisions() As Boolean
        Get
            Return Me._AutoHandleCollisions
        End Get
        Set(ByVal Value As Boolean)
            Me._AutoHandleCollisions = Value
        End Set
    End Property
    ''' <summary>
    ''' Read by HandleBOBeforeDelete. It asks for confirmation on the BeforeDelete of every business
    ''' object whose handlers are relayed, not only the primary one.
    ''' </summary>
    <Category("StrataFrame: User Interface Automation"), _
    Description("Determines if a generic message will be displayed for a deletion confirmation rather than a user specified message captured in the BeforeDelete Event."), _
    DefaultValue(True)> _
    Public Property AutoShowDeleteConfirmation() As Boolean
        Get
            Return _AutoShowDeleteConfirmation
        End Get
        Set(ByVal Value As Boolean)
            _AutoShowDeleteConfirmation = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this stores only the literal text. If AutoDeleteTitleKey is non-blank, the key still
    ''' decides the text at run time.
    ''' </summary>
    <Category("StrataFrame: User Interface Automation"), _
    Description("The title for the delete confirmation when AutoShowDeleteConfirmation is set to True.")> _
    Public Property AutoDeleteTitle() As String
        Get
            Return _AutoDeleteTitle
        End Get
        Set(ByVal Value As String)
            _AutoDeleteTitleText = Value
        End Set
    End Property

    <Category("StrataFrame: User Interface Automation"), _
    DefaultValue(""), _
    Description("The key used to pull the title for the auto delete title from the localization database (This property will override the AutoDeleteTitle property.)")> _
    Public Property AutoDeleteTitleKey() As String
        Get
            Return _AutoDeleteTitleKey
        End Get
        Set(ByVal Value As String)
            _AutoDeleteTitleKey = Value
        End Set
    End Property
    <Category("StrataFrame: User Interface Automation"), _
    Description("The message body for the delete confirmation when AutoShowDeleteConfirmation is set to True.")> _
    Public Property AutoDeleteMessage() As String
        Get
            Return _AutoDeleteMessage
        End Get
        Set(ByVal Value As String)
            _AutoDeleteMessageText = Value
        End Set
    End Property

    <Category("StrataFrame: User Interface Automation"), _
    DefaultValue(""), _
    Description("The key used to pull the title for the auto delete message from the localization database (This will override the AutoDeleteMessage property.)")> _
    Public Property AutoDeleteMessageKey() As String
        Get
            Return _AutoDeleteMessageKey
        End Get
        Set(ByVal Value As String)
            _AutoDeleteMessageKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by BaseForm_UnsavedChangesExist. When False, no prompt is shown, and the outcome
    ''' depends on what other UnsavedChangesExist handlers put into ExitStatus.
    ''' </summary>
    <Category("StrataFrame: User Interface Automation"), _
    DefaultValue(True), _
    Description("Determines if a generic message will be displayed if changes exist that need to be saved back to the server rather than a user specified message captured in the BeforeDelete Event.")> _
    Public Property AutoShowSaveChangesMessage() As Boolean
        Get
            Return _AutoShowSaveChangesMessage
        End Get
        Set(ByVal Value As Boolean)
            _AutoShowSaveChangesMessage = Value
        End Set
    End Property
    <Category("StrataFrame: User Interface Automation"), _
    Description("The title for the save changes message if AutoShowSaveChangesMessage is set to true.")> _
    Public Property AutoSaveChangesTitle() As String
        Get
            Return _AutoSaveChangesTitle
        End Get
        Set(ByVal Value As String)
            _AutoSaveChangesTitleText = Value
        End Set
    End Property
    <Category("StrataFrame: User Interface Automation"), _
    DefaultValue(""), _
    Description("The key used to retrieve the AutoSaveChangesTitle from the localization database (This property overrides the AutoSaveChangesTitle property.)")> _
    Public Property AutoSaveChangesTitleKey() As String
        Get
            Return _AutoSaveChangesTitleKey
        End Get
        Set(ByVal Value As String)
            _AutoSaveChangesTitleKey = Value
        End Set
    End Property
    <Category("StrataFrame: User Interface Automation"), _
    Description("The message body for the save changes message if the AutoShowSaveChangesMessage is set to true.")> _
    Public Property AutoSaveChangesMessage() As String
        Get
            Return _AutoSaveChangesMessage
        End Get
        Set(ByVal Value As String)
            _AutoSaveChangesMessageText = Value
        End Set
    End Property
    <Category("StrataFrame: User Interface Automation"), _
    DefaultValue(""), _
    Description("The key used to retrieve the AutoSaveChangesMessage from the localization database (This property overrides the AutoSaveChangesMessage property.)")> _
    Public Property AutoSaveChangesMessageKey() As String
        Get
            Return _AutoSaveChangesMessageKey
        End Get
        Set(ByVal Value As String)
            _AutoSaveChangesMessageKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live collection. Adding to it directly skips the primary-object assignment and
    ''' the handler wiring that AddBusinessObject performs.
    ''' </summary>
    <Browsable(False), Description("Collection of business objects that reside on the form."), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property BusinessObjects() As BusinessObjectCollection
        Get
            Return _BusinessObjects
        End Get
    End Property
    ''' <summary>
    ''' Setting this does not add the object to BusinessObjects or wire its events, but the
    ''' PrimaryOnly option will still target it.
    ''' </summary>
    <Category("StrataFrame: Framework"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
    Description("The primary business object for the form.")> _
    Public Property PrimaryBusinessObject() As BusinessLayer
        Get
            Return _PrimaryBusinessObject
        End Get
        Set(ByVal Value As BusinessLayer)
            _PrimaryBusinessObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Edit focuses this control after the business objects enter edit mode, selecting any
    ''' enclosing tab pages first.
    ''' </summary>
    <Category("StrataFrame: Framework"), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
     Description("The control that will receive focus when the form begins editing a business object"), _
     Editor("VelmeNex.StrataFrame.Extensibility.OnFocusEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property FocusControlOnEdit() As System.Windows.Forms.Control
        Get
            Return _FocusControlOnEdit
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            _FocusControlOnEdit = Value
        End Set
    End Property

    ''' <summary>
    ''' Add focuses this control after the new records are created, using the same SetFocusToControl
    ''' walk as FocusControlOnEdit.
    ''' </summary>
    <Category("StrataFrame: Framework"), _
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
      Description("The control that will receive focus when a new record is added to a business object"), _
      Editor("VelmeNex.StrataFrame.Extensibility.OnFocusEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property FocusControlOnAdd() As System.Windows.Forms.Control
        Get
            Return _FocusControlOnAdd
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            _FocusControlOnAdd = Value
        End Set
    End Property

    <Category("StrataFrame: Broken Rules Handling"), _
    Description("The title displayed on the broken rules alert box if automatically shown")> _
    Public Property BrokenRulesAlertTitle() As String
        Get
            Return _BrokenRulesAlertTitle
        End Get
        Set(ByVal Value As String)
            _BrokenRulesAlertTitleText = Value
        End Set
    End Property

    <Category("StrataFrame: Broken Rules Handling"), _
    DefaultValue(""), _
    Description("The key used to retrieve the BrokenRulesAlertTitle from the localization database (This property overrides the BrokenRulesAlertTitle property.)")> _
    Public Property BrokenRulesAlertTitleKey() As String
        Get
            Return _BrokenRulesAlertTitleKey
        End Get
        Set(ByVal Value As String)
            _BrokenRulesAlertTitleKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to String.Format with the current-row, additional-row and total counts, in that
    ''' order, so the text may use {0}, {1} and {2}. An index above 2 makes String.Format throw when
    ''' the alert is shown.
    ''' </summary>
    <Category("StrataFrame: Broken Rules Handling"), _
    Description("The text dislpayed on the broken rules alert box if automatically shown.  This text is used when broken rules only exist on the current row. (Should be in the form of ""text {0} text"" if the number of broken rules should be shown in the message.)" & vbCrLf _
    & "Replacements:" & vbCrLf _
    & "{0} - Count of broken rules on the current row" & vbCrLf _
    & "{1} - Count of broken rules on all additional rows" & vbCrLf _
    & "{2} - Count of broken rules total (ie. {0} + {1} = {2})")> _
    Public Property BrokenRulesAlertText() As String
        Get
            Return _BrokenRulesAlertText
        End Get
        Set(ByVal Value As String)
            _BrokenRulesAlertTextText = Value
        End Set
    End Property

    <Category("StrataFrame: Broken Rules Handling"), _
    DefaultValue(""), _
    Description("The key used to retrieve the BrokenRulesAlertText from the localization database (This property overrides the BrokenRulesAlertText property.)")> _
    Public Property BrokenRulesAlertTextKey() As String
        Get
            Return _BrokenRulesAlertTextKey
        End Get
        Set(ByVal Value As String)
            _BrokenRulesAlertTextKey = Value
        End Set
    End Property

    <Category("StrataFrame: Broken Rules Handling"), _
    Description("The text dislpayed on the broken rules alert box if automatically shown.  This text is used when broken rules exist on more than the current row. (Should be in the form of ""text {0} text"" if the number of broken rules should be shown in the message.)" & vbCrLf _
    & "Replacements:" & vbCrLf _
    & "{0} - Count of broken rules on the current row" & vbCrLf _
    & "{1} - Count of broken rules on all additional rows" & vbCrLf _
    & "{2} - Count of broken rules total (ie. {0} + {1} = {2})")> _
    Public Property BrokenRulesAlertTextAdditionalRows() As String
        Get
            Return _BrokenRulesAlertTextMoreThanOneRow
        End Get
        Set(ByVal Value As String)
            _BrokenRulesAlertTextMoreThanOneRowText = Value
        End Set
    End Property

    <Category("StrataFrame: Broken Rules Handling"), _
  DefaultValue(""), _
  Description("The key used to retrieve the BrokenRulesAlertTextAdditionalRows from the localization database (This property overrides the BrokenRulesAlertTextAdditionalRows property.)")> _
    Public Property BrokenRulesAlertTextAdditionalRowsKey() As String
        Get
            Return _BrokenRulesAlertTextMoreThanOneRowKey
        End Get
        Set(ByVal Value As String)
            _BrokenRulesAlertTextMoreThanOneRowKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by BaseForm_BusinessRulesChecked. When False, broken rules still block Save, but no
    ''' alert appears.
    ''' </summary>
    <Category("StrataFrame: Broken Rules Handling"), _
    DefaultValue(True), _
    Description("Determines whether or not to automatically show an alert box when broken rule are found")> _
    Public Property AutoShowBrokenRulesAlert() As Boolean
        Get
            Return _AutoShowBrokenRulesAlert
        End Get
        Set(ByVal Value As Boolean)
            _AutoShowBrokenRulesAlert = Value
        End Set
    End Property

    ''' <summary>
    ''' GetEditingState recomputes this on every read; nothing is cached.
    ''' </summary>
    Public ReadOnly Property EditingState() As BusinessEditingState
        Get
            Return GetEditingState()
        End Get
    End Property

    ''' <summary>
    ''' Common method used to call the appropriate navigate on the appropriate business objects
    ''' </summary>
    ''' <param name="Direction">The direction to navigate the business objet(s)</param>
    ''' <param name="IndexOrKey">If direction is absolute or primary key, the value to use to navigate.</param>
    ''' <remarks></remarks>
    Private Sub Navigate(ByVal Direction As BusinessNavigationDirection, ByVal IndexOrKey As Object)
        Dim CurrentBO As BusinessLayer
        ' When the navigate list is empty, this stays None and NewRowIndex stays 0, and that is
        ' what FormNavigated then reports.
        Dim NavigatedPosition As BusinessNavigatedPosition = BusinessNavigatedPosition.None
        Dim NewRowIndex, BORowCount As Integer

        ' Each selected business object moves independently. The position computed for each object
        ' overwrites the previous one, so the event reflects the last object in the list.
        For Each CurrentBO In GetListOfNavigateBOs()
            Select Case Direction
                Case BusinessNavigationDirection.Prior, BusinessNavigationDirection.Next, _
                     BusinessNavigationDirection.First, BusinessNavigationDirection.Last
                    CurrentBO.Navigate(Direction)

                Case BusinessNavigationDirection.Absolute
                    ' Only the Absolute case converts IndexOrKey. A Nothing argument converts to
                    ' 0, and a non-numeric value throws InvalidCastException.
                    CurrentBO.Navigate(BusinessNavigationDirection.Absolute, CInt(IndexOrKey))

                Case BusinessNavigationDirection.PrimaryKey
                    CurrentBO.NavigateToPrimaryKey(IndexOrKey)

            End Select
            ' Read after moving, so the position reflects where the object actually ended up.
            ' Example: with five rows, NavigateNext from index 3 lands on 4, which equals
            ' BORowCount - 1, giving Last. Index 2 gives Neither, and a one-row object gives Both.
            NewRowIndex = CurrentBO.CurrentRowIndex
            BORowCount = CurrentBO.Count

            'Detail of the BORowCount And RowIndex values:
            'NewRowIndex = -1 (There Is no CurrentRow) 
            '  only occurs When first row Of first page Is deleted, 
            'BORowCount = 0 (There are no rows in the business object)
            'BORowCount = 1 (There Is only one row  in the business object)
            If NewRowIndex = -1 OrElse BORowCount = 0 OrElse BORowCount = 1 Then
                NavigatedPosition = BusinessNavigatedPosition.Both
            ElseIf NewRowIndex = 0 Then 'This is the first record of the current page
                NavigatedPosition = BusinessNavigatedPosition.First
            ElseIf NewRowIndex = BORowCount - 1 Then 'This is the last record of the current page
                NavigatedPosition = BusinessNavigatedPosition.Last
            Else
                NavigatedPosition = BusinessNavigatedPosition.Neither
            End If
        Next CurrentBO

        ' Raised once, after the loop. When several objects were navigated, the event arguments
        ' describe only the last one.
        RaiseEvent FormNavigated(New NavigatedEventArgs(NavigatedPosition, _
                    NewRowIndex, False))
    End Sub

    ''' <summary>
    ''' Applies the same serialization rules as ShouldSerializeErrorProviderRequiredFieldDesc, here
    ''' for the delete title. The default literal must match the field initializer.
    ''' </summary>
    Private Function ShouldSerializeAutoDeleteTitle() As Boolean
        If _AutoDeleteTitleKey.Trim.Length > 0 AndAlso _AutoDeleteTitle.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _AutoDeleteTitle.Equals(Localization.RetrieveTextValue(ADT_DEFAULT, "Delete Record?")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    Private Sub ResetAutoDeleteTitle()
        _AutoDeleteTitleText = Localization.RetrieveTextValue(ADT_DEFAULT, "Delete Record?")
    End Sub

    ''' <summary>
    ''' Counterpart for the delete message. It returns False when a key is set or when the text
    ''' equals the localized default.
    ''' </summary>
    Private Function ShouldSerializeAutoDeleteMessage() As Boolean
        If _AutoDeleteMessageKey.Trim.Length > 0 AndAlso _AutoDeleteMessage.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _AutoDeleteMessage.Equals(Localization.RetrieveTextValue(ADM_DEFAULT, "Are you sure you wish to delete the current record?")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    Private Sub ResetAutoDeleteMessage()
        _AutoDeleteMessageText = Localization.RetrieveTextValue(ADM_DEFAULT, "Are you sure you wish to delete the current record?")
    End Sub

    Private Function ShouldSerializeAutoSaveChangesTitle() As Boolean
        If _AutoSaveChangesTitleKey.Trim.Length > 0 AndAlso _AutoSaveChangesTitle.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _AutoSaveChangesTitle.Equals(Localization.RetrieveTextValue(ASCT_DEFAULT, "Save Changes?")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    Private Sub ResetAutoSaveChangesTitle()
        _AutoSaveChangesTitleText = Localization.RetrieveTextValue(ASCT_DEFAULT, "Save Changes?")
    End Sub

    Private Function ShouldSerializeAutoSaveChangesMessage() As Boolean
        If _AutoSaveChangesMessageKey.Trim.Length > 0 AndAlso _AutoSaveChangesMessage.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _AutoSaveChangesMessage.Equals(Localization.RetrieveTextValue(ASCM_DEFAULT, "Do you want to save changes?")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    Private Sub ResetAutoSaveChangesMessage()
        _AutoSaveChangesMessageText = Localization.RetrieveTextValue(ASCM_DEFAULT, "Do you want to save changes?")
    End Sub

    ''' <summary>
    ''' The broken-rule strings are compared against their localized defaults. The default is looked
    ''' up on every call, so a change in the localization store can change whether a stored value
    ''' counts as the default.
    ''' </summary>
    Private Function ShouldSerializeBrokenRulesAlertTitle() As Boolean
        If _BrokenRulesAlertTitleKey.Trim.Length > 0 AndAlso _BrokenRulesAlertTitle.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _BrokenRulesAlertTitle.Equals(Localization.RetrieveTextValue(BRAT_DEFAULT, "Broken Rules Exist")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    Private Sub ResetBrokenRulesAlertTitle()
        _BrokenRulesAlertTitleText = Localization.RetrieveTextValue(BRAT_DEFAULT, "Broken Rules Exist")
    End Sub

    Private Function ShouldSerializeBrokenRulesAlertText() As Boolean
        If _BrokenRulesAlertTextKey.Trim.Length > 0 AndAlso _BrokenRulesAlertText.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _BrokenRulesAlertText.Equals(Localization.RetrieveTextValue(BRAM_DEFAULT, "There are {0} broken rules that need to be corrected.")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    Private Sub ResetBrokenRulesAlertText()
        _BrokenRulesAlertTextText = Localization.RetrieveTextValue(BRAM_DEFAULT, "There are {0} broken rules that need to be corrected.")
    End Sub

    Private Function ShouldSerializeBrokenRulesAlertTextAdditionalRows() As Boolean
        If _BrokenRulesAlertTextMoreThanOneRowKey.Trim.Length > 0 AndAlso _BrokenRulesAlertTextMoreThanOneRow.Equals(CANNOT_EVALUATE) Then 'Key set and the value can't be evaluated at design time
            Return False
        ElseIf _BrokenRulesAlertTextMoreThanOneRow.Equals(Localization.RetrieveTextValue(BRAMMTOR_DEFAULT, _
                                            "There are {0} broken rules that need to be corrected on the current record, and there are {1} broken rules on additional records.")) Then 'the value matches the default value
            Return False
        Else 'default was altered, serialize
            Return True
        End If
    End Function

    ''' <summary>
    ''' Restores the localized default for the additional-rows text and leaves the key property as
    ''' it is.
    ''' </summary>
    Private Sub ResetBrokenRulesAlertTextAdditionalRows()
        _BrokenRulesAlertTextMoreThanOneRowText = _
             Localization.RetrieveTextValue(BRAMMTOR_DEFAULT, _
            "There are {0} broken rules that need to be corrected on the current record, and there are {1} broken rules on additional records.")
    End Sub

    ''' <summary>
    ''' Edit takes precedence: the Edit list is scanned first, and the Add list only if no object
    ''' there is editing. Example: with the primary object in Add and a second object in Edit, and
    ''' IncludeInFormEditType set to All, the result is Edit. NoBusinessObject doubles as the result
    ''' when neither state is found.
    ''' </summary>
    Private Function GetEditingState() As BusinessEditingState
        Dim CurrentBO As BusinessLayer
        Dim Result As BusinessEditingState = BusinessEditingState.NoBusinessObject

        'First check to see if any business objects are in edit mode
        For Each CurrentBO In GetListOfEditBOs()
            If CurrentBO.EditingState = BusinessEditingState.Edit Then
                Result = BusinessEditingState.Edit
                Exit For
            End If
        Next CurrentBO

        'If there are no edits, check for Adds
        If Result = BusinessEditingState.NoBusinessObject Then
            ' Uses the Add include list, which can differ from the Edit list.
            For Each CurrentBO In GetListOfAddBOs()
                If CurrentBO.EditingState = BusinessEditingState.Add Then
                    Result = BusinessEditingState.Add
                    Exit For
                End If
            Next CurrentBO
        End If
        Return Result
    End Function

#End Region

#Region " Methods "
    ''' <summary>
    ''' OnLoad calls this after the base Load handlers, so stored geometry overrides size and
    ''' position set in Load event handlers.
    ''' </summary>
    Protected Overridable Sub RestoreSizeAndLocation()
        ' CurrentState encodes the window state the same way as the stored value, 1 for maximized
        ' and 0 otherwise, so it can serve as the default when nothing is stored.
        Dim Height, Width, X, Y, State, CurrentState As Integer
        Dim LocationFound As Boolean = False

        If Me.WindowState = FormWindowState.Maximized Then
            CurrentState = 1
        Else
            CurrentState = 0
        End If

        ' Each read falls back to the current value, so a missing stored value leaves that
        ' dimension unchanged.
        Height = _RegistryStore.ReadInt32(FORM_HEIGHT_VALUE_NAME, Me.Height)
        Width = _RegistryStore.ReadInt32(FORM_WIDTH_VALUE_NAME, Me.Width)
        X = _RegistryStore.ReadInt32(FORM_X_VALUE_NAME, Me.Location.X)
        Y = _RegistryStore.ReadInt32(FORM_Y_VALUE_NAME, Me.Location.Y)
        State = _RegistryStore.ReadInt32(FORM_STATE_VALUE_NAME, CurrentState)

        If _RememberFormSize Then
            Me.Height = Height
            Me.Width = Width
        End If

        If _RememberFormLocation Then
            ' A saved location is kept where it is: Mono applies a centring StartPosition after OnLoad.
            If _RegistryStore.ReadInt32(FORM_X_VALUE_NAME, Integer.MinValue) <> Integer.MinValue Then Me.StartPosition = FormStartPosition.Manual
            ' X and Y fall back to the current location when nothing is stored, so in that case
            ' this assignment changes nothing.
            Me.Location = New System.Drawing.Point(X, Y)
        Else
            ' Centring is redone here after the size may have been restored above, so a centred
            ' form is centred for its new dimensions.
            Select Case Me.StartPosition
                Case FormStartPosition.WindowsDefaultLocation, FormStartPosition.WindowsDefaultBounds
                    'Do nothing because form.show already set it to that default location.
                Case FormStartPosition.CenterParent
                    Me.CenterToParent()
                Case FormStartPosition.CenterScreen
                    Me.CenterToScreen()
            End Select
        End If

        If _RememberFormMaximizedState Then
            ' Only a stored 1 maximizes. When the stored state is 0, a form that starts maximized
            ' is set back to Normal, so the remembered state wins over the designed one.
            If State = 1 Then
                Me.WindowState = FormWindowState.Maximized
            Else
                If Me.WindowState = FormWindowState.Maximized Then
                    Me.WindowState = FormWindowState.Normal
                End If
            End If
        End If

        'Screen check.  If the form is completely out of range, fix.
        For Each CurScreen As Screen In Screen.AllScreens
            ' Any overlap with any screen's bounds counts as visible. Example: a form stored at X
            ' 2500 for a monitor that is no longer attached intersects no screen, so it is
            ' recentred below.
            If CurScreen.Bounds.IntersectsWith(Me.Bounds) Then
                LocationFound = True
                Exit For
            End If
        Next

        If Not LocationFound Then
            ' Manual and the default-location positions are treated like CenterScreen. Only
            ' CenterParent recentres on the parent.
            Select Case Me.StartPosition
                Case FormStartPosition.Manual, FormStartPosition.CenterScreen, _
                     FormStartPosition.WindowsDefaultLocation, FormStartPosition.WindowsDefaultBounds
                    Me.CenterToScreen()
                Case FormStartPosition.CenterParent
                    Me.CenterToParent()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' OnFormClosing calls this when the base closing handlers have not cancelled the close. Only
    ''' UnauthorizedAccessException is caught here; any other repository error propagates to
    ''' OnFormClosing.
    ''' </summary>
    Protected Overridable Sub SaveSizeAndLocation()
        Try
            If _RegistryStore.RegistryKey.Length > 0 Then
                If _RememberFormSize Then
                    ' While the form is maximized or minimized, RestoreBounds holds the
                    ' normal-window rectangle, so the stored size is the one the form will have
                    ' when it next opens normal. Example: an 800 by 600 window maximized to fill
                    ' the screen stores 800 and 600.
                    If Me.WindowState = FormWindowState.Maximized OrElse Me.WindowState = FormWindowState.Minimized Then
                        _RegistryStore.WriteValue(FORM_HEIGHT_VALUE_NAME, Me.RestoreBounds.Height)
                        _RegistryStore.WriteValue(FORM_WIDTH_VALUE_NAME, Me.RestoreBounds.Width)
                    Else
                        _RegistryStore.WriteValue(FORM_HEIGHT_VALUE_NAME, Me.Height)
                        _RegistryStore.WriteValue(FORM_WIDTH_VALUE_NAME, Me.Width)
                    End If
                End If

                If _RememberFormLocation Then
                    If Me.WindowState = FormWindowState.Maximized OrElse Me.WindowState = FormWindowState.Minimized Then
                        _RegistryStore.WriteValue(FORM_X_VALUE_NAME, Me.RestoreBounds.X)
                        _RegistryStore.WriteValue(FORM_Y_VALUE_NAME, Me.RestoreBounds.Y)
                    Else
                        _RegistryStore.WriteValue(FORM_X_VALUE_NAME, Me.Location.X)
                        _RegistryStore.WriteValue(FORM_Y_VALUE_NAME, Me.Location.Y)
                    End If
                End If

                If _RememberFormMaximizedState Then
                    ' Minimized is stored as 0, so a form closed while minimized reopens as a
                    ' normal window.
                    If Me.WindowState = FormWindowState.Maximized Then
                        _RegistryStore.WriteValue(FORM_STATE_VALUE_NAME, 1)
                    Else
                        _RegistryStore.WriteValue(FORM_STATE_VALUE_NAME, 0)
                    End If
                End If
            End If
        Catch e As System.UnauthorizedAccessException
            ' The repository key is passed as the replacement value so the message can name the
            ' location that was refused. Closing then continues normally.
            Messaging.MessageForm.ShowMessageByKey("BaseForm_RegistryAccessDenied", _RegistryStore.RegistryKey)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the value differs from PrimaryOnly, so designer code mentions the
    ''' property only when it was changed.
    ''' </summary>
    Private Function ShouldSerializeIncludeInFormAddType() As Boolean
        If _IncludeInFormAddType = Business.IncludeInFormTypeOptions.PrimaryOnly Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function ShouldSerializeIncludeInFormDeleteType() As Boolean
        If _IncludeInFormDeleteType = Business.IncludeInFormTypeOptions.PrimaryOnly Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function ShouldSerializeIncludeInFormEditType() As Boolean
        If _IncludeInFormEditType = Business.IncludeInFormTypeOptions.PrimaryOnly Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function ShouldSerializeIncludeInFormNavigateType() As Boolean
        If _IncludeInFormNavigateType = Business.IncludeInFormTypeOptions.PrimaryOnly Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' The Save default is All, so only a different choice is serialized.
    ''' </summary>
    Private Function ShouldSerializeIncludeInFormSaveType() As Boolean
        If _IncludeInFormSaveType = Business.IncludeInFormTypeOptions.All Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function ShouldSerializeIncludeInFormUndoType() As Boolean
        If _IncludeInFormUndoType = Business.IncludeInFormTypeOptions.PrimaryOnly Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Each Reset method restores the same default that the field initializer uses.
    ''' </summary>
    Private Sub ResetIncludeInFormAddType()
        _IncludeInFormAddType = Business.IncludeInFormTypeOptions.PrimaryOnly
    End Sub
    Private Sub ResetIncludeInFormDeleteType()
        _IncludeInFormDeleteType = Business.IncludeInFormTypeOptions.PrimaryOnly
    End Sub
    Private Sub ResetIncludeInFormEditType()
        _IncludeInFormEditType = Business.IncludeInFormTypeOptions.PrimaryOnly
    End Sub
    Private Sub ResetIncludeInFormNavigateType()
        _IncludeInFormNavigateType = Business.IncludeInFormTypeOptions.PrimaryOnly
    End Sub
    Private Sub ResetIncludeInFormSaveType()
        _IncludeInFormSaveType = Business.IncludeInFormTypeOptions.All
    End Sub
    Private Sub ResetIncludeInFormUndoType()
        _IncludeInFormUndoType = Business.IncludeInFormTypeOptions.PrimaryOnly
    End Sub

    ''' <summary>
    ''' Runs from OnLoad, before the base Load event. Pre-init objects go first, so anything they
    ''' set up is ready before the ordinary init objects run. Within each list, LoadPriorityComparer
    ''' decides the order.
    ''' </summary>
    Private Sub InitializeFormLoadObjects()
        Dim Sorter As New LoadPriorityComparer
        _ObjectsToPreInitOnLoad.Sort(Sorter)
        For Each FormLoadObject As IPreInitOnFormLoad In _ObjectsToPreInitOnLoad
            ' Each pre-init object must also implement IInitOnFormLoad, or this cast throws
            ' InvalidCastException. Every object is told that the parent form is loading before it
            ' is initialized.
            DirectCast(FormLoadObject, IInitOnFormLoad).RaiseParentFormLoadingEvent()
            DirectCast(FormLoadObject, IInitOnFormLoad).InitializeObject()
        Next FormLoadObject
        _ObjectsToInitOnLoad.Sort(Sorter)
        For Each FormLoadObject As IInitOnFormLoad In _ObjectsToInitOnLoad
            FormLoadObject.RaiseParentFormLoadingEvent()
            FormLoadObject.InitializeObject()
        Next
    End Sub

    ''' <summary>
    ''' Unlike the pre-init list, there is no duplicate check here, so an object added twice stays
    ''' in the list twice.
    ''' </summary>
    Public Sub AddObjectToInitOnLoad(ByVal ObjectToInit As IInitOnFormLoad) Implements IContainerControl.AddObjectToInitOnLoad
        If Not _IgnoreObjectInitializationOrders Then _ObjectsToInitOnLoad.Add(ObjectToInit)
    End Sub

    ''' <summary>
    ''' Contains prevents the same pre-init object from being registered twice, and this list
    ''' ignores the ignore-order flag.
    ''' </summary>
    Public Sub AddObjectToPreInitOnLoad(ByVal ObjectToPreInit As IPreInitOnFormLoad)
        If Not _ObjectsToPreInitOnLoad.Contains(ObjectToPreInit) Then
            _ObjectsToPreInitOnLoad.Add(ObjectToPreInit)
        End If
    End Sub

    ''' <summary>
    ''' Removal is also skipped while the ignore flag is set.
    ''' </summary>
    Public Sub RemoveObjectFromInitOnFormLoad(ByVal ObjectToRemove As IInitOnFormLoad)
        If Not _IgnoreObjectInitializationOrders Then _ObjectsToInitOnLoad.Remove(ObjectToRemove)
    End Sub

    Public Sub SetIgnoreObjectInitOrder(ByVal ignoreInitialzationOrders As Boolean)
        _IgnoreObjectInitializationOrders = ignoreInitialzationOrders
    End Sub

    ''' <summary>
    ''' Refreshes every registered business object, regardless of the include settings.
    ''' </summary>
    Public Sub RefreshBusinessObjects()
        For Each bo As Business.BusinessLayer In Me.BusinessObjects
            bo.Refresh()
        Next
    End Sub

    ''' <summary>
    ''' Interface entry point; it always wires the business object's events.
    ''' </summary>
    Public Overridable Sub AddBusinessObject(ByVal BusinessObject As BusinessLayerBase) Implements IContainerControl.AddBusinessObject
        AddBusinessObject(BusinessObject, True)
    End Sub

    ''' <summary>
    ''' DirectCast requires a BusinessLayer, so any other BusinessLayerBase subtype throws
    ''' InvalidCastException. With AddEventHandlers False, the object is included in the form's
    ''' lists, but its delete, navigation, editing-state, concurrency and security events are not
    ''' relayed.
    ''' </summary>
    Public Overridable Sub AddBusinessObject(ByVal BusinessObject As BusinessLayerBase, ByVal AddEventHandlers As Boolean)
        _BusinessObjects.Add(DirectCast(BusinessObject, BusinessLayer))
        ' As in the designer, the first business object registered becomes the primary one.
        If _PrimaryBusinessObject Is Nothing Then _PrimaryBusinessObject = DirectCast(BusinessObject, BusinessLayer)
        If AddEventHandlers Then
            AddBusinessObjectHandlers(DirectCast(BusinessObject, BusinessLayer))
        End If
    End Sub

    Public Overridable Sub RemoveBusinessObject(ByVal BusinessObject As BusinessLayerBase)
        RemoveBusinessObject(DirectCast(BusinessObject, BusinessLayer), True)
    End Sub

    ''' <summary>
    ''' Removing the primary object leaves the form without one, because no other object is
    ''' promoted. PrimaryOnly operations then target nothing until PrimaryBusinessObject is set
    ''' again.
    ''' </summary>
    Public Overridable Sub RemoveBusinessObject(ByVal BusinessObject As BusinessLayer, ByVal RemoveHandlers As Boolean)
        _BusinessObjects.Remove(BusinessObject)
        If RemoveHandlers Then
            RemoveBusinessObjectHandlers(BusinessObject)
        End If
        If _PrimaryBusinessObject Is BusinessObject Then
            _PrimaryBusinessObject = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ignores the business object's args and raises the form's own args, which carry the combined
    ''' state from EditingState.
    ''' </summary>
    Private Sub HandleBOEditingStateChanged(ByVal e As EditingStateChangedEventArgs)
        RaiseEvent FormEditingStateChanged(New EditingStateChangedEventArgs(Nothing, EditingState))
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        Try
            Dim unsaved_changes_flag As Boolean
            ' Calling the base first raises FormClosing, so subscribers can cancel before any save
            ' prompt appears.
            MyBase.OnFormClosing(e)
            If Not e.Cancel Then
                unsaved_changes_flag = False
                Dim UnsavedChangesArgs As New Business.UnsavedChangesExistEventArgs
                ' The prompt is triggered by any dirty object among all registered ones, including
                ' objects outside the Save include list.
                For Each Biz As Business.BusinessLayer In _BusinessObjects
                    If Biz.IsDirty Then
                        unsaved_changes_flag = True
                        Exit For
                    End If
                Next
                If unsaved_changes_flag Then
                    RaiseUnsavedChangesExistEvent(UnsavedChangesArgs)
                    ' Quit, and any other status, lets the close continue. Save lets the form
                    ' close only when the form-level Save returns Saved, so broken rules or a
                    ' cancelled BeforeSave keep the form open.
                    Select Case UnsavedChangesArgs.ExitStatus
                        Case Business.ExitStatus.Cancel
                            e.Cancel = True
                        Case Business.ExitStatus.Save
                            If Save() <> Data.SaveUndoResult.Saved Then e.Cancel = True
                    End Select
                End If
                ' Geometry is saved even when the unsaved-changes step has just cancelled the
                ' close.
                SaveSizeAndLocation()
            End If
        Catch ex As Exception
            ' The close is cancelled and the exception is passed on.
            e.Cancel = True
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Localization and object initialization run before MyBase.OnLoad raises Load, so Load
    ''' handlers see translated text and initialized objects. All of this is skipped in the
    ''' designer.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        If Not DesignMode Then
            Localization.SetLocalizationOnControl(Me)
            InitializeFormLoadObjects()
        End If
        MyBase.OnLoad(e)
        If Not DesignMode Then
            ' Runs after Load so that the stored geometry has the last word.
            RestoreSizeAndLocation()
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        ' A form whose view check failed is closed as soon as it would be shown.
        If _FormAborted Then
            Me.Close()
        Else
            MyBase.OnShown(e)
        End If
    End Sub

    ''' <summary>
    ''' The first show request runs the view security check. If access is not granted, the base call
    ''' is skipped, so the form stays hidden and is marked as aborted. If the check throws,
    ''' _SecurityChecked stays False and the next request checks again.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        Try
            If Not _SecurityChecked Then
                Dim securityargs As CheckSecurityEventArgs
                securityargs = New CheckSecurityEventArgs(_ViewSecurityKey)
                OnCheckSecurity(securityargs)
                ' Anything other than Grant counts as denied; OnSecurityDenied then decides
                ' whether a message is shown.
                If securityargs.PermissionInfo.Action <> Security.PermissionAction.Grant Then
                    OnSecurityDenied(New SecurityDeniedEventArgs(_ViewSecurityKey, securityargs.PermissionInfo), True)
                    _FormAborted = True
                Else
                    MyBase.SetVisibleCore(value)
                End If
                _SecurityChecked = True
            ElseIf Not _FormAborted Then
                ' After the check, hide and show requests pass through only for a form that was
                ' not aborted.
                MyBase.SetVisibleCore(value)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Public Overridable Sub Add()
        ' The parameterless overload skips the security check.
        Me.Add(False)
    End Sub

    Public Overridable Sub Add(ByVal CheckSecurity As Boolean)
        Dim CurrentBO As BusinessLayer
        For Each CurrentBO In GetListOfAddBOs()
            CurrentBO.Add(CheckSecurity)
        Next CurrentBO
        ' Focus moves even when the add list was empty.
        If Not _FocusControlOnAdd Is Nothing Then
            SetFocusToControl(_FocusControlOnAdd)
        End If
        ' After For Each, CurrentBO holds the last object iterated, so it is Nothing only when the
        ' list was empty. The editing-state event is raised only if at least one object was acted
        ' on.
        If Not CurrentBO Is Nothing Then
            RaiseEvent FormEditingStateChanged(New EditingStateChangedEventArgs(Nothing, EditingState))
        End If
    End Sub

    Public Overridable Sub Delete()
        ' The parameterless overload only marks the row as deleted and skips the security check.
        Me.Delete(True, False)
    End Sub

    Public Overridable Sub Delete(ByVal OnlyMarkAsDeleted As Boolean)
        Me.Delete(OnlyMarkAsDeleted, False)
    End Sub

    Public Overridable Sub Delete(ByVal OnlyMarkAsDeleted As Boolean, ByVal CheckSecurity As Boolean)
        Dim CurrentBO As BusinessLayer
        For Each CurrentBO In GetListOfDeleteBOs()
            CurrentBO.DeleteCurrentRow(CheckSecurity, OnlyMarkAsDeleted)
        Next CurrentBO
        ' Uses the same last-element test as Add.
        If Not CurrentBO Is Nothing Then
            RaiseEvent FormEditingStateChanged(New EditingStateChangedEventArgs(Nothing, EditingState))
        End If
    End Sub

    Public Overridable Sub Edit()
        ' The parameterless overload skips the security check.
        Me.Edit(False)
    End Sub

    Public Overridable Sub Edit(ByVal CheckSecurity As Boolean)
        Dim CurrentBO As BusinessLayer
        For Each CurrentBO In GetListOfEditBOs()
            CurrentBO.Edit(CheckSecurity)
        Next CurrentBO
        If Not _FocusControlOnEdit Is Nothing Then
            SetFocusToControl(_FocusControlOnEdit)
        End If
        If Not CurrentBO Is Nothing Then
            RaiseEvent FormEditingStateChanged(New EditingStateChangedEventArgs(Nothing, EditingState))
        End If
    End Sub

    ''' <summary>
    ''' Creates the provider lazily, like ErrorProviderInstance, and returns the control's current
    ''' error text. ErrorProvider reports an empty string when no error is set.
    ''' </summary>
    Public Function GetErrorProvider(ByVal Control As System.Windows.Forms.Control) As String Implements IErrorProviderHost.GetErrorProvider
        If _ErrorProvider Is Nothing Then
            _ErrorProvider = New ErrorProvider
            _ErrorProvider.BlinkRate = _ErrorProviderBlinkRate
            _ErrorProvider.BlinkStyle = _ErrorProviderBlinkStyle
            _ErrorProvider.Icon = _ErrorProviderIcon
        End If

        Return _ErrorProvider.GetError(Control)
    End Function

    ''' <summary>
    ''' Builds a new array on each call, so callers can iterate it while the collection changes. All
    ''' copies every registered object, NotAll keeps those whose IncludeInFormAdd flag is set, and
    ''' PrimaryOnly returns the primary object, or an empty array when there is none.
    ''' </summary>
    Public Function GetListOfAddBOs() As BusinessLayer()
        Dim ResultList As New List(Of BusinessLayer), TempBO As BusinessLayer
        Select Case _IncludeInFormAddType
            Case Business.IncludeInFormTypeOptions.All
                ResultList.AddRange(_BusinessObjects.ToArray)
            Case Business.IncludeInFormTypeOptions.NotAll
                For Each TempBO In _BusinessObjects
                    If TempBO.IncludeInFormAdd Then
                        ResultList.Add(TempBO)
                    End If
                Next TempBO
            Case Business.IncludeInFormTypeOptions.PrimaryOnly
                If Not _PrimaryBusinessObject Is Nothing Then
                    ResultList.Add(_PrimaryBusinessObject)
                End If
        End Select
        Return ResultList.ToArray
    End Function

    ''' <summary>
    ''' Same selection as GetListOfAddBOs, using IncludeInFormDeleteType and each object's
    ''' IncludeInFormDelete flag.
    ''' </summary>
    Public Function GetListOfDeleteBOs() As BusinessLayer()
        Dim ResultList As New List(Of BusinessLayer), TempBO As BusinessLayer
        Select Case _IncludeInFormDeleteType
            Case Business.IncludeInFormTypeOptions.All
                ResultList.AddRange(_BusinessObjects.ToArray)
            Case Business.IncludeInFormTypeOptions.NotAll
                For Each TempBO In _BusinessObjects
                    If TempBO.IncludeInFormDelete Then
                        ResultList.Add(TempBO)
                    End If
                Next TempBO
            Case Business.IncludeInFormTypeOptions.PrimaryOnly
                If Not _PrimaryBusinessObject Is Nothing Then
                    ResultList.Add(_PrimaryBusinessObject)
                End If
        End Select
        Return ResultList.ToArray
    End Function

    ''' <summary>
    ''' Same selection, using IncludeInFormEditType and each object's IncludeInFormEdit flag.
    ''' GetEditingState relies on it as well as Edit.
    ''' </summary>
    Public Function GetListOfEditBOs() As BusinessLayer()
        Dim ResultList As New List(Of BusinessLayer), TempBO As BusinessLayer
        Select Case _IncludeInFormEditType
            Case Business.IncludeInFormTypeOptions.All
                ResultList.AddRange(_BusinessObjects.ToArray)
            Case Business.IncludeInFormTypeOptions.NotAll
                For Each TempBO In _BusinessObjects
                    If TempBO.IncludeInFormEdit Then
                        ResultList.Add(TempBO)
                    End If
                Next TempBO
            Case Business.IncludeInFormTypeOptions.PrimaryOnly
                If Not _PrimaryBusinessObject Is Nothing Then
                    ResultList.Add(_PrimaryBusinessObject)
                End If
        End Select
        Return ResultList.ToArray
    End Function

    ''' <summary>
    ''' Same selection, using IncludeInFormNavigateType and each object's IncludeInFormNavigate
    ''' flag.
    ''' </summary>
    Public Function GetListOfNavigateBOs() As BusinessLayer()
        Dim ResultList As New List(Of BusinessLayer), TempBO As BusinessLayer
        Select Case _IncludeInFormNavigateType
            Case Business.IncludeInFormTypeOptions.All
                ResultList.AddRange(_BusinessObjects.ToArray)
            Case Business.IncludeInFormTypeOptions.NotAll
                For Each TempBO In _BusinessObjects
                    If TempBO.IncludeInFormNavigate Then
                        ResultList.Add(TempBO)
                    End If
                Next TempBO
            Case Business.IncludeInFormTypeOptions.PrimaryOnly
                If Not _PrimaryBusinessObject Is Nothing Then
                    ResultList.Add(_PrimaryBusinessObject)
                End If
        End Select
        Return ResultList.ToArray
    End Function

    ''' <summary>
    ''' Same selection, using IncludeInFormSaveType, whose default All makes this the full
    ''' collection.
    ''' </summary>
    Public Function GetListOfSaveBOs() As BusinessLayer()
        Dim ResultList As New List(Of BusinessLayer), TempBO As BusinessLayer
        Select Case _IncludeInFormSaveType
            Case Business.IncludeInFormTypeOptions.All
                ResultList.AddRange(_BusinessObjects.ToArray)
            Case Business.IncludeInFormTypeOptions.NotAll
                For Each TempBO In _BusinessObjects
                    If TempBO.IncludeInFormSave Then
                        ResultList.Add(TempBO)
                    End If
                Next TempBO
            Case Business.IncludeInFormTypeOptions.PrimaryOnly
                If Not _PrimaryBusinessObject Is Nothing Then
                    ResultList.Add(_PrimaryBusinessObject)
                End If
        End Select
        Return ResultList.ToArray
    End Function

    ''' <summary>
    ''' Same selection, using IncludeInFormUndoType and each object's IncludeInFormUndo flag.
    ''' </summary>
    Public Function GetListOfUndoBOs() As BusinessLayer()
        Dim ResultList As New List(Of BusinessLayer), TempBO As BusinessLayer
        Select Case _IncludeInFormUndoType
            Case Business.IncludeInFormTypeOptions.All
                ResultList.AddRange(_BusinessObjects.ToArray)
            Case Business.IncludeInFormTypeOptions.NotAll
                For Each TempBO In _BusinessObjects
                    If TempBO.IncludeInFormUndo Then
                        ResultList.Add(TempBO)
                    End If
                Next TempBO
            Case Business.IncludeInFormTypeOptions.PrimaryOnly
                If Not _PrimaryBusinessObject Is Nothing Then
                    ResultList.Add(_PrimaryBusinessObject)
                End If
        End Select
        Return ResultList.ToArray
    End Function
    ''' <summary>
    ''' Thin wrappers over Navigate. Only NavigateAbsolute and NavigateToPrimaryKey pass a value;
    ''' the others pass Nothing.
    ''' </summary>
    Public Overridable Sub NavigateAbsolute(ByVal Index As Integer)
        Navigate(Business.BusinessNavigationDirection.Absolute, Index)
    End Sub

    Public Overridable Sub NavigateToPrimaryKey(ByVal Key As Object)
        Navigate(BusinessNavigationDirection.PrimaryKey, Key)
    End Sub

    Public Overridable Sub NavigateFirst()
        Navigate(Business.BusinessNavigationDirection.First, Nothing)
    End Sub

    Public Overridable Sub NavigateLast()
        Navigate(BusinessNavigationDirection.Last, Nothing)
    End Sub

    Public Overridable Sub NavigateNext()
        Navigate(BusinessNavigationDirection.Next, Nothing)
    End Sub

    Public Overridable Sub NavigatePrior()
        Navigate(BusinessNavigationDirection.Prior, Nothing)
    End Sub

    Public Overridable Function Save() As Data.SaveUndoResult
        ' Non-transactional save with an empty transaction key.
        Return Save(False, "")
    End Function

    Public Overridable Function Save(ByVal Transactional As Boolean) As Data.SaveUndoResult
        ' Transactional save under the default transaction key.
        Return Save(Transactional, DEFAULT_TRANSACTIONKEY)
    End Function

    ''' <summary>
    ''' The steps run in order: rule checks on every object in the save list, BusinessRulesChecked,
    ''' BeforeSave, one SaveByForm per object, then AfterSave or ErrorSaving. Each step after the
    ''' rule checks runs only while Result is still Saved.
    ''' </summary>
    Public Overridable Function Save(ByVal Transactional As Boolean, ByVal TransactionKey As String) As Data.SaveUndoResult
        Dim Result As Data.SaveUndoResult = Data.SaveUndoResult.Saved
        Dim CurrentBO As BusinessLayer
        Dim BeforeSaveArgs As New Data.BeforeSaveUndoByFormEventArgs
        Dim AfterSaveArgs As New Data.AfterSaveUndoByFormEventArgs
        Dim SaveByFormResult As Data.SaveByFormResults
        Dim ErrorSavingArgs As New ErrorSavingByFormEventArgs
        Dim BusinessRulesCheckedArgs As BusinessRulesCheckedEventArgs

        ' Only objects whose rule check failed get an entry, keyed by the object, for the
        ' BusinessRulesChecked handlers.
        Dim BrokenRulesByBusinessObjectDictionary As New Dictionary(Of BusinessLayer, BrokenRulesCollection)
        Dim CountOfBrokenRulesOnCurrentRows As Integer = 0
        Dim CountOfBrokenRulesTotal As Integer = 0
        ' Taken once, so the rule check, the save and the editing-state reset all act on the same
        ' objects.
        Dim BusinessObjectsToSave As BusinessLayer() = GetListOfSaveBOs()

        For Each CurrentBO In BusinessObjectsToSave
            If Not CurrentBO.CheckRules(True) Then
                BrokenRulesByBusinessObjectDictionary.Add(CurrentBO, CurrentBO.BrokenRules)
                ' Counts broken rules on each object's current row and in total. Example: object A
                ' with 3 broken rules, 2 of them on its current row, plus object B with 1 on its
                ' current row, give 3 current-row rules and 4 in total.
                CountOfBrokenRulesOnCurrentRows += CurrentBO.BrokenRules.CountByRowIndex(CurrentBO.CurrentRowIndex)
                CountOfBrokenRulesTotal += CurrentBO.BrokenRules.Count
            End If
        Next

        BusinessRulesCheckedArgs = _
            New BusinessRulesCheckedEventArgs(CountOfBrokenRulesOnCurrentRows, CountOfBrokenRulesTotal, _
                BrokenRulesByBusinessObjectDictionary, Nothing)
        RaiseBusinessRulesCheckedEvent(BusinessRulesCheckedArgs)

        ' A BusinessRulesChecked handler can set IgnoreRulesAndForceSave to save despite broken
        ' rules. Otherwise, any broken rule stops the save with BrokenRules.
        If CountOfBrokenRulesTotal > 0 AndAlso Not BusinessRulesCheckedArgs.IgnoreRulesAndForceSave Then
            Result = Data.SaveUndoResult.BrokenRules
        End If

        If Result = Data.SaveUndoResult.Saved Then
            RaiseBeforeSaveEvent(BeforeSaveArgs)
            If BeforeSaveArgs.Cancel Then
                Result = Data.SaveUndoResult.Cancel
            Else
                'Now begin the actual save.
                For Each CurrentBO In BusinessObjectsToSave
                    ' Every object is attempted, even after one fails. Failures are recorded on
                    ' both AfterSaveArgs and ErrorSavingArgs, and the rows affected are summed
                    ' across all objects.
                    SaveByFormResult = CurrentBO.SaveByForm(Transactional, TransactionKey)
                    AfterSaveArgs.AddToTotalRowsAffected(SaveByFormResult.RowsAffected)
                    If SaveByFormResult.SaveUndoResult <> Data.SaveUndoResult.Saved Then
                        AfterSaveArgs.SetSaveUndoResult(SaveByFormResult.SaveUndoResult)
                        ErrorSavingArgs.SetSaveUndoResult(SaveByFormResult.SaveUndoResult)
                        With SaveByFormResult
                            ErrorSavingArgs.AddBusinessObjectResult(CurrentBO, _
                                New ErrorSavingEventArgs(.RowsAffected, .SaveUndoResult, .SaveUndoException))
                        End With
                    End If
                    AfterSaveArgs.AddBusinessObjectResult(CurrentBO, SaveByFormResult)
                Next CurrentBO
                'Now raise the appropriate AfterSave Type Event
                If AfterSaveArgs.SaveUndoResult = Data.SaveUndoResult.Saved Then
                    ' AfterSave fires only on a fully successful save, and ErrorSaving only for
                    ' NotComplete; other failure results raise neither event.
                    RaiseAfterSaveEvent(AfterSaveArgs)
                ElseIf AfterSaveArgs.SaveUndoResult = Data.SaveUndoResult.NotComplete Then
                    RaiseErrorSavingEvent(ErrorSavingArgs)
                End If
            End If
        End If

        If Result = Data.SaveUndoResult.Saved Then
            ' The combined per-object result becomes the return value only when no earlier step
            ' failed.
            Result = AfterSaveArgs.SaveUndoResult
        End If
        If Result = Data.SaveUndoResult.Saved Then
            'Set all business object edit flags to false
            For Each CurrentBO In BusinessObjectsToSave
                ' Editing state is cleared only when the whole save succeeded. After a partial
                ' failure, the objects keep their editing state.
                CurrentBO.SetEditingState(BusinessEditingState.NoBusinessObject)
            Next CurrentBO
        End If
        ' CurrentBO was last assigned by the loops above, so the event is skipped only when the
        ' save list was empty.
        If Not CurrentBO Is Nothing Then
            RaiseEvent FormEditingStateChanged(New EditingStateChangedEventArgs(Nothing, EditingState))
        End If
        Return Result
    End Function

    Public Overridable Function Undo() As Data.SaveUndoResult
        Dim CurrentBO As BusinessLayer
        Dim BeforeUndoArgs As Data.BeforeSaveUndoByFormEventArgs
        Dim AfterSaveArgs As New Data.AfterSaveUndoByFormEventArgs
        Dim CurrentBOResult As Data.AfterSaveUndoEventArgs
        Dim Result As Data.SaveUndoResult = Data.SaveUndoResult.Saved
        BeforeUndoArgs = New Data.BeforeSaveUndoByFormEventArgs
        ' BeforeUndo is raised before the undo list is built, and cancelling it returns Cancel.
        RaiseBeforeUndoEvent(BeforeUndoArgs)
        If BeforeUndoArgs.Cancel Then
            Result = Data.SaveUndoResult.Cancel
        Else
            For Each CurrentBO In GetListOfUndoBOs()
                ' Each undo result is collected into AfterSaveArgs, which also serves as the args
                ' for AfterUndo. Result itself is never changed on this path, so a completed undo
                ' returns Saved.
                CurrentBOResult = CurrentBO.UndoByForm(BusinessUndoType.Undo)
                AfterSaveArgs.AddToTotalRowsAffected(CurrentBOResult.RowsAffected)
                AfterSaveArgs.AddBusinessObjectResult(CurrentBO, CurrentBOResult)
            Next CurrentBO
            ' AfterUndo fires whenever the undo was not cancelled, even when the list was empty.
            RaiseAfterUndoEvent(AfterSaveArgs)
        End If
        ' A cancelled undo leaves CurrentBO Nothing, so no editing-state event is raised.
        If Not CurrentBO Is Nothing Then
            RaiseEvent FormEditingStateChanged(New EditingStateChangedEventArgs(Nothing, EditingState))
        End If
        Return Result
    End Function

    Private Sub SetFocusToControl(ByVal FocusControl As Control)
        Dim CurrentParent As Control

        ' Walks up from the control's parent, selecting every TabPage on the way in its
        ' TabControl. A control on a hidden tab, even several tab levels deep, thus becomes
        ' visible before Focus is called.
        CurrentParent = FocusControl.Parent
        Do Until CurrentParent Is Nothing
            'for each tabpage
            If CurrentParent.GetType.IsSubclassOf(GetType(TabPage)) OrElse _
                    CurrentParent.GetType Is GetType(TabPage) Then
                ' Assumes that a TabPage's parent is a TabControl; otherwise the cast throws.
                DirectCast(CurrentParent.Parent, TabControl).SelectedTab = DirectCast(CurrentParent, TabPage)
            End If
            CurrentParent = CurrentParent.Parent
        Loop

        ' Control.Focus returns False without error when the control cannot take focus, and that
        ' result is ignored here.
        FocusControl.Focus()
    End Sub

    ''' <summary>
    ''' Convenience wrappers that forward to the message form and return which button was pressed.
    ''' </summary>
    Public Function ShowMessageByKey(ByVal MessageKey As String) As VelmeNex.StrataFrame.Messaging.MessageFunctionType
        ShowMessageByKey = Messaging.MessageForm.ShowMessageByKey(MessageKey)
    End Function
    Public Function ShowMessageByKey(ByVal MessageKey As String, ByVal ParamArray ReplacementValues() As Object) As VelmeNex.StrataFrame.Messaging.MessageFunctionType
        Return Messaging.MessageForm.ShowMessageByKey(MessageKey, ReplacementValues)
    End Function

#End Region

    Public Sub SetErrorProvider(ByVal ControlInError As System.Windows.Forms.Control, ByVal ErrorMessage As String) Implements IErrorProviderHost.SetErrorProvider
        If _ErrorProvider Is Nothing Then
            _ErrorProvider = New ErrorProvider
        End If

        'Ensure that the error provider properties are set to the form's properties (In the case that someone has altered the properties on the 
        'error provider.)
        _ErrorProvider.BlinkRate = _ErrorProviderBlinkRate
        _ErrorProvider.BlinkStyle = _ErrorProviderBlinkStyle
        _ErrorProvider.Icon = _ErrorProviderIcon

        ' Alignment and padding are per control, so they are set for the control in error on every
        ' call. As with ErrorProvider.SetError, an empty ErrorMessage clears that control's icon.
        _ErrorProvider.SetError(ControlInError, ErrorMessage)
        _ErrorProvider.SetIconAlignment(ControlInError, _ErrorProviderIconAlignment)
        _ErrorProvider.SetIconPadding(ControlInError, _ErrorProviderIconPadding)
    End Sub

    ''' <summary>
    ''' Removes every error icon the provider has set, and does nothing if no error was ever shown.
    ''' </summary>
    Public Sub ClearErrorProvider()
        If Not _ErrorProvider Is Nothing Then
            _ErrorProvider.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The handlers are bound to this form instance. They are detached only when
    ''' RemoveBusinessObjectHandlers is called with the same object; until then the business object
    ''' holds a reference to the form.
    ''' </summary>
    Private Sub AddBusinessObjectHandlers(ByVal BusinessObject As BusinessLayer)
        AddHandler BusinessObject.AfterDelete, AddressOf HandleBOAfterDelete
        AddHandler BusinessObject.BeforeDelete, AddressOf HandleBOBeforeDelete
        AddHandler BusinessObject.ConcurrencyException, AddressOf HandleBOConcurrencyException
        AddHandler BusinessObject.EditingStateChanged, AddressOf HandleBOEditingStateChanged
        AddHandler BusinessObject.Navigated, AddressOf HandleBONavigated
        AddHandler BusinessObject.SecurityDenied, AddressOf HandleSecurityDenied
        ' BusinessRulesChecked is relayed to the form's alert only for child forms. Otherwise the
        ' alert runs only for the form-level event raised by Save.
        If Me.IsChildForm Then
            AddHandler BusinessObject.BusinessRulesChecked, AddressOf BaseForm_BusinessRulesChecked
        End If
    End Sub

    ''' <summary>
    ''' Public so that callers can detach a business object's events without removing it from
    ''' BusinessObjects.
    ''' </summary>
    Public Sub RemoveBusinessObjectHandlers(ByVal BusinessObject As BusinessLayer)
        RemoveHandler BusinessObject.AfterDelete, AddressOf HandleBOAfterDelete
        RemoveHandler BusinessObject.BeforeDelete, AddressOf HandleBOBeforeDelete
        RemoveHandler BusinessObject.ConcurrencyException, AddressOf HandleBOConcurrencyException
        RemoveHandler BusinessObject.EditingStateChanged, AddressOf HandleBOEditingStateChanged
        RemoveHandler BusinessObject.Navigated, AddressOf HandleBONavigated
        RemoveHandler BusinessObject.SecurityDenied, AddressOf HandleSecurityDenied
        If Me.IsChildForm Then
            RemoveHandler BusinessObject.BusinessRulesChecked, AddressOf BaseForm_BusinessRulesChecked
        End If
    End Sub

    'Business Object Event Relays
    Private Sub BaseForm_BusinessRulesChecked(ByVal e As BusinessRulesCheckedEventArgs) Handles Me.BusinessRulesChecked
        ' Accepts args that carry no business object, or that carry the primary one; args for any
        ' other business object show no alert.
        If e.BusinessObject Is Nothing OrElse e.BusinessObject Is _PrimaryBusinessObject Then
            If Me._AutoShowBrokenRulesAlert AndAlso e.CountOfBrokenRulesTotal > 0 Then
                ' The additional-row count decides which message is used. Example: 2 broken rules
                ' on the current row and 3 elsewhere select the additional-rows text, which by
                ' default reports 2 on the current record and 3 on others. With 0 elsewhere, the
                ' single-row text is used with {0} = 2.
                If e.CountOfBrokenRulesAdditionalRows > 0 Then
                    'Show Multi-Row Message:
                    Messaging.InfoBox.ErrorBox( _
                        Localization.RetrieveTextValue(_BrokenRulesAlertTitleKey, _BrokenRulesAlertTitle), _
                        String.Format( _
                            Localization.RetrieveTextValue(_BrokenRulesAlertTextMoreThanOneRowKey, _BrokenRulesAlertTextMoreThanOneRow), _
                            e.CountOfBrokenRulesCurrentRow, _
                            e.CountOfBrokenRulesAdditionalRows, _
                            e.CountOfBrokenRulesTotal), _
                        Me)
                Else
                    'Show Current-Row Message Info
                    Messaging.InfoBox.ErrorBox( _
                        Localization.RetrieveTextValue(_BrokenRulesAlertTitleKey, _BrokenRulesAlertTitle), _
                        String.Format( _
                            Localization.RetrieveTextValue(_BrokenRulesAlertTextKey, _BrokenRulesAlertText), _
                            e.CountOfBrokenRulesCurrentRow, _
                            e.CountOfBrokenRulesAdditionalRows, _
                            e.CountOfBrokenRulesTotal), _
                        Me)
                End If
            End If
        End If
    End Sub

    Private Sub HandleBOBeforeDelete(ByVal e As BeforeDeleteEventArgs)
        ' The confirmation is asked before the form's BeforeDelete is relayed. If the dialog
        ' returned Button3, BeforeDelete subscribers see Cancel already True and may change it.
        If _AutoShowDeleteConfirmation AndAlso _
                Messaging.MessageForm.ShowMessage(Me._AutoDeleteTitle, Me._AutoDeleteMessage, _
                            "", Messaging.MessageFunction.NoYes, _
                            Messaging.MessagingIcon.Question, _
                            Messaging.MessagingSounds.Question) _
                            = Messaging.MessageFunctionType.Button3 Then
            e.Cancel = True
        End If

        ' Only the primary object's deletes are relayed, so BeforeDelete and AfterDelete
        ' subscribers never hear about secondary objects.
        If e.BusinessObject Is _PrimaryBusinessObject Then
            RaiseBeforeDeleteEvent(e)
        End If
    End Sub

    Private Sub HandleBOAfterDelete(ByVal e As AfterDeleteEventArgs)
        If e.BusinessObject Is _PrimaryBusinessObject Then
            RaiseAfterDeleteEvent(e)
        End If
    End Sub

    Private Sub HandleBONavigated(ByVal e As NavigatedEventArgs)
        ' Passes the business object's args through unchanged.
        RaiseEvent FormNavigated(e)
    End Sub

    Private Sub HandleSecurityDenied(ByVal sender As Object, ByVal e As SecurityDeniedEventArgs)
        ' Relays to OnSecurityDenied without raising the form event, so the automatic message
        ' still follows AutoShowSecurityDenied.
        OnSecurityDenied(e, False)
    End Sub

    Private Sub HandleBOConcurrencyException(ByVal e As Data.ConcurrencyExceptionEventArgs)
        ' Relayed on the caller's thread, because the ConcurrencyException event does not marshal.
        RaiseEvent ConcurrencyException(e)
    End Sub

    Private Sub BaseForm_ErrorSaving(ByVal e As ErrorSavingByFormEventArgs) Handles Me.ErrorSaving
        Dim KeyBO As BusinessLayer
        Dim SB As New StringBuilder(1024)
        Dim CurrentException As Exception

        ' Builds one message that lists each business object whose result is NotComplete, by type
        ' name, followed by its exception chain from outermost to innermost, one tab-indented line
        ' each. Example: an exception with one inner exception adds two indented lines under the
        ' object's name.
        If Me._AutoShowSavingErrors Then
            'Display Save Error Dialog
            SB.AppendLine("An error occurred while trying to save the data back to the server.  See the message below for more details.")
            SB.AppendLine()
            SB.AppendLine()
            Dim SaveResult As ErrorSavingEventArgs

            For Each KeyBO In e.ResultsByBusinessObject.Keys
                SaveResult = e.ResultsByBusinessObject(KeyBO)
                If SaveResult.SaveUndoResult = Data.SaveUndoResult.NotComplete Then
                    SB.Append(KeyBO.GetType.Name)
                    SB.AppendLine(":")
                    CurrentException = SaveResult.SaveUndoException
                    ' The chain ends when InnerException is Nothing.
                    Do While Not CurrentException Is Nothing
                        SB.Append(ControlChars.Tab)
                        SB.AppendLine(CurrentException.Message)
                        CurrentException = CurrentException.InnerException
                    Loop

                End If
            Next
            ' The heading text and the title are fixed English literals, not localized like the
            ' other strings on this form.
            Messaging.MessageForm.ShowMessage( _
                        New Messaging.MessageItem With { _
                            .Title = "Error Saving", _
                            .MessageIcon = Messaging.MessagingIcon.Warning, _
                            .MessageFunctionality = Messaging.MessageFunction.Ok, _
                            .Text = SB.ToString, _
                            .MessageWidth = Messaging.MessageWidthSize.Wide, _
                            .MessageHeight = Messaging.MessageHeightSize.Tall, _
                            .MessageSound = Messaging.MessagingSounds.Warning})
        End If
    End Sub

    Private Sub BaseForm_UnsavedChangesExist(ByVal e As UnsavedChangesExistEventArgs) Handles Me.UnsavedChangesExist
        If Me._AutoShowSaveChangesMessage Then
            ' Button2, Button3 and Button4 map to Save, Quit and Cancel. Any other result leaves
            ' ExitStatus as the args already had it.
            Select Case Messaging.MessageForm.ShowMessage( _
                        Me._AutoSaveChangesTitle, Me._AutoSaveChangesMessage, _
                        "", Messaging.MessageFunction.NoYesCancel, _
                        Messaging.MessagingIcon.Question, _
                        Messaging.MessagingSounds.Question, 0)

                Case Messaging.MessageFunctionType.Button2
                    e.ExitStatus = Business.ExitStatus.Save
                Case Messaging.MessageFunctionType.Button3
                    e.ExitStatus = Business.ExitStatus.Quit
                Case Messaging.MessageFunctionType.Button4
                    e.ExitStatus = Business.ExitStatus.Cancel
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Public handler types for the custom events. Two of them carry a sender; the other three
    ''' carry only the args.
    ''' </summary>
    Public Delegate Sub CheckSecurityEventHandler(ByVal sender As Object, ByVal e As CheckSecurityEventArgs)
    Public Delegate Sub ConcurrencyExceptionEventHandler(ByVal e As Data.ConcurrencyExceptionEventArgs)
    Public Delegate Sub FormEditingStateChangedEventHandler(ByVal e As EditingStateChangedEventArgs)
    Public Delegate Sub FormNavigatedEventHandler(ByVal e As NavigatedEventArgs)
    Public Delegate Sub SecurityDeniedEventHandler(ByVal sender As Object, ByVal e As SecurityDeniedEventArgs)

    ''' <summary>
    ''' Private delegate types, one per marshalled plain event, used only to wrap the Invoke helpers
    ''' for Control.Invoke.
    ''' </summary>
    Private Delegate Sub AfterDelete_Delegate(ByVal e As AfterDeleteEventArgs)
    Private Delegate Sub AfterSave_Delegate(ByVal e As Data.AfterSaveUndoByFormEventArgs)
    Private Delegate Sub AfterUndo_Delegate(ByVal e As Data.AfterSaveUndoByFormEventArgs)
    Private Delegate Sub BeforeDelete_Delegate(ByVal e As BeforeDeleteEventArgs)
    Private Delegate Sub BeforeSave_Delegate(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
    Private Delegate Sub BeforeUndo_Delegate(ByVal e As Data.BeforeSaveUndoByFormEventArgs)
    Private Delegate Sub BusinessRulesChecked_Delegate(ByVal e As BusinessRulesCheckedEventArgs)
    Private Delegate Sub ErrorSaving_Delegate(ByVal e As ErrorSavingByFormEventArgs)
    Private Delegate Sub UnsavedChangesExist_Delegate(ByVal e As UnsavedChangesExistEventArgs)

End Class
#End Region
End Namespace
