' Lets the user choose a report from the .rpt files in a configured folder, moving names between
' an available list and a selected list and reordering the selected ones. On load, the available
' list is filled with file names, and then each name saved in the selection file is moved across,
' which restores the saved order. Saving rewrites that file in displayed order and rebuilds
' ContactColumnsCollection. OK stores the highlighted name in ReportToRun and closes the form.
' ActiveApplication must be set before the form loads, because load reads its framework.
Imports Act.UI, Act.Framework
Imports Act.Framework.Contacts
Imports Microsoft.Win32
Imports System.IO

Namespace CrystalClearEssentials2
Public Class frmReportPicker
    Public Property ActiveApplication As ActApplication
    Private framework As ActFramework
    ''' <summary>
    ''' Keyed by a contact field's display name, holding its "table.column" string, because
    ''' Collection.Add takes the item first and the key second; a repeated display name makes Add
    ''' throw.
    ''' </summary>
    Private contactFieldMap As New Collection
    ''' <summary>
    ''' Holds SelectedReportFields.txt, which is read on load and rewritten by SaveButton_Click.
    ''' </summary>
    Private dataFolder As String = "C:\Example Dealer Data\"
    Public Property ContactColumnsCollection As Collection
    Public Property PolicyColumnsCollection As Collection
    Public Property ReportToRun As String

    ''' <summary>
    ''' ModifierKeys equals Keys.Control only when Control is the sole modifier held, so Ctrl+Shift
    ''' with a key does not reveal the button.
    ''' </summary>
    Private Sub frmReportPicker_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If Control.ModifierKeys = Keys.Control Then
            OpenMainButton.Visible = True
        End If
    End Sub

    Private Sub frmReportPicker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        framework = ActiveApplication.ActFramework

        ' Report names must be in AvailableList before the saved selection is read, because saved
        ' lines are matched against that list's item text.
        Call LoadReportFiles()

        Dim oFile As System.IO.StreamReader = Nothing
        Try
            If File.Exists(dataFolder & "SelectedReportFields.txt") Then

                oFile = New System.IO.StreamReader(dataFolder & "SelectedReportFields.txt")
                Dim currentLine As String

                Do While oFile.Peek() > -1
                    currentLine = oFile.ReadLine()

                    If currentLine IsNot Nothing Then

                        Dim item As ListViewItem = Nothing
                        ' The loop does not stop at a match, so if two items have the same text,
                        ' the last one is moved.
                        For Each lvItem As ListViewItem In AvailableList.Items
                            If lvItem.Text = currentLine Then
                                item = lvItem
                            End If
                        Next lvItem

                        ' A saved name with no matching item, such as a report file removed since
                        ' the save, is skipped.
                        If item IsNot Nothing Then
                            ' A ListViewItem cannot belong to two ListViews, so a clone goes into
                            ' the selected list and the original is removed from the available
                            ' one.
                            Dim sel As ListViewItem = DirectCast(item.Clone(), ListViewItem)
                            SelectedList.Items.Add(sel)
                            AvailableList.Items.Remove(item)
                        End If
                    End If

                Loop

                oFile.Close()

            End If

        Catch ex As Exception

            ' Closes the reader if reading failed partway; the full exception text is then shown.
            If oFile IsNot Nothing Then oFile.Close()
            MessageBox.Show(ex.ToString())

        End Try

    End Sub

    Private Sub LoadContactFields()

        Try

            framework = ActiveApplication.ActFramework

            'Display all the Contact fields to let the user select.
            Dim listOfContactFieldObjects() As ContactFieldDescriptor
            ' A failure while adding, such as a duplicate display name in the map, ends the loop
            ' early; the fields already added stay listed.
            listOfContactFieldObjects = framework.Contacts.GetContactFieldDescriptors()

            For i As Integer = 0 To listOfContactFieldObjects.Length - 1

                Dim contactFieldName As ContactFieldDescriptor
                contactFieldName = listOfContactFieldObjects(i)

                AvailableList.Items.Add(contactFieldName.DisplayName)
                contactFieldMap.Add(contactFieldName.TableName & "." & contactFieldName.ColumnName, contactFieldName.DisplayName)

            Next

        Catch ex As Exception

            MessageBox.Show(ex.ToString())

        End Try

    End Sub

    Private Sub LoadReportFiles()

        Try

            ' The folder is the first line of the "Export Files" file under CustomReports; if that
            ' file is absent, the registry database path is used instead.
            Dim startPath As String = ReadPathFromFile(GetCustomReportsFolder() & "Export Files")

            Dim files() As String

            ' An empty path or a folder that does not exist throws here, so the message is shown
            ' and no report names are listed.
            files = System.IO.Directory.GetFiles(startPath, "*.rpt")

            For i As Integer = 0 To files.Length - 1

                Dim filename As String = files(i)

                ' Strips the folder prefix so that only the file name is shown, e.g.
                ' "D:\Reports\Sales.rpt" with startPath "D:\Reports" becomes "Sales.rpt".
                filename = Replace(filename, startPath & "\", "")
                AvailableList.Items.Add(filename)

            Next

        Catch ex As Exception

            MessageBox.Show(ex.ToString())

        End Try

    End Sub

    Private Function GetCustomReportsFolder() As String
        Return Application.StartupPath & "\CustomReports\"
    End Function

    Private Function ReadPathFromFile(ByVal sFile As String) As String

        If File.Exists(sFile) Then
            'if yes, retrieve data from text file
            Dim strReader As New StreamReader(sFile)
            ' Only the first line is used; an empty file gives Nothing, which becomes an empty
            ' string.
            Dim sPath As String = strReader.ReadLine
            strReader.Close()

            If sPath IsNot Nothing Then
                Return sPath
            Else
                Return ""
            End If

        Else
            'if no, default to the database path
            Return GetDatabasePath() & "\ChiroTouchData\"
        End If

    End Function

    ''' <summary>
    ''' Opens the key read-only under HKEY_LOCAL_MACHINE; if the key or its DatabasePath value is
    ''' missing, the result is an empty string.
    ''' </summary>
    Private Function GetDatabasePath() As String
        Dim keyBase As String = "SOFTWARE\ChiroTouch\ChiroTouch"
        Dim sPath As String = String.Empty

        Dim sRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey(keyBase, False)
        If sRegKey IsNot Nothing Then
            sPath = CStr(sRegKey.GetValue("DatabasePath", ""))
            sRegKey.Close()
        End If

        Return sPath
    End Function

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click

        Dim selectedItem As ListViewItem

        'Make sure an item is selected
        If (AvailableList.SelectedItems.Count = 1) Then
            selectedItem = AvailableList.SelectedItems.Item(0)

            Dim sel As ListViewItem = DirectCast(selectedItem.Clone(), ListViewItem)
            SelectedList.Items.Add(sel)
            AvailableList.Items.Remove(selectedItem)
        End If

    End Sub

    Private Sub RemoveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RemoveButton.Click

        Dim selectedItem As ListViewItem

        ' Acts only when exactly one item is highlighted, so a multi-selection does nothing.
        If (SelectedList.SelectedItems.Count = 1) Then
            selectedItem = SelectedList.SelectedItems.Item(0)

            Dim sel As ListViewItem = DirectCast(selectedItem.Clone(), ListViewItem)
            AvailableList.Items.Add(sel)
            SelectedList.Items.Remove(selectedItem)
        End If

    End Sub

    Private Sub AddAllFields(ByVal sender As System.Object, ByVal e As System.EventArgs)

        For Each lvItem As ListViewItem In AvailableList.Items
            Dim sel As ListViewItem = DirectCast(lvItem.Clone(), ListViewItem)
            SelectedList.Items.Add(sel)
            AvailableList.Items.Remove(lvItem)
        Next lvItem

    End Sub

    Private Sub RemoveAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveAllButton.Click

        For Each lvItem As ListViewItem In SelectedList.Items
            Dim sel As ListViewItem = DirectCast(lvItem.Clone(), ListViewItem)
            AvailableList.Items.Add(sel)
            SelectedList.Items.Remove(lvItem)
        Next lvItem

    End Sub

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub MoveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MoveUpButton.Click

        Dim index As Long
        Dim item As ListViewItem

        If SelectedList.SelectedItems.Count = 0 Then Exit Sub

        index = SelectedList.SelectedItems(0).Index
        ' Index 0 is already at the top, so it cannot move up.
        If index <= 0 Then Exit Sub

        item = SelectedList.SelectedItems(0)
        ' The item is removed first because it cannot be inserted while it is still in the list;
        ' e.g. index 3 is removed and reinserted at 2, which pushes the former item 2 down to 3.
        SelectedList.Items.RemoveAt(CInt(index))
        SelectedList.Items.Insert(CInt(index - 1), item)

    End Sub

    Private Sub MoveDownButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MoveDownButton.Click

        Dim index As Long
        Dim item As ListViewItem

        If SelectedList.SelectedItems.Count = 0 Then Exit Sub

        index = SelectedList.SelectedItems(0).Index
        ' The last item cannot move down; with 3 items, index 2 equals Count - 1 and the handler
        ' exits.
        If index >= SelectedList.Items.Count - 1 Then Exit Sub

        item = SelectedList.SelectedItems(0)
        SelectedList.Items.RemoveAt(CInt(index))
        SelectedList.Items.Insert(CInt(index + 1), item)

    End Sub


    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click

        ' Both collections are replaced on each save; only ContactColumnsCollection receives
        ' names, so PolicyColumnsCollection stays empty.
        ContactColumnsCollection = New Collection
        PolicyColumnsCollection = New Collection

        Dim oFile As System.IO.StreamWriter
        ' This overwrites the file. It writes one name per line in the displayed order, which is
        ' the order restored on load. A missing data folder is created first.
        Directory.CreateDirectory(dataFolder)
        oFile = New System.IO.StreamWriter(dataFolder & "SelectedReportFields.txt")

        For Each lvItem As ListViewItem In SelectedList.Items
            ContactColumnsCollection.Add(lvItem.Text)
            oFile.WriteLine(lvItem.Text)
        Next lvItem

        oFile.Close()

    End Sub

    Private Sub LoadSelectedFields(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Unlike the load handler, this does not check that the file exists first, so a missing
        ' file throws from the StreamReader constructor.
        Dim oFile As System.IO.StreamReader
        oFile = New System.IO.StreamReader(dataFolder & "SelectedReportFields.txt")

        Dim currentLine As String

        Do While oFile.Peek() > -1
            currentLine = oFile.ReadLine()

            If currentLine IsNot Nothing Then

                Dim item As ListViewItem = Nothing
                For Each lvItem As ListViewItem In AvailableList.Items
                    If lvItem.Text = currentLine Then
                        item = lvItem
                    End If
                Next lvItem

                Dim sel As ListViewItem = DirectCast(item.Clone(), ListViewItem)
                SelectedList.Items.Add(sel)
                AvailableList.Items.Remove(item)
            End If

        Loop

        oFile.Close()

    End Sub

    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click

        ' The selected list is checked first, so its highlighted item wins over one highlighted in
        ' the available list; with nothing highlighted, the form stays open.
        If SelectedList.SelectedItems.Count > 0 Then
            ReportToRun = SelectedList.SelectedItems(0).Text
            Me.Close()
        ElseIf AvailableList.SelectedItems.Count > 0 Then
            ReportToRun = AvailableList.SelectedItems(0).Text
            Me.Close()
        Else
            MessageBox.Show("Please select a report.")
        End If

    End Sub

    Private Sub OpenMainButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenMainButton.Click
        ' ShowDialog blocks this form until Form1 is closed.
        Dim mainForm As New Form1
        mainForm.ShowDialog()
    End Sub

End Class
End Namespace
