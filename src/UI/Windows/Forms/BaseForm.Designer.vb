Namespace UI.Windows.Forms
Partial Class BaseForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            _ObjectsToInitOnLoad.Clear()
            _ObjectsToPreInitOnLoad.Clear()

            If Not components Is Nothing Then
                components.Dispose()
            End If

            If Not IsChildForm Then
                For Each Biz As Business.BusinessLayer In BusinessObjects
                    Biz.Dispose()
                Next
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'BaseForm
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "BaseForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BaseForm"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
