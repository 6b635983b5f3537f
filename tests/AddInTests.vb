Imports System.IO
Imports Act.UI
Imports Act.UI.Core
Imports CrystalClearEssentials2
Imports Microsoft.Win32

''' <summary>
''' The add-in loaded by the host stand-in as the host does, logged on, its menus, picker
''' and viewer. The registry values and folders the add-in reads are laid out for each test.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class AddInTests

    ''' <summary>
    ''' A new folder under the temp path for each test, holding the "db" tree the reports come from
    ''' and the "act" folder that ccrpt.ini is written to; CleanUp deletes it with everything in it.
    ''' </summary>
    Private root As String
    ''' <summary>
    ''' The ChiroTouchData folder under root\db, which the picker lists when no Export Files setting
    ''' names another folder (Sales.rpt and Stock.rpt in PickerListsMovesSavesAndRestores, Other.rpt
    ''' in PickerListsTheFolderNamedInExportFiles).
    ''' </summary>
    Private reports As String
    Private app As ActApplication
    Private addIn As IPlugin

    <SetUp>
    Public Sub LayOut()
        ' A GUID in "N" form gives 32 hex digits with no dashes, so no two tests share a folder
        ' even when a CleanUp failed.
        root = Path.Combine(Path.GetTempPath(), "ccre-" & Guid.NewGuid.ToString("N"))
        reports = Path.Combine(root, "db", "ChiroTouchData")
        Directory.CreateDirectory(reports)
        Directory.CreateDirectory(Path.Combine(root, "act"))
        ' The file contents fix the sizes the viewer reports: "sales report" is 12 characters and
        ' "stock report data" 17, which is why the viewer tests look for "Sales.rpt (12 bytes)"
        ' and "Stock.rpt (17 bytes)" and can tell which file was opened.
        File.WriteAllText(Path.Combine(reports, "Sales.rpt"), "sales report")
        File.WriteAllText(Path.Combine(reports, "Stock.rpt"), "stock report data")
        ' "~Reports" gives a menu under Silent, "~~Sales" a submenu under it, and each "--
        ' Caption|path" line an entry; the blank line and "a comment" give no entry, so
        ' Silent.Reports.Sales ends up with exactly Monthly Sales and Stock List.
        WriteIni("~Reports", "~~Sales", "-- Monthly Sales|" & Path.Combine(reports, "Sales.rpt"), "", "a comment", "-- Stock List|" & Path.Combine(reports, "Stock.rpt"))
        ' The add-in reads this install location to find ccrpt.ini, which WriteIni writes to
        ' root\act.
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\Act.Framework")
            k.SetValue("CurrentInstallLocation", Path.Combine(root, "act"))
        End Using
        ' DatabasePath is root\db; the reports folder listed by the picker is its ChiroTouchData
        ' subfolder.
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\ChiroTouch\ChiroTouch")
            k.SetValue("DatabasePath", Path.Combine(root, "db"))
        End Using
        ' Under Mono a stream opens the picker's "C:\Example Dealer Data\..." as "C:/Example Dealer
        ' Data/..." in the working folder, while File.Exists looks for a file of that whole name:
        ' "C:" links to the root, and that name links to the file in "/Example Dealer Data", which
        ' starts empty.
        Directory.CreateDirectory("/Example Dealer Data")
        ' Rewriting the file at every set-up drops any selection saved by an earlier test, so each
        ' picker opens with nothing restored.
        File.WriteAllText("/Example Dealer Data/SelectedReportFields.txt", "")
        If Not Directory.Exists("C:") Then Process.Start("ln", "-s / C:").WaitForExit()
        ' -sf replaces a link left by an earlier run; on Linux the backslashes are ordinary
        ' characters, so the second argument names a single file in the working folder.
        Process.Start("ln", "-sf ""/Example Dealer Data/SelectedReportFields.txt"" ""C:\Example Dealer Data\SelectedReportFields.txt""").WaitForExit()

        ' The host is built and the add-in loaded the same way HostProgram does it, by type name
        ' through IPlugin, but with no logon; each test logs on itself, after it has written the
        ' ini it needs.
        app = New ActApplication
        addIn = CType(Activator.CreateInstance(GetType(CrystalClearEssentials2.Plugin).Assembly.GetType("CrystalClearEssentials2.Plugin")), IPlugin)
        addIn.OnLoad(app)
    End Sub

    <TearDown>
    Public Sub CleanUp()
        ' The "/Example Dealer Data" folder and the links outside root are kept and reused by the
        ' next set-up.
        app.Dispose()
        Directory.Delete(root, True)
    End Sub

    Private Sub WriteIni(ByVal ParamArray lines As String())
        ' The whole file is overwritten; menus are built from it at logon, so a test calls this
        ' before app.Logon.
        File.WriteAllLines(Path.Combine(root, "act", "ccrpt.ini"), lines)
    End Sub

    Private Function Find(ByVal urn As String) As CommandBarControl
        ' A urn is the dotted path of captions under Silent; the lookup yields Nothing when no
        ' such item exists, which the duplicate-caption test relies on.
        Return app.Explorer.CommandBarCollection("mnuMain").ControlCollection(urn)
    End Function

    Private Function Captions(ByVal urn As String) As String()
        ' Captions come back in menu order, so the assertions check order as well as content.
        Return Find(urn).SubItems.Select(Function(c) c.MenuItem.Text).ToArray()
    End Function

    Private Const About As String = "Silent.AboutCrystalClearReportsEssentialsMenu"

    <Test>
    Public Sub LogonRecordsTheSessionAndAddsOneAboutItem()
        ' Set first so that the assertion after Logoff shows that Logoff itself clears the flag.
        CrystalClearEssentials2.Plugin.blnHavePassword = True
        app.Logon("/data/demo.pad", "alice")
        Assert.That(CrystalClearEssentials2.Plugin.sDatabasePad, [Is].EqualTo("/data/demo.pad"))
        Assert.That(CrystalClearEssentials2.Plugin.sUsername, [Is].EqualTo("alice"))
        Assert.That(Find(About).MenuItem.Text, [Is].EqualTo("About Crystal Clear Essentials Plugin..."))

        app.Logoff()
        Assert.That(CrystalClearEssentials2.Plugin.blnHavePassword, [Is].False)
        app.Logon("/data/demo.pad", "alice")
        ' After a logoff and a second logon, there is still just one About item: logging on again
        ' does not add another.
        Assert.That(Find("Silent").SubItems.Where(Function(c) c.Urn = About).Count, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub IniMenusStandUnderSilentAtLogonAndGoAtLogoff()
        app.Logon("/data/demo.pad", "alice")
        Assert.That(Captions("Silent"), [Is].EqualTo({"About Crystal Clear Essentials Plugin...", "Reports"}))
        Assert.That(Captions("Silent.Reports"), [Is].EqualTo({"Sales"}))
        Assert.That(Captions("Silent.Reports.Sales"), [Is].EqualTo({"Monthly Sales", "Stock List"}))

        app.Logoff()
        ' Logoff removes the ini menus, but the About item stays under Silent.
        Assert.That(Captions("Silent"), [Is].EqualTo({"About Crystal Clear Essentials Plugin..."}))
    End Sub

    <Test>
    Public Sub ReportEntryOpensItsOwnFile()
        app.Logon("/data/demo.pad", "alice")
        ' The entry goes straight to the viewer, so no picker handler is passed.
        Dim shown As String = ViewerText(Sub() Find("Silent.Reports.Sales.Stock List").MenuItem.PerformClick())
        Assert.That(shown, [Does].Contain("Stock.rpt (17 bytes)"))
    End Sub

    <Test>
    Public Sub RepeatedReportCaptionStopsTheMenusWithAnError()
        ' Two entries with the same caption under one submenu; the logon then shows a message box
        ' naming ArgumentException, and no Monthly item is left, not even the first of the two.
        WriteIni("~Reports", "~~Sales", "-- Monthly|a.rpt", "-- Monthly|b.rpt")
        Dim shown = Dialogs.Messages(Sub() app.Logon("/data/demo.pad", "alice"))
        Assert.That(shown.First(), [Does].Contain("ArgumentException"))
        Assert.That(Find("Silent.Reports.Sales.Monthly"), [Is].Null)
    End Sub

    ''' <summary>Runs the action, which opens the viewer on its own thread, and closes the viewer.</summary>
    Private Function ViewerText(ByVal action As Action, Optional ByVal onPicker As Action(Of frmReportPicker) = Nothing) As String
        ' Set by the handler on the viewer's thread and polled here; it stays Nothing until a
        ' viewer has appeared.
        Dim shown As String = Nothing
        Dim errors As New List(Of String)
        Dialogs.Handle(Sub()
                           action()
                           Dim deadline = Now.AddSeconds(20)
                           ' DoEvents keeps this thread's messages moving while waiting, and the
                           ' 20-second limit stops a viewer that never opens from hanging the
                           ' test.
                           While shown Is Nothing AndAlso Now < deadline
                               Application.DoEvents()
                               Threading.Thread.Sleep(50)
                           End While
                           ' Half a second is more than two of the watcher's 200 ms polls, so a
                           ' form opened as the viewer closes is still seen before Handle stops
                           ' watching.
                           Threading.Thread.Sleep(500)
                       End Sub,
                       Sub(f)
                           If TypeOf f Is frmReportPicker Then
                               onPicker(CType(f, frmReportPicker))
                           ElseIf TypeOf f Is frmCrystalViewer Then
                               ' The status label's text is added on its own because it is not
                               ' among the form's controls, so AllText does not reach it; it
                               ' carries the "database - user" text checked later.
                               shown = String.Join(" ", Dialogs.AllText(f)) & " " & CType(f, frmCrystalViewer).StatusLabel.Text
                               f.Close()
                           Else
                               ' Any other form, such as an error message box, is recorded and
                               ' closed, and the assertion below then fails the test.
                               errors.Add(String.Join(" ", Dialogs.AllText(f)))
                               f.Close()
                           End If
                       End Sub)
        Assert.That(errors, [Is].Empty)
        Return shown
    End Function

    ''' <summary>Opens the picker from the About item and runs the handler on it.</summary>
    Private Function WithPicker(ByVal onPicker As Action(Of frmReportPicker)) As List(Of String)
        Dim others As New List(Of String)
        ' Every call logs on again, so a second WithPicker in the same test runs after another
        ' logon, with no logoff in between.
        app.Logon("/data/demo.pad", "alice")
        Dialogs.Handle(Sub() Find(About).MenuItem.PerformClick(),
                       Sub(f)
                           If TypeOf f Is frmReportPicker Then
                               onPicker(CType(f, frmReportPicker))
                           Else
                               ' Each form other than the picker is recorded as its type name
                               ' followed by its texts, which lets tests check both a message
                               ' (OkWithNoSelectionAsksForAReport) and which form opened
                               ' (DevModeOpensForm1).
                               others.Add(f.GetType.Name & ": " & String.Join(" ", Dialogs.AllText(f)))
                               f.Close()
                           End If
                       End Sub)
        Return others
    End Function

    Private Shared Function Items(ByVal list As ListView) As String()
        ' Item texts may be Windows paths; turning backslashes into slashes lets Path.GetFileName
        ' on Mono keep only the name, e.g. "C:\x\Sales.rpt" gives "Sales.rpt".
        Return list.Items.Cast(Of ListViewItem).Select(Function(i) Path.GetFileName(i.Text.Replace("\", "/"))).ToArray()
    End Function

    Private Shared Sub Click(ByVal picker As Form, ByVal name As String)
        ' Buttons are looked up by name among the form's direct controls only, not in nested
        ' containers.
        CType(picker.Controls(name), Button).PerformClick()
    End Sub

    <Test>
    Public Sub PickerListsMovesSavesAndRestores()
        Dim firstSeen As String() = Nothing
        WithPicker(Sub(p)
                       Dim available = CType(p.Controls("AvailableList"), ListView)
                       Dim selected = CType(p.Controls("SelectedList"), ListView)
                       firstSeen = Items(available)
                       ' Stock is added before Sales, so the selected list reads Stock, Sales;
                       ' only the MoveUp on its second item turns it into Sales, Stock, so the
                       ' restored order shows that both the move and the save took effect.
                       available.Items(1).Selected = True
                       Click(p, "AddButton")
                       available.Items(0).Selected = True
                       Click(p, "AddButton")
                       selected.Items(1).Selected = True
                       Click(p, "MoveUpButton")
                       Click(p, "SaveButton")
                       Click(p, "CloseButton")
                   End Sub)
        Assert.That(firstSeen, [Is].EqualTo({"Sales.rpt", "Stock.rpt"}))

        Dim restored As String() = Nothing
        ' The saved list is read back from the file by a new picker opened after a new logon.
        WithPicker(Sub(p)
                       restored = Items(CType(p.Controls("SelectedList"), ListView))
                       p.Close()
                   End Sub)
        Assert.That(restored, [Is].EqualTo({"Sales.rpt", "Stock.rpt"}))
    End Sub

    <Test>
    Public Sub PickerListsTheFolderNamedInExportFiles()
        Dim other = Path.Combine(root, "other")
        Directory.CreateDirectory(other)
        File.WriteAllText(Path.Combine(other, "Other.rpt"), "other")
        Dim setting = Path.Combine(Application.StartupPath, "CustomReports", "Export Files")
        Directory.CreateDirectory(Path.GetDirectoryName(setting))
        ' The Export Files setting is a file whose first line is a folder path; with it present,
        ' the picker lists only that folder's reports.
        File.WriteAllText(setting, other & Environment.NewLine)
        Dim listed As String() = Nothing
        Try
            WithPicker(Sub(p)
                           listed = Items(CType(p.Controls("AvailableList"), ListView))
                           p.Close()
                       End Sub)
        Finally
            ' The setting is deleted even when the picker fails, so that later tests list the
            ' reports folder again.
            File.Delete(setting)
        End Try
        Assert.That(listed, [Is].EqualTo({"Other.rpt"}))
    End Sub

    <Test>
    Public Sub OkWithNoSelectionAsksForAReport()
        Dim others = WithPicker(Sub(p)
                                    Click(p, "OkButton")
                                    p.Close()
                                End Sub)
        ' The message box must be the only other form, so OK with nothing selected opens no
        ' viewer.
        Assert.That(others.Single(), [Does].Contain("Please select a report."))
    End Sub

    <Test>
    Public Sub DevModeOpensForm1()
        Dim others = WithPicker(Sub(p)
                                    Click(p, "OpenMainButton")
                                    p.Close()
                                End Sub)
        Assert.That(others.Single(), [Does].StartWith("Form1"))
    End Sub

    <Test>
    Public Sub PickedReportOpensInTheViewerAndClosesCleanly()
        app.Logon("/data/demo.pad", "alice")
        Dim shown As String = ViewerText(Sub() Find(About).MenuItem.PerformClick(),
                                         Sub(p)
                                             ' Item 0 is Sales.rpt, so the viewer must report 12
                                             ' bytes, and its status text must show the database
                                             ' file and user name given at logon.
                                             CType(p.Controls("AvailableList"), ListView).Items(0).Selected = True
                                             Click(p, "OkButton")
                                         End Sub)
        Assert.That(shown, [Does].Contain("Sales.rpt (12 bytes)"))
        Assert.That(shown, [Does].Contain("/data/demo.pad - alice"))
    End Sub

End Class
