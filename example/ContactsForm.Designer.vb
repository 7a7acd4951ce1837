<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ContactsForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ContactsBO1 = New Example.ContactsBO()
        Me.NameLabel = New System.Windows.Forms.Label()
        Me.NameTextBox = New Example.BoundTextBox()
        Me.CityLabel = New System.Windows.Forms.Label()
        Me.CityTextBox = New Example.BoundTextBox()
        Me.NewButton = New System.Windows.Forms.Button()
        Me.EditButton = New System.Windows.Forms.Button()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.UndoButton = New System.Windows.Forms.Button()
        Me.FirstButton = New System.Windows.Forms.Button()
        Me.PriorButton = New System.Windows.Forms.Button()
        Me.NextButton = New System.Windows.Forms.Button()
        Me.LastButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ContactsBO1
        '
        Me.ContactsBO1.ParentContainer = Me
        '
        'NameLabel
        '
        Me.NameLabel.Location = New System.Drawing.Point(12, 15)
        Me.NameLabel.Name = "NameLabel"
        Me.NameLabel.Size = New System.Drawing.Size(60, 20)
        Me.NameLabel.Text = "Name"
        '
        'NameTextBox
        '
        Me.NameTextBox.BindingField = "con_Name"
        Me.NameTextBox.BusinessObject = Me.ContactsBO1
        Me.NameTextBox.Location = New System.Drawing.Point(78, 12)
        Me.NameTextBox.Name = "NameTextBox"
        Me.NameTextBox.Size = New System.Drawing.Size(330, 20)
        Me.NameTextBox.TabIndex = 0
        '
        'CityLabel
        '
        Me.CityLabel.Location = New System.Drawing.Point(12, 45)
        Me.CityLabel.Name = "CityLabel"
        Me.CityLabel.Size = New System.Drawing.Size(60, 20)
        Me.CityLabel.Text = "City"
        '
        'CityTextBox
        '
        Me.CityTextBox.BindingField = "con_City"
        Me.CityTextBox.BusinessObject = Me.ContactsBO1
        Me.CityTextBox.Location = New System.Drawing.Point(78, 42)
        Me.CityTextBox.Name = "CityTextBox"
        Me.CityTextBox.Size = New System.Drawing.Size(330, 20)
        Me.CityTextBox.TabIndex = 1
        '
        'NewButton
        '
        Me.NewButton.Location = New System.Drawing.Point(12, 80)
        Me.NewButton.Name = "NewButton"
        Me.NewButton.Size = New System.Drawing.Size(75, 25)
        Me.NewButton.TabIndex = 2
        Me.NewButton.Text = "New"
        '
        'EditButton
        '
        Me.EditButton.Location = New System.Drawing.Point(93, 80)
        Me.EditButton.Name = "EditButton"
        Me.EditButton.Size = New System.Drawing.Size(75, 25)
        Me.EditButton.TabIndex = 3
        Me.EditButton.Text = "Edit"
        '
        'DeleteButton
        '
        Me.DeleteButton.Location = New System.Drawing.Point(174, 80)
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.Size = New System.Drawing.Size(75, 25)
        Me.DeleteButton.TabIndex = 4
        Me.DeleteButton.Text = "Delete"
        '
        'SaveButton
        '
        Me.SaveButton.Location = New System.Drawing.Point(255, 80)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(75, 25)
        Me.SaveButton.TabIndex = 5
        Me.SaveButton.Text = "Save"
        '
        'UndoButton
        '
        Me.UndoButton.Location = New System.Drawing.Point(336, 80)
        Me.UndoButton.Name = "UndoButton"
        Me.UndoButton.Size = New System.Drawing.Size(72, 25)
        Me.UndoButton.TabIndex = 6
        Me.UndoButton.Text = "Undo"
        '
        'FirstButton
        '
        Me.FirstButton.Location = New System.Drawing.Point(12, 115)
        Me.FirstButton.Name = "FirstButton"
        Me.FirstButton.Size = New System.Drawing.Size(96, 25)
        Me.FirstButton.TabIndex = 7
        Me.FirstButton.Text = "|< First"
        '
        'PriorButton
        '
        Me.PriorButton.Location = New System.Drawing.Point(112, 115)
        Me.PriorButton.Name = "PriorButton"
        Me.PriorButton.Size = New System.Drawing.Size(96, 25)
        Me.PriorButton.TabIndex = 8
        Me.PriorButton.Text = "< Prior"
        '
        'NextButton
        '
        Me.NextButton.Location = New System.Drawing.Point(212, 115)
        Me.NextButton.Name = "NextButton"
        Me.NextButton.Size = New System.Drawing.Size(96, 25)
        Me.NextButton.TabIndex = 9
        Me.NextButton.Text = "Next >"
        '
        'LastButton
        '
        Me.LastButton.Location = New System.Drawing.Point(312, 115)
        Me.LastButton.Name = "LastButton"
        Me.LastButton.Size = New System.Drawing.Size(96, 25)
        Me.LastButton.TabIndex = 10
        Me.LastButton.Text = "Last >|"
        '
        'ContactsForm
        '
        Me.ClientSize = New System.Drawing.Size(420, 152)
        Me.Controls.Add(Me.NameLabel)
        Me.Controls.Add(Me.NameTextBox)
        Me.Controls.Add(Me.CityLabel)
        Me.Controls.Add(Me.CityTextBox)
        Me.Controls.Add(Me.NewButton)
        Me.Controls.Add(Me.EditButton)
        Me.Controls.Add(Me.DeleteButton)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.UndoButton)
        Me.Controls.Add(Me.FirstButton)
        Me.Controls.Add(Me.PriorButton)
        Me.Controls.Add(Me.NextButton)
        Me.Controls.Add(Me.LastButton)
        Me.Name = "ContactsForm"
        Me.ShowInTaskbar = True
        Me.Text = "Contacts"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ContactsBO1 As Example.ContactsBO
    Friend WithEvents NameLabel As System.Windows.Forms.Label
    Friend WithEvents NameTextBox As Example.BoundTextBox
    Friend WithEvents CityLabel As System.Windows.Forms.Label
    Friend WithEvents CityTextBox As Example.BoundTextBox
    Friend WithEvents NewButton As System.Windows.Forms.Button
    Friend WithEvents EditButton As System.Windows.Forms.Button
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents SaveButton As System.Windows.Forms.Button
    Friend WithEvents UndoButton As System.Windows.Forms.Button
    Friend WithEvents FirstButton As System.Windows.Forms.Button
    Friend WithEvents PriorButton As System.Windows.Forms.Button
    Friend WithEvents NextButton As System.Windows.Forms.Button
    Friend WithEvents LastButton As System.Windows.Forms.Button

End Class
