Imports System.Resources
Imports Ralnorix.MachineLicense40

Namespace CrystalClearEssentials2
''' <summary>
''' Shows the add-in's licence status, verified from its licence settings, and installs a serial
''' number entered in frmSerialNumber.
''' </summary>
Public Class Subscription
    Inherits System.Windows.Forms.Form

    Public License As ClientLicense
    Friend InfoLabel As New Label With {.Dock = DockStyle.Fill, .Name = "InfoLabel"}
    Friend SerialButton As New Button With {.Text = "Enter Serial Number...", .Dock = DockStyle.Bottom, .Name = "SerialButton"}
    Friend CloseButton As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .Name = "CloseButton", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Subscription"
        ClientSize = New Size(400, 240)
        ' InfoLabel goes in first because WinForms docks the last-added control first: CloseButton
        ' takes the bottom edge, SerialButton sits above it, and the Fill label gets the rest.
        Controls.Add(InfoLabel)
        Controls.Add(SerialButton)
        Controls.Add(CloseButton)
        ' Esc clicks CloseButton. Its DialogResult of Cancel closes the form when the form is
        ' shown with ShowDialog.
        CancelButton = CloseButton
        AddHandler SerialButton.Click, AddressOf SerialButton_Click
        ' The reader and its resource stream live only for the ClientLicense constructor call.
        Using reader As New Extensions.DeserializingResourceReader(GetType(Subscription).Assembly.GetManifestResourceStream("CrystalClearEssentials2.LicenseSettings.resources"))
            License = New ClientLicense(reader)
        End Using
        ' The label is filled before the form is first shown, from a verification run while the
        ' form is built.
        InfoLabel.Text = CertificateInfo.GetCertificateInfo(False, License.VerifyLicense(False), License)
    End Sub

    Private Sub SerialButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New frmSerialNumber
            ' Cancelling the dialog leaves both the licence and the label unchanged.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The serial is read inside the Using block, before the dialog is disposed.
            Dim result As InstallErrorResults = License.InstallLicense(dialog.SerialTextBox.Text, InstallationModes.SyncActivationRequired)
            ' Shows the install result's description, a line break, then the status verified again
            ' after the install.
            InfoLabel.Text = License.GetResultDescription(result) & cAspectBase.NewLineBreak & CertificateInfo.GetCertificateInfo(False, License.VerifyLicense(False), License)
        End Using
    End Sub

End Class
End Namespace
