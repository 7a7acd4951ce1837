Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.UI.Windows.Forms

''' <summary>
''' A text box that shows one field of a business object. The business object binds it, and makes
''' it read-only while its record is not being added or edited.
''' </summary>
Public Class BoundTextBox
    Inherits TextBox
    Implements IBusinessBindable

    Private _BusinessObject As BusinessLayerBase

    ''' <summary>
    ''' The field of the business object shown.
    ''' </summary>
    Public Property BindingField As String = "" Implements IBusinessBindable.BindingField

    ''' <summary>
    ''' The property of the text box that shows the field.
    ''' </summary>
    Public Property BindingProperty As String = "Text" Implements IBusinessBindable.BindingProperty

    ''' <summary>
    ''' The format string of the shown value; empty for none.
    ''' </summary>
    Public Property BindingFormat As String = "" Implements IBusinessBindable.BindingFormat

    ''' <summary>
    ''' True to leave the read-only state to the form rather than the business object.
    ''' </summary>
    Public Property IgnoreManageUIReadOnlyState As Boolean Implements IBusinessBindable.IgnoreManageUIReadOnlyState

    ''' <summary>
    ''' Typing writes to the business object at once.
    ''' </summary>
    Public Property DataSourceUpdateMode As System.Windows.Forms.DataSourceUpdateMode =
        System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged Implements IBusinessBindable.DataSourceUpdateMode

    ''' <summary>
    ''' A changed field shows at once.
    ''' </summary>
    Public Property ControlSourceUpdateMode As ControlUpdateMode = ControlUpdateMode.OnPropertyChanged Implements IBusinessBindable.ControlSourceUpdateMode

    ''' <summary>
    ''' Whether the user may type; the opposite of ReadOnly.
    ''' </summary>
    Public Property BindingEditable As Boolean Implements IBusinessBindable.BindingEditable
        Get
            Return Not Me.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            Me.ReadOnly = Not value
        End Set
    End Property

    ''' <summary>
    ''' The business object shown; it lists this text box among its bound controls.
    ''' </summary>
    Public Property BusinessObject As BusinessLayerBase Implements IBusinessBindable.BusinessObject
        Get
            Return _BusinessObject
        End Get
        Set(ByVal value As BusinessLayerBase)
            If value IsNot Nothing Then
                value.AddToListOfBoundControls(Me)
            ElseIf _BusinessObject IsNot Nothing Then
                _BusinessObject.RemoveFromListOfBoundControls(Me)
            End If
            _BusinessObject = value
        End Set
    End Property

End Class
