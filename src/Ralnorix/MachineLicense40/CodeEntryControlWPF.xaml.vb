Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Shapes

Namespace Ralnorix.MachineLicense40
    ''' <summary>
    ''' Interaction logic for CodeEntryControlWPF.xaml
    ''' </summary>
    Partial Public Class CodeEntryControlWPF

        Private ReadOnly m_txtEntry(5) As TextBox
        Private ReadOnly m_txtEntryLine(4) As Line
        Private m_CodeText As String = ""
        Private m_License As ClientLicense
        Private m_EnablePaste As Boolean = True
        Private m_DisableTextChange As Boolean
        Private m_PasteRequest As Boolean
        Private m_DisableCodeTextUpdate As Boolean
        Private Const InstallCodePattern As String = "(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w)"
        Private m_LastNow As Date = Now

        Public Event LicenseCodeEntered(Sender As Object, e As CodeEntryEventArgs)

        <ComponentModel.Description("Licensing component to use for verification")>
        <ComponentModel.Browsable(False)>
        Public Property License() As ClientLicense
            Get
                Return m_License
            End Get
            Set(Value As ClientLicense)
                m_License = Value
            End Set
        End Property


        <ComponentModel.DefaultValue(True)>
        <ComponentModel.Description("Enable pasting of license keys")>
        <ComponentModel.Category("CodeEntry")>
        <ComponentModel.Browsable(True)>
        Public Property EnablePaste() As Boolean
            Get
                Return m_EnablePaste
            End Get
            Set(Value As Boolean)
                m_EnablePaste = Value
            End Set
        End Property

        <ComponentModel.Description("Tooltip value")>
        <ComponentModel.Category("CodeEntry")>
        <ComponentModel.Browsable(True)>
        Public Overloads Property ToolTip As Object
            Get
                Return MyBase.ToolTip
            End Get
            Set(Value As Object)
                For index As Integer = 0 To 5
                    MyBase.ToolTip = Value
                    m_txtEntry(index).ToolTip = Value
                Next
            End Set
        End Property

        ''' <summary>
        ''' Set or get installation code from this control
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <ComponentModel.Browsable(False)>
        <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property InstallCode() As String
            Get
                ' We only want to respond to complete codes
                If m_CodeText.Length = 26 Then

                    ' Regroups the 26 stored characters into the dashed 5-5-5-5-5-1 form, 31
                    ' characters in all. Without a license the formatted code is returned
                    ' unverified; with one, a rejected code reads as Nothing.
                    Dim strBuf As New StringBuilder()

                    'Build the value for the code entry
                    For index As Integer = 0 To 4
                        strBuf.Append(m_CodeText.Substring(index * 5, 5))
                        strBuf.Append("-"c)
                    Next

                    strBuf.Append(m_CodeText.Substring(25))
                    InstallCode = strBuf.ToString()

                    If m_License IsNot Nothing AndAlso Not m_License.VerifyInstallationCode(InstallCode) Then
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End Get
            Set(Value As String)

                ' Only check if enough time has passed since the last change
                Dim Elapsed As TimeSpan = Now.Subtract(m_LastNow)
                ' A call within 500 ms of the last successful set that repeats the code held is
                ' ignored; any other value is taken at once. A failed match clears the code but
                ' does not reset the timer.
                If Elapsed.TotalMilliseconds < 500 AndAlso Value.Replace("-", "") = m_CodeText Then
                    Exit Property
                End If

                ' Only the first match is used, so text around the code is tolerated and anything
                ' after the single sixth-group character is dropped. \w also matches underscore
                ' and non-ASCII letters, which typing would reject.
                Dim AllCodes As MatchCollection = Regex.Matches(Value, InstallCodePattern)
                If AllCodes.Count > 0 Then
                    Dim theGroup As GroupCollection = AllCodes(0).Groups

                    ' Dashes are stripped, so "ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z" becomes the
                    ' 26-character "ABCDEFGHIJKLMNOPQRSTUVWXYZ".
                    Dim strCode As String = theGroup(1).Value + theGroup(2).Value + theGroup(3).Value + theGroup(4).Value +
                                    theGroup(5).Value + theGroup(6).Value

                    ' Keeps the TextChanged calls raised by UpdateUI from adopting or reporting
                    ' the new value. Callers that want an event set m_PasteRequest themselves.
                    m_DisableTextChange = True
                    m_CodeText = strCode
                    UpdateUI()
                    m_DisableTextChange = False

                    m_LastNow = Now
                Else
                    m_CodeText = ""
                    UpdateUI()
                End If
            End Set
        End Property

        <ComponentModel.Description("Clear text for this control")>
        <ComponentModel.Browsable(False)>
        Public Sub ClearText()
            ' Clearing fires TextChanged for each box. With this flag set, UpdateCodeText neither
            ' adopts the change nor raises LicenseCodeEntered, so ClearText reports nothing.
            Me.m_DisableTextChange = True
            For index As Integer = 0 To 5
                m_txtEntry(index).Clear()
            Next

            m_CodeText = ""
            m_DisableTextChange = False
        End Sub

        Private Sub FixUpEvents()

            Dim myContextMenu As New ContextMenu()
            Dim myMenuItem As New MenuItem With {.Header = StringTable.GetString(10096)}

            myContextMenu.Items.Add(myMenuItem)

            AddHandler myMenuItem.Click, AddressOf cmenuPasteCode_Click
            ' WPF can raise Loaded more than once, so the box arrays are filled only on the first
            ' call.
            If m_txtEntry(0) IsNot Nothing Then Return ' Already set up.

            m_txtEntry(0) = FirstEntry
            m_txtEntry(1) = SecondEntry
            m_txtEntry(2) = ThirdEntry
            m_txtEntry(3) = FourthEntry
            m_txtEntry(4) = FifthEntry
            m_txtEntry(5) = SixthEntry

            m_txtEntryLine(0) = FirstSeparator
            m_txtEntryLine(1) = SecondSeparator
            m_txtEntryLine(2) = ThirdSeparator
            m_txtEntryLine(3) = FourthSeparator
            m_txtEntryLine(4) = FifthSeparator


            For i As Integer = 0 To 5
                m_txtEntry(i).ContextMenu = myContextMenu

            Next
        End Sub

        ''' <summary>
        ''' Perform a paste operation. Handle clipboards that come across correctly and
        ''' ones that do not.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub cmenuPasteCode_Click(sender As Object, e As EventArgs)
            If Not m_EnablePaste Then
                Exit Sub ' Do not process a paste in this case.
            End If

            Dim ClipBoardContent As String = GetClipText()

            If ClipBoardContent <> "" Then
                ClipBoardContent = ClipBoardContent.ToUpper()
            End If

            ' The setter normalises the pasted text and clears the code when it holds no match.
            ' m_PasteRequest then makes UpdateCodeText report the result as either completion or
            ' (False, False).
            Me.InstallCode = ClipBoardContent
            m_PasteRequest = True
            UpdateCodeText()
            m_PasteRequest = False
        End Sub

        Private Sub CodeEntryControlWPF_Loaded(Sender As Object, e As RoutedEventArgs) _
            Handles MyBase.Loaded
            FixUpEvents()
        End Sub

        ''' <summary>
        ''' Clipboards do not seem to work with a single thread approach. Switch away from the Windows Forms
        ''' controls method to avoid a black eye for the wizard
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetClipText() As String
            ' The clipboard needs an STA thread. Off one, a short-lived STA thread reads it and
            ' Join blocks the caller until it finishes; the StringBuilder carries the text back.
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
                Return Clipboard.GetText()
            Else
                Dim thrClip As New Thread(AddressOf ThreadClipRead)
                thrClip.SetApartmentState(ApartmentState.STA)
                Dim theText As New StringBuilder()
                thrClip.Start(theText)

                thrClip.Join()

                Return theText.ToString()
            End If
        End Function

        Private Sub ThreadClipRead(objState As Object)
            Dim sb As StringBuilder = DirectCast(objState, System.Text.StringBuilder)
            sb.Append(Clipboard.GetText())
        End Sub

        ''' <summary>
        ''' Handled on the StackPanel so one tunnelling handler serves all six boxes, and
        ''' OriginalSource says which one. On the normal path the event is marked handled, so the
        ''' TextBox never inserts the character itself and m_CodeText stays the value UpdateUI
        ''' redraws from.
        ''' </summary>
        Private Sub txtEntry_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) _
            Handles EntryHolder.PreviewTextInput
            'This was a bit of a challenge. No selection, replace one character, existing selection,
            'replace with existing selection - all must be handled correctly.

            Dim InpChar As Char = UCase(e.Text(0))
            Dim intStartPos As Integer
            Dim intI As Integer

            'Only valid characters must come through here. ( A-Z 0-9 )
            Dim intLenStart As Integer = m_CodeText.Length

            Try
                m_DisableTextChange = True
                UpdateCodeText()

                Dim src As TextBox = TryCast(e.OriginalSource, TextBox)
                If src Is Nothing Then
                    'This is a bit odd. Something of the wrong type came in here.
                    Exit Sub
                End If

                If Not src.Name.ToLower.StartsWith(StringTable.GetString(10106)) Then
                    Exit Sub
                End If

                'Determine which TextBox the selection start is in
                Dim intStartBox As Integer = Array.IndexOf(Of TextBox)(Me.m_txtEntry, src)

                'Determine where current start selection index is in the whole value. 
                If InpChar >= "0"c AndAlso InpChar <= "9"c OrElse InpChar >= "A"c AndAlso InpChar <= "Z"c Then
                    'A valid character has been entered.
                Else
                    'An invalid character has been entered
                    e.Handled = True
                    Exit Sub
                End If

                'Only accept characters if the code is not already full
                If m_CodeText.Length <= 25 OrElse src.SelectionLength > 0 Then

                    ' Converts the caret in this box to a position in the whole code. With the
                    ' first two boxes full and the caret at 2 in the third, intStartPos is 12.
                    For intI = 0 To intStartBox - 1
                        intStartPos += Me.m_txtEntry(intI).Text.Length
                    Next

                    intStartPos += src.SelectionStart 'The offset within the current box selection start

                    ' Replacing N selected characters with one shortens the code by N-1, which is
                    ' how a full code can drop below 26 and raise the removal event below.
                    If src.SelectionLength > 0 Then
                        'Existing selection. Replace the current start selection and a portion of the end selection
                        m_CodeText = m_CodeText.Substring(0, intStartPos) & InpChar &
                                      m_CodeText.Substring(intStartPos + src.SelectionLength,
                                                            m_CodeText.Length - intStartPos - src.SelectionLength)
                    Else
                        'No end selection replace insert char(s) at end of start.
                        ' But only if the start text box does not have 5 chars
                        ' We need to test that here and simply abort this keystroke.
                        If Me.m_txtEntry(intStartBox).Text.Length >= 5 Then
                            e.Handled = True
                            Exit Sub
                        End If
                        m_CodeText = m_CodeText.Substring(0, intStartPos) & InpChar &
                                      m_CodeText.Substring(intStartPos + src.SelectionLength,
                                                            m_CodeText.Length - intStartPos)
                    End If

                    UpdateUI()

                    'Fire an event if the code has been completed
                    If m_CodeText.Length = 26 Then
                        If m_License IsNot Nothing Then
                            RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, m_License.VerifyInstallationCode(InstallCode)))

                        Else
                            RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                        End If
                    ElseIf intLenStart = 26 Then
                        'Abort code entry
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))

                    End If
                End If
                e.Handled = True
            Catch
            Finally
                'Do not let text changed back in.
                m_DisableTextChange = False
            End Try
        End Sub

        Private Sub txtEntry_PreviewKeyDown(sender As Object, e As KeyEventArgs) _
            Handles EntryHolder.PreviewKeyDown

            'This routine handles the backspace key and pasting in one go. It fires an event if the code
            'is removed.

            'Determine the position of caret within the code
            Dim idx As Integer
            Dim intI As Integer
            Dim LenStart As Integer = m_CodeText.Length

            Try

                If m_EnablePaste Then

                    If e.Key = Key.V Then
                        If e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) OrElse e.KeyboardDevice.IsKeyDown(Key.RightCtrl) Then

                            'This is a crtl-V so handle the paste operation
                            Dim clipText As String = Me.GetClipText()
                            If clipText <> "" Then
                                clipText = clipText.ToUpper
                            End If

                            Me.InstallCode = clipText 'Setting the install code ensures that it is cleaned up


                            e.Handled = True
                            m_PasteRequest = True 'Clipboard supplied text.
                        End If
                    End If
                    'Must use PreviewKeyDown rather than PreviewTextInput since we need to handle BackSpace

                End If
                m_DisableTextChange = True
                UpdateCodeText() 'Ensure current state of control results in normalized codeText value

                'Determine which textbox the selection start is in
                Dim src As TextBox = TryCast(e.OriginalSource, TextBox)
                If src Is Nothing Then
                    'This is a bit odd. Something of the wrong type came in here.
                    Exit Sub
                End If

                If Not src.Name.ToLower.StartsWith(StringTable.GetString(10081)) Then
                    Exit Sub
                End If

                Dim intStartBox As Integer
                intStartBox = Array.IndexOf(Of TextBox)(Me.m_txtEntry, src)

                If e.Key = Key.Back Then
                    If m_CodeText.Length > 0 Then

                        For intI = 0 To intStartBox - 1
                            idx += Me.m_txtEntry(intI).Text.Length
                        Next

                        ' idx counts the characters before the caret across all boxes, the same
                        ' way as the position in PreviewTextInput.
                        idx += src.SelectionStart

                        If src.SelectionStart = 0 AndAlso src.SelectionLength = 0 Then
                            'If the backspace is at the start of a textbox then we just delete the previous character
                            ' and let the event correct the cursor placement by moving to the end of the previous box.

                            If intStartBox > 0 Then
                                m_CodeText = m_CodeText.Substring(0, idx - 1) & m_CodeText.Substring(idx)
                                UpdateUI()

                                If LenStart = 26 Then
                                    'There was a complete code in this control.
                                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                                End If
                            End If

                            e.Handled = True
                            Exit Sub
                        Else
                            Dim strNew As String
                            If src.SelectionLength > 0 Then
                                strNew = m_CodeText.Substring(0, idx) & m_CodeText.Substring(idx + src.SelectionLength, _
                                                             m_CodeText.Length - idx -
                                                             src.SelectionLength)
                            Else
                                ' Removes the one character before the caret. idx is at least 1
                                ' here, because a caret at the start of a box with no selection
                                ' went through the branch above.
                                strNew = m_CodeText.Substring(0, idx - 1) & m_CodeText.Substring(idx,
                                                                                               m_CodeText.Length - idx)
                            End If

                            m_CodeText = strNew
                        End If
                    End If
                Else

                    ' Any key other than Backspace reaches this branch, which leaves the key to
                    ' the TextBox.
                    e.Handled = False
                    Exit Sub
                End If

                'Repopulate and fire events
                UpdateUI()

                ' A complete code that loses characters is reported as removed.
                If LenStart = 26 Then
                    'There was a complete code in this control.
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If

                e.Handled = True
            Catch
            Finally
                Me.m_DisableTextChange = False
                Me.m_PasteRequest = False
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds m_CodeText from the six boxes and raises LicenseCodeEntered when their contents
        ''' change. It runs from TextChanged, so UpdateUI's own writes into the boxes would re-enter
        ''' it; InUpdate and m_DisableCodeTextUpdate cut that loop off.
        ''' </summary>
        Private Function UpdateCodeText() As String
            Static InUpdate As Boolean

            If InUpdate Then
                Return m_CodeText 'We do not want to respond to updates
            End If

            If m_DisableCodeTextUpdate Then
                Return m_CodeText
            End If

            InUpdate = True
            Dim strBuf As New StringBuilder()
            For i As Integer = 0 To 5
                strBuf.Append(m_txtEntry(i).Text)
            Next

            Dim CodeTextNew As String = strBuf.ToString()
            ' A paste request always reports, even when the boxes already match m_CodeText. Under
            ' m_DisableTextChange a differing box value is neither adopted nor reported, which
            ' lets the key handlers keep their own m_CodeText.
            If Me.m_PasteRequest OrElse (CodeTextNew <> m_CodeText AndAlso Not Me.m_DisableTextChange) Then
                'Replace text before the events, so that InstallCode as they read it is the new code.
                Dim LenOld As Integer = m_CodeText.Length
                m_CodeText = CodeTextNew
                If CodeTextNew.Length = 26 Then
                    'There is a complete code in this control.
                    If m_License IsNot Nothing Then
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, m_License.VerifyInstallationCode(InstallCode)))
                    Else
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                    End If
                ElseIf (Me.m_PasteRequest AndAlso (CodeTextNew.Length <> 26)) OrElse (LenOld = 26) AndAlso (CodeTextNew.Length <> 26) Then
                    'Paste from clipboard resulting in invalid code or abort of code entry.
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If

                UpdateUI()

            End If
            InUpdate = False
            Return m_CodeText
        End Function

        ''' <summary>
        ''' Display Code Text in individual textboxes
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub UpdateUI()
            Dim CodeLength As Integer
            Dim idxTextBox As Integer

            'Enforce length checking on the code with the assumption that text values
            'are fundamentally valid 
            Me.m_DisableCodeTextUpdate = True

            Try
                CodeLength = m_CodeText.Length

                ' Characters past 26 are dropped so the sixth box never holds more than one.
                If CodeLength > 26 Then
                    m_CodeText = m_CodeText.Substring(0, 26)
                    CodeLength = 26
                End If

                'Clear entire control textbox display
                For idxTextBox = 0 To 5
                    ' Every box is cleared first because the fill loop below may stop early and
                    ' would otherwise leave stale text in later boxes.
                    Me.m_txtEntry(idxTextBox).Text = ""
                Next

                'Set correct textbox values
                Dim txtNew As String
                ' The loop stops at the first box holding fewer than five characters, so Substring
                ' never starts past the end of the code. Boxes after it stay empty from the
                ' clearing pass. With 12 characters, boxes 0 and 1 get five each, and box 2 gets
                ' two and takes focus with the caret after them.
                For idxTextBox = 0 To 5
                    txtNew = m_CodeText.Substring(idxTextBox * 5)

                    'Set characters for this name block
                    If txtNew.Length > 5 Then
                        txtNew = txtNew.Substring(0, 5)
                    End If

                    Me.m_txtEntry(idxTextBox).Text = txtNew

                    If txtNew.Length < 5 Then
                        'This textbox is the active text box. Move focus to this box for data entry.
                        Me.m_txtEntry(idxTextBox).Focus()
                        Me.m_txtEntry(idxTextBox).Select(txtNew.Length, 0) 'Push insert point to end of box
                        Exit Sub
                    End If
                Next


            Catch e As Exception
            Finally
                Me.m_DisableCodeTextUpdate = False
            End Try
        End Sub

        Private Sub TxtEntry_TextChanged(sender As Object, e As TextChangedEventArgs) _
            Handles FirstEntry.TextChanged, SecondEntry.TextChanged, ThirdEntry.TextChanged,
            FourthEntry.TextChanged, FifthEntry.TextChanged, SixthEntry.TextChanged
            UpdateCodeText()
        End Sub


        ''' <summary>
        ''' Deal with the control getting keyboard focus
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub CodeEntryControlWPF_GotKeyboardFocus(Sender As Object,
                                                         e As KeyboardFocusChangedEventArgs) Handles _
            Me.GotKeyboardFocus

            'Leave focus alone when it moves from or to one of the code text boxes
            For Each txtbx As TextBox In Me.m_txtEntry
                If e.OldFocus Is txtbx Then
                    Exit Sub
                End If

                If e.NewFocus Is txtbx Then
                    Exit Sub
                End If
            Next

            'So if we get here then no sub-textbox got focus, place cursor
            'in the first box.
            Me.FirstEntry.Focus()
        End Sub
    End Class
End Namespace
