Imports Act.UI
Imports Act.Framework
Imports System.Threading
Imports Microsoft.Win32

Namespace CrystalClearEssentials2
''' <summary>
''' Summary description for CrystalClearReports_Essentials
''' </summary>
''' 
Public Class Plugin
    Implements IPlugin

    ''' <summary>
    ''' Plugin state lives in instance fields used by both the UI thread and each report thread
    ''' started by StartThread.
    ''' </summary>
    Dim ACTAPP As ActApplication                        ' ActApplication object to work with.
    Public MyForm1 As Form1                             ' A reference to a Windows Form to create.
    Public ACTFM As ActFramework                        ' Variable to hold the ActFramework object.
    Dim line As String = ""
    Dim CCList As New ArrayList                         ' Variable to hold the CC Reports Definition File Contents.
    Dim PreCCList As New ArrayList
    Dim blnStart As Boolean
    Dim intButtonArrayIndex As Integer
    Dim parentMenu As String                            ' Top level menu of the current menu line
    Dim subMenu As String                               ' Sub menu of the current menu line
    Dim reportCaption As String                         ' Report caption of the current menu line
    Public colMenuItems As New Collection               ' Collection of menu items
    ''' <summary>
    ''' Shared fields hold one value per process; each logon overwrites the database path and user
    ''' name.
    ''' </summary>
    Public Shared strReportName As String               ' Variable to hold the full path to the report being passed in the Command String
    Public Shared sDatabasePad As String                ' Variable to hold the database ID of the current database
    Public Shared sUsername As String                   ' Variable to hold the username of the person logging in.
    Public Shared sPassword As String
    Public Shared blnHavePassword As Boolean
    Public MyText As String                             ' Variable to store the Text of the Menu Item in.
    Dim selectedReportFile As String = String.Empty     ' Report file chosen in the report picker
    Dim blnDEBUG As Boolean = False
    Dim thdPrintreport As System.Threading.Thread       ' A Thread object.

    ''' <summary>
    ''' This sub will occur when the actPlugin is loaded.
    ''' It passes a reference to the ActApplication object as App.
    ''' No Code should appear here, everything that needs to be setup
    ''' Should be put in Before Logon or After Logon of ACT!
    ''' </summary>
    ''' <param name="App">
    ''' An ActApplication object that you can reference
    ''' in order to automate ACT! functions.
    ''' </param>

    Public Sub OnLoad(ByVal App As ActApplication) Implements IPlugin.OnLoad
        ' Assign the ActApplication object to a public reference,
        ' So that other procedures can easily access it.
        Try
            ' Handlers attached before a failing line stay attached, since the Catch only reports
            ' the error.
            ACTAPP = App
            ACTFM = ACTAPP.ActFramework
            AddHandler ACTAPP.BeforeLogon, AddressOf ACTAPP_BeforeLogon
            AddHandler ACTAPP.BeforeLogoff, AddressOf ACTAPP_BeforeLogoff
            AddHandler ACTAPP.AfterLogon, AddressOf ACTAPP_AfterLogon
            AddHandler ACTAPP.AfterLogoff, AddressOf ACTAPP_AfterLogoff
            AddHandler ACTAPP.Shutdown, AddressOf ACTAPP_Shutdown
            AddHandler ACTAPP.UIClosing, AddressOf ACTAPP_ActClosing
            ' CType to Form throws InvalidCastException if the application object is not a Form,
            ' and the two handlers are then skipped.
            AddHandler CType(ACTAPP, Form).Closing, AddressOf Form1_Closing
            AddHandler CType(ACTAPP, Form).Closed, AddressOf Form1_Closed
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub Form1_Closed(ByVal Sender As Object, ByVal e As EventArgs)
    End Sub


    Private Sub Form1_Closing(ByVal Sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    End Sub

    Private Sub ACTAPP_BeforeLogon(ByVal Sender As System.Object, ByVal e As System.EventArgs)


    End Sub


    Private Sub ACTAPP_AfterLogoff(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        RemoveCCMenus()
    End Sub

    Private Sub ACTAPP_ActClosing(ByVal Sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub ACTAPP_AfterLogon(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        Try
            AddHandler ACTAPP.ActFramework.Database.BeforeDatabaseLock, AddressOf ACTAPP_BeforeDatabaseLock
            ' Path of the PAD file opened at this logon, kept in the Shared field.
            sDatabasePad = Me.ACTAPP.PADFileToOpen.ToString
            sUsername = ACTFM.CurrentUser.UserLogOn.ToString
            ' The parent URN is "Silent", the text before the last dot, so that menu must already
            ' exist in mnuMain.
            AddMenuItem("Silent.AboutCrystalClearReportsEssentialsMenu", "About Crystal Clear Essentials Plugin...", AddressOf LaunchReportsPickerForm)
            ReadCCMenus()
            AddCCMenus()
            ACTFM = ACTAPP.ActFramework
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub ACTAPP_BeforeLogoff(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        ' The password flag is cleared at each logoff so the next session starts without one.
        blnHavePassword = False
    End Sub

    Private Sub ACTAPP_Shutdown(ByVal Sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Public Sub ACTAPP_BeforeDatabaseLock(ByVal obj As System.Object, ByVal LockInfo As Act.Framework.Database.DatabaseLockInformation)
    End Sub

    ''' <summary>
    ''' Add a menu item to the ACT! menu system.
    ''' </summary>
    ''' <param name="urn">The menu item's URN.</param>   
    ''' <param name="MenuText">The menu item's MenuText.</param>
    ''' <param name="Handler">The menu item's CommandHandler.</param>
    ''' <remarks>
    ''' If a menu item with the same URN already exists, it will be overwritten.
    ''' </remarks>
    Sub AddMenuItem(ByVal urn As String, ByVal MenuText As String, ByVal Handler As CommandHandler)

        ' Removing first keeps a second call with the same URN, such as one at a later logon, from
        ' adding a duplicate entry.
        If MenuItemExists(urn) Then
            Me.RemoveMenuItem(urn)
        End If

        ' The parent must already be in mnuMain under the URN minus its last segment, so parents
        ' are added before their children.
        Dim parentControl As Act.UI.Core.CommandBarControl = ACTAPP.Explorer.CommandBarCollection("mnuMain").ControlCollection(Me.GetParentControlURN(urn))

        Dim item As New Act.UI.Core.CommandBarButton(MenuText, MenuText, Nothing, urn, Nothing, Nothing) With {.DisplayStyle = Act.UI.Core.CommandBarControl.ItemDisplayStyle.DefaultTextOnly}
        ' The command is registered under the same URN as the button, which is how a click reaches
        ' Handler.
        ACTAPP.RegisterCommand(urn, Handler, Act.UI.RegisterType.PopupCommand)
        parentControl.AddSubItem(item)

    End Sub

    ''' <summary>
    ''' Check if a menu item exists.
    ''' </summary>
    ''' <param name="urn">The menu item's URN.</param>
    ''' <returns>True if the menu item exists, false otherwise.</returns>
    Function MenuItemExists(ByVal urn As String) As Boolean

        Return (ACTAPP.Explorer.CommandBarCollection("mnuMain").ControlCollection(urn) IsNot Nothing)

    End Function

    ''' <summary>
    ''' Given a URN, return the parent control's URN.
    ''' </summary>
    ''' <param name="urn">The complete URN.</param>
    ''' <returns>The parent control's URN.</returns>
    Function GetParentControlURN(ByVal urn As String) As String

        ' Example: "Silent.Reports.Sales" gives "Silent.Reports". A URN with no dot makes
        ' LastIndexOf return -1, and Substring then throws ArgumentOutOfRangeException.
        Return urn.Substring(0, urn.LastIndexOf("."))

    End Function

    ''' <summary>
    ''' Remove a menu item from the ACT! menu system.
    ''' </summary>
    ''' <param name="urn">The URN of the menu item to remove.</param>
    ''' <remarks>
    ''' If the menu item does not exist, handle the error but don't crash.
    ''' </remarks>
    Sub RemoveMenuItem(ByVal urn As String)

        Try
            ' The command is revoked before the button is removed; any failure is swallowed and
            ' shown only when blnDEBUG is set.
            ACTAPP.RevokeCommand(urn)
            Dim controlToRemove As Act.UI.Core.CommandBarControl = ACTAPP.Explorer.CommandBarCollection("mnuMain").ControlCollection(urn)
            ACTAPP.Explorer.CommandBarCollection("mnuMain").ControlCollection(Me.GetParentControlURN(urn)).RemoveSubItem(controlToRemove)
        Catch ex As Exception
            If blnDEBUG Then
                MessageBox.Show("Remove Menu Error:" & ex.ToString)
                MessageBox.Show("Remove Menu Error:" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The actPlugin is about to be unloaded.
    ''' </summary>

    Public Sub OnUnLoad() Implements IPlugin.OnUnLoad

    End Sub

    ''' <summary>
    ''' Command handler for Item and Group entries, which only open submenus and launch nothing.
    ''' </summary>
    Sub NoOperation(ByVal text As String)

    End Sub

    Sub ReadCCMenus()
        ' The INI path comes from the registry; when the key is missing it becomes "\ccrpt.ini" at
        ' the root of the current drive. A missing file throws from this constructor, and nothing
        ' here catches it.
        Dim stmrIn As System.IO.StreamReader = New System.IO.StreamReader(GetACTInstallPath() & "\ccrpt.ini")

        PreCCList.Clear()
        colMenuItems.Clear()

        'read in all lines of the Inifile
        'and add each line as a menu item to the list
        Do
            ' ReadLine returns Nothing only at end of file, so blank lines are kept here and
            ' rejected later by CreateCCMenuItem.
            line = stmrIn.ReadLine
            If line IsNot Nothing Then
                PreCCList.Add(line)
            End If
        Loop While line IsNot Nothing
        stmrIn.Close()
        CreateMenuArray()
    End Sub

    Sub AddCCMenus()
        ' URNs: Item "Silent.<Caption>", Group "Silent.<ParentMenu>.<Caption>", Sub
        ' "Silent.<ParentMenu>.<SubMenu>.<Caption>". Entries are added in file order, so each
        ' parent line must come before its children. A caption containing a dot changes the parent
        ' URN.
        For Each CCMenuElement As CcMenuItem In CCList
            Select Case CCMenuElement.Kind

                Case "Item"
                    If MenuItemExists("Silent." & CCMenuElement.Caption) Then
                        RemoveMenuItem("Silent." & CCMenuElement.Caption)
                    End If
                    AddMenuItem("Silent." & CCMenuElement.Caption, CCMenuElement.Caption, AddressOf NoOperation)

                Case "Group"
                    If MenuItemExists("Silent." & CCMenuElement.ParentMenu & "." & CCMenuElement.Caption) Then
                        RemoveMenuItem("Silent." & CCMenuElement.ParentMenu & "." & CCMenuElement.Caption)
                    End If
                    AddMenuItem("Silent." & CCMenuElement.ParentMenu & "." & CCMenuElement.Caption, CCMenuElement.Caption, AddressOf NoOperation)

                Case "Sub"
                    If MenuItemExists("Silent." & CCMenuElement.ParentMenu & "." & CCMenuElement.SubMenu & "." & CCMenuElement.Caption) Then
                        RemoveMenuItem("Silent." & CCMenuElement.ParentMenu & "." & CCMenuElement.SubMenu & "." & CCMenuElement.Caption)
                    End If
                    ' Only report entries are bound to StartThread.
                    AddMenuItem("Silent." & CCMenuElement.ParentMenu & "." & CCMenuElement.SubMenu & "." & CCMenuElement.Caption, CCMenuElement.Caption, AddressOf StartThread)
            End Select
        Next
    End Sub

    Sub RemoveCCMenus()
        ' Walks backwards so each child is removed before its parent, the reverse of the order
        ' AddCCMenus adds them.
        For intCount As Integer = CCList.Count - 1 To 0 Step -1
            ' ArrayList items are Object, so Kind and Caption are resolved at run time.
            Select Case CStr(CCList.Item(intCount).Kind)
                Case "Item"
                    Try
                        If MenuItemExists("Silent." & CCList.Item(intCount).Caption) Then
                            RemoveMenuItem("Silent." & CCList.Item(intCount).Caption)
                        End If
                    Catch ex As Exception
                        If blnDEBUG Then
                            MessageBox.Show(CCList.Item(intCount).Caption)
                            MessageBox.Show("RemoveMenuItem Error:" & ex.ToString)
                            MessageBox.Show("RemoveMenuItem Error:" & ex.Message)
                        End If
                    End Try
                Case "Group"
                    Try
                        If MenuItemExists("Silent." & CCList.Item(intCount).ParentMenu & "." & CCList.Item(intCount).Caption) Then
                            RemoveMenuItem("Silent." & CCList.Item(intCount).ParentMenu & "." & CCList.Item(intCount).Caption)
                        End If
                    Catch ex As Exception
                        If blnDEBUG Then
                            MessageBox.Show(CCList.Item(intCount).Caption)
                            MessageBox.Show("RemoveMenuItem Error:" & ex.ToString)
                            MessageBox.Show("RemoveMenuItem Error:" & ex.Message)
                        End If
                    End Try
                Case "Sub"
                    Try
                        If MenuItemExists("Silent." & CCList.Item(intCount).ParentMenu & "." & CCList.Item(intCount).SubMenu & "." & CCList.Item(intCount).Caption) Then
                            RemoveMenuItem("Silent." & CCList.Item(intCount).ParentMenu & "." & CCList.Item(intCount).SubMenu & "." & CCList.Item(intCount).Caption)
                        End If

                    Catch ex As Exception
                        If blnDEBUG Then
                            MessageBox.Show(CCList.Item(intCount).Caption)
                            MessageBox.Show("RemoveMenuItem Error:" & ex.ToString)
                            MessageBox.Show("RemoveMenuItem Error:" & ex.Message)
                        End If
                    End Try
            End Select

        Next
    End Sub

    Sub CreateMenuArray()
        For Each CCItemPartString As String In PreCCList
            line = CCItemPartString
            ' Lines that are not menu lines come back as Nothing and are skipped.
            Dim menuItem As CcMenuItem = CreateCCMenuItem(line)

            If menuItem IsNot Nothing Then
                Try
                    CCList.Add(menuItem)
                Catch ex As Exception
                    If blnDEBUG Then
                        MessageBox.Show("Unable to add to the currentreportslist")
                        MessageBox.Show(ex.ToString)
                        MessageBox.Show(ex.Message)
                    End If
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses one INI line. "~Name" starts a top menu, "~~Name" a group under the last top menu,
    ''' and "--" a report under the last group. "~~" must be tested before "~", because every "~~"
    ''' line also starts with "~". The parentMenu, subMenu and reportCaption fields carry the
    ''' tree position from one line to the next.
    ''' </summary>
    Private Function CreateCCMenuItem(item As String) As CcMenuItem
        Dim intSeparator As Integer

        Dim myCCMenuItem As New CcMenuItem

        blnStart = True

        ' Set the CcMenuItem as a report item
        If item.Trim.StartsWith("--") Then
            ' Prefixes are tested on the trimmed line, but text is cut at fixed offsets of the raw
            ' line, so leading blanks shift the caption.
            myCCMenuItem.Kind = "Sub"
            intSeparator = item.IndexOf("|")
            myCCMenuItem.Caption = item.Substring(3, intSeparator - 3)
            Dim strLinkFile As String = Trim(item.Substring(intSeparator + 1, item.Length - (intSeparator + 1)))
            ' Collection.Add throws ArgumentException when the caption is already a key, so report
            ' captions must be unique within the file.
            colMenuItems.Add(strLinkFile, myCCMenuItem.Caption)
            reportCaption = item.Substring(3, intSeparator - 3)
            myCCMenuItem.Group = reportCaption

            ' Set the CcMenuItem as a SubMenuItem
        ElseIf item.Trim.StartsWith("~~") Then
            myCCMenuItem.Kind = "Group"
            myCCMenuItem.Caption = item.Substring(2)
            subMenu = item.Substring(2)
            ' A new group clears the report caption so it does not carry into the group's own
            ' entry.
            reportCaption = String.Empty

            ' Set the CcMenuItem as a ParentMenuItem
        ElseIf item.Trim.StartsWith("~") Then
            myCCMenuItem.Kind = "Item"
            myCCMenuItem.Caption = item.Substring(1)
            parentMenu = item.Substring(1)
            ' A new top menu resets group and caption, and later lines attach to it.
            subMenu = String.Empty
            reportCaption = String.Empty

        Else
            ' Blank lines and any other text fall here and yield Nothing.
            blnStart = False
        End If

        If Not blnStart Then
            Return Nothing
        End If

        ' Order numbers accepted lines in file order, continuing from the current counter value.
        myCCMenuItem.Order = intButtonArrayIndex
        myCCMenuItem.ParentMenu = parentMenu
        myCCMenuItem.SubMenu = subMenu
        ' For a report this repeats the caption set above; for Item and Group it is empty.
        myCCMenuItem.Group = reportCaption
        intButtonArrayIndex += 1

        Return myCCMenuItem

    End Function


    ''' <summary>
    ''' Create and start a thread that will launch a Report.
    ''' </summary>
    ''' <remarks>
    ''' This procedure should be called by a menu item
    ''' command handler.
    ''' </remarks>
    Public Sub StartThread(ByVal Text As String)

        Try
            Dim tstThreadStart As New ThreadStart(AddressOf RunRpt)

            thdPrintreport = New Thread(tstThreadStart)
            ' The viewer's Windows Forms dialog needs an STA thread, and the apartment must be set
            ' before Start.
            thdPrintreport.SetApartmentState(ApartmentState.STA)
            ' MyText is set before Start so RunRpt sees it.
            MyText = Text


        Catch exe As Exception
            MessageBox.Show(exe.ToString)
            MessageBox.Show(exe.Message)
        End Try

        Try
            thdPrintreport.Start()

        Catch exe As Exception
            MessageBox.Show(exe.ToString)
            MessageBox.Show(exe.Message)
        End Try

    End Sub

    ' -----------------------------------------------------------------
    '
    ' Need to Launch a child form to show a list of reports.
    '
    ' -----------------------------------------------------------------
    Private Sub LaunchReportsPickerForm()
        Dim objReportPicker As New frmReportPicker
        objReportPicker.ActiveApplication = ACTAPP
        ' ShowDialog blocks until the picker closes, and only then is ReportToRun read.
        objReportPicker.ShowDialog()
        selectedReportFile = objReportPicker.ReportToRun
        ' Only Nothing skips the launch.
        If selectedReportFile IsNot Nothing Then
            StartThread("")
        End If

    End Sub

    Public Sub RunRpt()
        ' Each report thread keeps its own viewer, so a second report leaves the first one alone.
        Dim objReportViewer As frmCrystalViewer = Nothing
        Try
            ' The picker starts the thread with an empty text and runs the file picked there; a
            ' report menu entry passes its caption, which colMenuItems maps to its report file.
            Select Case MyText
                Case ""
                    strReportName = selectedReportFile
                Case Else
                    strReportName = colMenuItems(MyText)
            End Select


            ' The viewer is created and shown on this worker thread, so its modal loop does not
            ' block the host window.
            objReportViewer = New frmCrystalViewer
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            MessageBox.Show(ex.ToString)
        End Try

        ' Each assignment has its own Try, so a failure in one still lets the other run.
        Try
            objReportViewer.MYACTFM = ACTFM
        Catch ex As Exception
            If blnDEBUG Then
                MessageBox.Show("MYACTFM = ACTFM" & ex.Message)
            End If
        End Try

        Try
            objReportViewer.MYACTAPP = ACTAPP
        Catch ex As Exception
            If blnDEBUG Then
                MessageBox.Show("MYACTAPP = ACTAPP" & ex.Message)
            End If
        End Try

        Try
            ' ShowDialog blocks this thread until the viewer closes, and teardown starts only
            ' after that. The whole teardown shares one Try: a failure at any step skips every
            ' later step, including Close and Dispose of the form.
            objReportViewer.ShowDialog()

            'Close the report and dispose of the form background task.
            objReportViewer.MyReportDocument.Close()
            objReportViewer.MyReportDocument.Dispose()
            objReportViewer.MyReportDocument = Nothing


            objReportViewer.ReportViewer.Refresh()
            objReportViewer.ReportViewer.Dispose()
            objReportViewer.ReportViewer = Nothing
            objReportViewer.StatusBar.Dispose()
            objReportViewer.StatusLabel.Dispose()
            objReportViewer.LogonInfo = Nothing
            objReportViewer.StatusBar = Nothing
            objReportViewer.StatusLabel = Nothing
            objReportViewer.Close()
            objReportViewer.Dispose()
            objReportViewer = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString)
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    Public Shared Function CheckSubscriptionStatus() As Boolean
        Dim objSubs As Subscription = New Subscription

        ' The dialog is modal; Licensed is read after it closes, and the result equals that value.
        objSubs.ShowDialog()

        If objSubs.License.Licensed Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function GetACTInstallPath() As String
        Dim regKey As RegistryKey
        ' Opened read-only under HKLM; a 32-bit process reads the WOW6432Node view.
        Dim strKey As String = "SOFTWARE\Act.Framework"
        Dim strRet As String = ""

        'open our ACT key
        regKey = Registry.LocalMachine.OpenSubKey(strKey, False)

        'if the key doesn't exist, return an empty string
        If regKey Is Nothing Then
            ' A missing key gives an empty string, and so does a missing CurrentInstallLocation
            ' value.
            Return String.Empty
        End If

        'else return our install path     
        strRet = regKey.GetValue("CurrentInstallLocation", "")
        regKey.Close()
        Return strRet
    End Function

End Class
End Namespace


''' <summary>
''' One parsed INI line. Kind is "Item", "Group" or "Sub"; ParentMenu and SubMenu hold the enclosing
''' top menu and group captions at parse time.
''' </summary>
Friend Class CcMenuItem
    Public Order As Integer
    Public Kind As String
    Public Caption As String
    Public Label As String
    Public ParentMenu As String
    Public SubMenu As String
    Public Group As String
End Class
