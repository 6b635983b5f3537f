' Example: the library's CodeEntryControl in a form, checking codes against the add-in's licence
' settings and showing what its LicenseCodeEntered event reports.
Imports Ralnorix.MachineLicense40

Module Program

    Sub Main()
        Dim settings = GetType(CrystalClearEssentials2.Plugin).Assembly.GetManifestResourceStream("CrystalClearEssentials2.LicenseSettings.resources")
        Dim form As New Form With {.Text = "Code entry", .ClientSize = New Drawing.Size(420, 90)}
        Dim entry As New CodeEntryControl With {.Dock = DockStyle.Top, .License = New ClientLicense(New System.Resources.Extensions.DeserializingResourceReader(settings))}
        Dim status As New Label With {.Dock = DockStyle.Bottom, .Text = "Type or paste an installation code."}
        AddHandler entry.LicenseCodeEntered, Sub(sender, e) status.Text = "LicenseCodeEntered: checked " & e.ValidationChecked & ", valid " & e.IsValid & ", code " & If(entry.InstallCode, "(not valid)")
        form.Controls.Add(entry)
        form.Controls.Add(status)
        Application.Run(form)
    End Sub

End Module
