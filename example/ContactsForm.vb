Imports VelmeNex.StrataFrame.UI.Windows.Forms

''' <summary>
''' Shows the contacts one at a time; its buttons call the form's own methods.
''' </summary>
Public Class ContactsForm
    Inherits BaseForm

    ''' <summary>
    ''' InitializeComponent creates ContactsBO1 and the buttons that the Handles clauses below are
    ''' wired to.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ContactsBO1_ParentFormLoading() Handles ContactsBO1.ParentFormLoading
        ' Every contact is loaded when ContactsBO1 raises ParentFormLoading, so the navigation
        ' buttons have rows to move through.
        ContactsBO1.FillAll()
    End Sub

    Private Sub NewButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NewButton.Click
        ' Each editing button forwards to the BaseForm method of the same name, with no checks of
        ' its own.
        Add()
    End Sub

    Private Sub EditButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditButton.Click
        Edit()
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteButton.Click
        Delete()
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveButton.Click
        Save()
    End Sub

    Private Sub UndoButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UndoButton.Click
        Undo()
    End Sub

    Private Sub FirstButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FirstButton.Click
        ' Each navigation button likewise forwards to the matching BaseForm method.
        NavigateFirst()
    End Sub

    Private Sub PriorButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PriorButton.Click
        NavigatePrior()
    End Sub

    Private Sub NextButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NextButton.Click
        NavigateNext()
    End Sub

    Private Sub LastButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LastButton.Click
        NavigateLast()
    End Sub

End Class
