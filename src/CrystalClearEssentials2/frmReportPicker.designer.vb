Namespace CrystalClearEssentials2
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmReportPicker
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.AvailableList = New System.Windows.Forms.ListView()
        Me.AvailableColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.AddButton = New System.Windows.Forms.Button()
        Me.RemoveButton = New System.Windows.Forms.Button()
        Me.RemoveAllButton = New System.Windows.Forms.Button()
        Me.SelectedList = New System.Windows.Forms.ListView()
        Me.SelectedColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.MoveUpButton = New System.Windows.Forms.Button()
        Me.MoveDownButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.OpenMainButton = New System.Windows.Forms.Button()
        Me.InstructionsBox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'AvailableList
        '
        Me.AvailableList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.AvailableColumn})
        Me.AvailableList.Location = New System.Drawing.Point(12, 290)
        Me.AvailableList.MultiSelect = False
        Me.AvailableList.Name = "AvailableList"
        Me.AvailableList.ShowItemToolTips = True
        Me.AvailableList.Size = New System.Drawing.Size(475, 236)
        Me.AvailableList.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.AvailableList.TabIndex = 14
        Me.AvailableList.UseCompatibleStateImageBehavior = False
        Me.AvailableList.View = System.Windows.Forms.View.Details
        '
        'AvailableColumn
        '
        Me.AvailableColumn.Text = "Available Fields (DEV MODE)"
        Me.AvailableColumn.Width = 200
        '
        'AddButton
        '
        Me.AddButton.Location = New System.Drawing.Point(135, 259)
        Me.AddButton.Name = "AddButton"
        Me.AddButton.Size = New System.Drawing.Size(70, 25)
        Me.AddButton.TabIndex = 16
        Me.AddButton.Text = "Add Field"
        Me.AddButton.UseVisualStyleBackColor = True
        '
        'RemoveButton
        '
        Me.RemoveButton.Location = New System.Drawing.Point(284, 259)
        Me.RemoveButton.Name = "RemoveButton"
        Me.RemoveButton.Size = New System.Drawing.Size(70, 25)
        Me.RemoveButton.TabIndex = 17
        Me.RemoveButton.Text = "Remove Field"
        Me.RemoveButton.UseVisualStyleBackColor = True
        '
        'RemoveAllButton
        '
        Me.RemoveAllButton.Location = New System.Drawing.Point(493, 210)
        Me.RemoveAllButton.Name = "RemoveAllButton"
        Me.RemoveAllButton.Size = New System.Drawing.Size(86, 43)
        Me.RemoveAllButton.TabIndex = 19
        Me.RemoveAllButton.Text = "No Sort"
        Me.RemoveAllButton.UseVisualStyleBackColor = True
        '
        'SelectedList
        '
        Me.SelectedList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.SelectedColumn})
        Me.SelectedList.Location = New System.Drawing.Point(12, 75)
        Me.SelectedList.MultiSelect = False
        Me.SelectedList.Name = "SelectedList"
        Me.SelectedList.Size = New System.Drawing.Size(475, 178)
        Me.SelectedList.TabIndex = 20
        Me.SelectedList.UseCompatibleStateImageBehavior = False
        Me.SelectedList.View = System.Windows.Forms.View.Details
        '
        'SelectedColumn
        '
        Me.SelectedColumn.Text = "Selected Fields"
        Me.SelectedColumn.Width = 471
        '
        'SaveButton
        '
        Me.SaveButton.Location = New System.Drawing.Point(493, 161)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(86, 43)
        Me.SaveButton.TabIndex = 22
        Me.SaveButton.Text = "Save Options"
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.CloseButton.Location = New System.Drawing.Point(493, 466)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(86, 60)
        Me.CloseButton.TabIndex = 23
        Me.CloseButton.Text = "View Report"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'MoveUpButton
        '
        Me.MoveUpButton.Location = New System.Drawing.Point(493, 99)
        Me.MoveUpButton.Name = "MoveUpButton"
        Me.MoveUpButton.Size = New System.Drawing.Size(86, 25)
        Me.MoveUpButton.TabIndex = 24
        Me.MoveUpButton.Text = "Add All"
        Me.MoveUpButton.UseVisualStyleBackColor = True
        '
        'MoveDownButton
        '
        Me.MoveDownButton.Location = New System.Drawing.Point(493, 130)
        Me.MoveDownButton.Name = "MoveDownButton"
        Me.MoveDownButton.Size = New System.Drawing.Size(86, 25)
        Me.MoveDownButton.TabIndex = 25
        Me.MoveDownButton.Text = "Remove All"
        Me.MoveDownButton.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.BackColor = System.Drawing.Color.LightGreen
        Me.OkButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OkButton.Location = New System.Drawing.Point(493, 6)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(86, 60)
        Me.OkButton.TabIndex = 33
        Me.OkButton.Text = "Main Menu"
        Me.OkButton.UseVisualStyleBackColor = False
        '
        'OpenMainButton
        '
        Me.OpenMainButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OpenMainButton.Location = New System.Drawing.Point(493, 377)
        Me.OpenMainButton.Name = "OpenMainButton"
        Me.OpenMainButton.Size = New System.Drawing.Size(86, 60)
        Me.OpenMainButton.TabIndex = 34
        Me.OpenMainButton.Text = "DEV MODE!"
        Me.OpenMainButton.UseVisualStyleBackColor = True
        '
        'InstructionsBox
        '
        Me.InstructionsBox.BackColor = System.Drawing.SystemColors.Control
        Me.InstructionsBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.InstructionsBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InstructionsBox.Location = New System.Drawing.Point(12, 12)
        Me.InstructionsBox.Multiline = True
        Me.InstructionsBox.Name = "InstructionsBox"
        Me.InstructionsBox.Size = New System.Drawing.Size(475, 43)
        Me.InstructionsBox.TabIndex = 36
        Me.InstructionsBox.Text = "Click on report fields and order that you want the fields to appear in the report" &
    "."
        '
        'frmReportPicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(587, 539)
        Me.Controls.Add(Me.InstructionsBox)
        Me.Controls.Add(Me.OpenMainButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.MoveDownButton)
        Me.Controls.Add(Me.MoveUpButton)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.SelectedList)
        Me.Controls.Add(Me.RemoveAllButton)
        Me.Controls.Add(Me.RemoveButton)
        Me.Controls.Add(Me.AddButton)
        Me.Controls.Add(Me.AvailableList)
        Me.Name = "frmReportPicker"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Crystal Clear Essentials"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents AvailableList As System.Windows.Forms.ListView
    Friend WithEvents AddButton As System.Windows.Forms.Button
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents RemoveAllButton As System.Windows.Forms.Button
    Friend WithEvents SelectedList As System.Windows.Forms.ListView
    Friend WithEvents SaveButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents MoveUpButton As System.Windows.Forms.Button
    Friend WithEvents MoveDownButton As System.Windows.Forms.Button
    Friend WithEvents AvailableColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents SelectedColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents OpenMainButton As System.Windows.Forms.Button
    Friend WithEvents InstructionsBox As System.Windows.Forms.TextBox
End Class
End Namespace
