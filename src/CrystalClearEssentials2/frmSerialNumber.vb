' Dialog that returns OK or Cancel from its buttons, Enter or Escape.
Namespace CrystalClearEssentials2
Public Class frmSerialNumber

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Me_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.AcceptButton = Me.OkButton
        ' MyBase reaches the form's Escape-key property, since CancelButton here names the button
        ' field.
        MyBase.CancelButton = Me.CancelButton

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        ' Setting DialogResult closes a dialog shown with ShowDialog and returns this value.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
End Namespace
