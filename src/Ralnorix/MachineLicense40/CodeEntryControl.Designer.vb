Namespace Ralnorix.MachineLicense40
    Partial Class CodeEntryControl
        Inherits System.Windows.Forms.UserControl

        'UserControl overrides dispose to clean up the component list.
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            RemoveHandlers(disposing)

            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ' Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Friend WithEvents Entry1 As System.Windows.Forms.TextBox
        Friend WithEvents Entry2 As System.Windows.Forms.TextBox
        Friend WithEvents Entry3 As System.Windows.Forms.TextBox
        Friend WithEvents Entry4 As System.Windows.Forms.TextBox
        Friend WithEvents Entry5 As System.Windows.Forms.TextBox
        Friend WithEvents ToolTipCec As System.Windows.Forms.ToolTip
        Friend WithEvents Entry6 As System.Windows.Forms.TextBox

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Me.Entry1 = New System.Windows.Forms.TextBox
            Me.Entry2 = New System.Windows.Forms.TextBox
            Me.Entry3 = New System.Windows.Forms.TextBox
            Me.Entry4 = New System.Windows.Forms.TextBox
            Me.Entry5 = New System.Windows.Forms.TextBox
            Me.Entry6 = New System.Windows.Forms.TextBox
            Me.ToolTipCec = New System.Windows.Forms.ToolTip(Me.components)
            Me.SuspendLayout()
            '
            'Entry1
            '
            Me.Entry1.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.Entry1.Location = New System.Drawing.Point(56, 0)
            Me.Entry1.MaxLength = 5
            Me.Entry1.Name = "txtEntry1"
            Me.Entry1.Size = New System.Drawing.Size(40, 20)
            Me.Entry1.TabIndex = 0
            '
            'Entry2
            '
            Me.Entry2.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.Entry2.Location = New System.Drawing.Point(0, 0)
            Me.Entry2.MaxLength = 5
            Me.Entry2.Name = "txtEntry2"
            Me.Entry2.Size = New System.Drawing.Size(48, 20)
            Me.Entry2.TabIndex = 1
            '
            'Entry3
            '
            Me.Entry3.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.Entry3.Location = New System.Drawing.Point(104, 0)
            Me.Entry3.MaxLength = 5
            Me.Entry3.Name = "txtEntry3"
            Me.Entry3.Size = New System.Drawing.Size(40, 20)
            Me.Entry3.TabIndex = 2
            '
            'Entry4
            '
            Me.Entry4.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.Entry4.Location = New System.Drawing.Point(152, 0)
            Me.Entry4.MaxLength = 5
            Me.Entry4.Name = "txtEntry4"
            Me.Entry4.Size = New System.Drawing.Size(48, 20)
            Me.Entry4.TabIndex = 3
            '
            'Entry5
            '
            Me.Entry5.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.Entry5.Location = New System.Drawing.Point(208, 0)
            Me.Entry5.MaxLength = 5
            Me.Entry5.Name = "txtEntry5"
            Me.Entry5.Size = New System.Drawing.Size(48, 20)
            Me.Entry5.TabIndex = 4
            '
            'Entry6
            '
            Me.Entry6.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.Entry6.Location = New System.Drawing.Point(264, 0)
            Me.Entry6.MaxLength = 5
            Me.Entry6.Name = "txtEntry6"
            Me.Entry6.Size = New System.Drawing.Size(48, 20)
            Me.Entry6.TabIndex = 5
            '
            'CodeEntryControl
            '
            Me.Controls.Add(Me.Entry6)
            Me.Controls.Add(Me.Entry5)
            Me.Controls.Add(Me.Entry4)
            Me.Controls.Add(Me.Entry3)
            Me.Controls.Add(Me.Entry2)
            Me.Controls.Add(Me.Entry1)
            Me.Name = "CodeEntryControl"
            Me.Size = New System.Drawing.Size(320, 24)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

    End Class
End Namespace
