Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Ralnorix.MachineLicense40
    ''' <summary>
    ''' A User Control to enter the 26 character license codes in five 5 character fields and one single character field
    ''' </summary>
    ''' <remarks>The design should look reasonable without further work here - but consider the docking property
    ''' and the size - the design generally looks fine as an derived control at a height of 24 or as a free
    ''' standing control at a height of 24 and any size that offers the width of 315 or greater and the
    '''  height of 24 or more
    '''  Widths greater than 315 start to look not so great.
    '''  </remarks>
    <ToolboxBitmap(GetType(Bitmap), "CodeEntryControl.bmp")> _
    Partial Public Class CodeEntryControl

        Public Delegate Sub LicenseCodeEnteredEventHandler(ByVal Sender As Object, ByVal e As CodeEntryEventArgs)
        Public Event LicenseCodeEntered As LicenseCodeEnteredEventHandler

        Public Sub New()
            MyBase.New()

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

        End Sub

        '---------------------------------------
        'Declarations used by more than one procedure in the module
        Private EntryTB(5) As TextBox
        ''' <summary>
        ''' The code without dashes, filled box by box, five characters per box with one in box 6.
        ''' </summary>
        Private rawCode As String = ""
        Private myLic As ClientLicense
        Private _EnablePaste As Boolean = True

        Private Const InstallCodePattern As String = "(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w{5})-(\w)"

        Private oldtick As DateTime = Now
        Private SuppressSetInstallCode As Boolean

#Region "Properties Used by the Control"
        ''' <summary>
        ''' KEY Property for Install Code Entry - get value in here from an outside source
        ''' or set code entered in here to outside structure if needed
        ''' </summary>
        ''' <value>Code in the form XXXXX-XXXXX-XXXXX-XXXXX-XXXXX-X</value>
        ''' <returns>
        ''' If Install Code entered AND License associated THEN Install Code returned
        '''    ELSE Null
        ''' </returns>
        ''' <remarks>An event handler for licensing component using Code Entry Control is recommended to capture entered code at the point in time entry approved by control
        ''' Try to ensure control is NOT en-wrapped in another control to do this</remarks>
        <Browsable(False)> _
        <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Property InstallCode() As String
            Get
                Dim tempcode As String
                'if nothing then toss back nothing
                If rawCode.Length <> 26 Then
                    Return Nothing
                End If

                ' For example, rawCode "ABCDEFGHIJKLMNOPQRSTUVWXYZ" becomes
                ' "ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z".
                Dim sb As New System.Text.StringBuilder
                For i As Integer = 0 To 4
                    sb.Append(rawCode.Substring(i * 5, 5)).Append("-"c)
                Next
                sb.Append(rawCode.Substring(25))
                tempcode = sb.ToString
                'the code must be verified against the license if there is one
                If Not myLic Is Nothing Then
                    If Not myLic.VerifyInstallationCode(tempcode) Then
                        Return Nothing
                    End If
                End If
                Return tempcode
            End Get
            'Install Code Property
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    rawCode = ""
                    RefreshEntryBoxes()
                    Return
                Else
                    Dim newcode As String

                    ' A value that repeats the code held, set within 500 ms of the last accepted
                    ' code, is dropped unchanged; any other value is taken at once.
                    Select Case Now.Subtract(oldtick).TotalMilliseconds
                        Case Is < 500
                            If Value.Replace("-", "") = rawCode Then Return
                    End Select

                    Dim matchedcode As MatchCollection
                    ' The pattern is unanchored, so a code inside surrounding text still matches,
                    ' and only the first match is used. The dashes are required, so a bare
                    ' 26-character string does not match and clears the control.
                    matchedcode = Regex.Matches(Value, InstallCodePattern)

                    If matchedcode.Count > 0 Then
                        Dim mygroup As GroupCollection = matchedcode(0).Groups
                        'build up a new code using element by element from regex - they are in blocks of five
                        newcode = mygroup(1).Value + mygroup(2).Value + mygroup(3).Value + mygroup(4).Value + mygroup(5).Value + mygroup(6).Value
                        mygroup = Nothing
                        ' This keeps GetvalueEntered from treating the refresh as user input.
                        SuppressSetInstallCode = True
                        rawCode = newcode
                        RefreshEntryBoxes()

                        SuppressSetInstallCode = False
                        ' The 500 ms window is restarted only when a code is accepted. A value
                        ' that clears the control does not restart it.
                        oldtick = Now
                    Else
                        'no valid code in the value - clear the control
                        rawCode = ""
                        RefreshEntryBoxes()

                    End If
                End If
            End Set

        End Property

        ''' <summary>
        ''' Clear everything in control to get user to reenter data
        ''' </summary>
        ''' <remarks>Used when entry completely wrong - cannnot delete or backspace over on a positional basis
        ''' because could be input error anywhere in the code when wrong code is entered covering up a blank
        ''' </remarks>
        <Browsable(False)> _
        <Description("Clear text for this control")> _
        Public Sub ClearText()
            ' Clear raises TextChanged on each box. With the flag set, GetvalueEntered returns
            ' early, so clearing raises no LicenseCodeEntered event.
            SuppressSetInstallCode = True
            For paintedbox As Integer = 0 To 5
                EntryTB(paintedbox).Clear()
            Next
            rawCode = ""
            SuppressSetInstallCode = False
        End Sub

        ''' <summary>
        ''' Component used to process input entered
        ''' </summary>
        ''' <value>A licensing component</value>
        ''' <returns>Licensing component as described above</returns>
        ''' <remarks>if there is no license component, registration is not affected
        ''' and key entry can take place at the Event Handler Interface;
        ''' </remarks>
        <Browsable(False)> _
        <Description("Licensing component to use for verification")> _
        Public Property License() As ClientLicense
            Get
                Return myLic
            End Get
            Set(ByVal Value As ClientLicense)
                myLic = Value
            End Set
        End Property

        ''' <summary>
        ''' Determines whether <c>License Code</c> can be pasted or not.
        ''' </summary>
        ''' <value>True if User wants paste</value>
        ''' <returns>True if pasting of codes allowed, false if not</returns>
        <Category("CodeEntry")> _
        <Browsable(True)> _
        <Description("Enable pasting of license keys")> _
        <DefaultValue(True)> _
        Public Property EnablePaste() As Boolean
            Get
                Return _EnablePaste
            End Get
            Set(ByVal Value As Boolean)
                _EnablePaste = Value
            End Set
        End Property

        ''' <summary>
        ''' Control Instructions Popup Tooltip Text only - this doesn't accept code entry
        ''' within the control
        ''' </summary>
        ''' <value>Adds developer text to pop up tool tip</value>
        ''' <returns>Developer text as defined at runtime by this property</returns>
        <Category("CodeEntry")> _
        <Browsable(True)> _
        <Description("Tooltip value")> _
        Public Property ToolTip() As String
            Get
                ' ToolTip has no single text value, so the last text set is kept in Tag. The
                ' getter returns Nothing until the text is first set.
                Return CType(Me.ToolTipControl.Tag, String)
            End Get
            Set(ByVal Value As String)
                ToolTipControl.SetToolTip(Me, Value)
                For paintedbox As Integer = 0 To 5
                    ToolTipControl.SetToolTip(EntryTB(paintedbox), Value)
                Next
                ToolTipControl.Tag = Value
            End Set
        End Property

        ''' <summary>
        ''' ToolTip control object
        ''' </summary>
        ''' <returns>ToolTip control to be used with this Control</returns>
        <Browsable(False)> _
        <Description("Tooltip control")> _
        Public ReadOnly Property ToolTipControl() As System.Windows.Forms.ToolTip
            Get
                Return ToolTipCec
            End Get
        End Property

#End Region

#Region "Standard component-like Events Used by Control"

        ''' <summary>
        ''' OverRide OnPaint Event to draw a line behind the boxes
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks>Delete this override here if you don't like it</remarks>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            'Line that shows between the boxes as dashes
            Dim iY As Integer = Me.Entry1.Top + Me.Entry1.Height \ 2
            Dim iX As Integer
            iX = Me.Entry1.Left + 2
            Dim lineWidth As Integer = Entry6.Left - Entry1.Left
            ' The base paint runs first so the background does not cover the line. The boxes, as
            ' child controls, hide it except in the gaps between them.
            MyBase.OnPaint(e)
            e.Graphics.DrawLine(Pens.Black, iX, iY, iX + lineWidth, iY)

        End Sub

        ''' <summary>
        ''' Overridden onlayout starts multi entry code
        ''' </summary>
        ''' <param name="levent"></param>
        ''' <remarks>Workhorse section of the UserControl - initializes the setup of box collection text and
        ''' absolute positioning of the boxes
        ''' </remarks>
        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            'ContextMenu Setup\Paste Block
            InitEntryBoxes()

            'params to determine box and form sizes
            Dim g As Graphics = Me.CreateGraphics
            ' Box width is the measured text width plus 6, and box 6 is sized from one narrow
            ' character plus 4. Boxes are placed 10 pixels apart.
            Dim textsize As SizeF = g.MeasureString(" 00000 ", Font)
            Dim lngBoxWidth As Integer = CType(textsize.Width + 6, Integer)
            Dim lngBoxHeight As Integer = CType(textsize.Height + 2, Integer)
            Dim labelSizeF As SizeF = g.MeasureString(",", Font)
            Dim lngLabelWidth As Integer = CType(labelSizeF.Width + 4, Integer)
            g.Dispose()

            Dim textBoxCounter As Integer
            'Textboxes - top of control
            For textBoxCounter = 0 To 5
                EntryTB(textBoxCounter).Top = 0
                EntryTB(textBoxCounter).Height = lngBoxHeight
            Next

            'Left to Right
            For textBoxCounter = 0 To 4
                EntryTB(textBoxCounter).Width = lngBoxWidth
            Next
            Me.Entry6.Width = lngLabelWidth

            EntryTB(0).Left = 0

            For textBoxCounter = 1 To 5
                EntryTB(textBoxCounter).Left = EntryTB(textBoxCounter - 1).Left + lngBoxWidth + 10
            Next
            ' The control sizes itself to fit the boxes on every layout, which overrides any width
            ' or height set by the host.
            Me.Width = Me.Entry6.Left + Me.Entry6.Width + 1
            Me.Height = Me.Entry1.Height

            MyBase.OnLayout(levent)
        End Sub
#End Region

#Region "Subs Dealing with Text in the Control"
        ''' <summary>
        ''' Initialize a ContextMenu for Paste and the collection of entry boxes
        ''' </summary>
        ''' <remarks>The boxes and their handlers are set up only once
        '''  </remarks>
        Private Sub InitEntryBoxes()
            'create a new context menu
            Dim cm As New ContextMenu
            Dim mi As New MenuItem("&Paste 26-Digit Code")
            Dim index As Integer = cm.MenuItems.Add(mi)

            AddHandler mi.Click, AddressOf Me.mnCopy

            ' OnLoad and OnLayout both call this method. The check ensures the boxes get their
            ' KeyPress handler and context menu only on the first call, while the menu built above
            ' is recreated on each call.
            If EntryTB(0) Is Nothing Then
                EntryTB(0) = Entry1
                EntryTB(1) = Entry2
                EntryTB(2) = Entry3
                EntryTB(3) = Entry4
                EntryTB(4) = Entry5
                EntryTB(5) = Entry6
                Dim iHandler As Integer

                'set the desired context menus
                For iHandler = 0 To 5
                    AddHandler EntryTB(iHandler).KeyPress, AddressOf Me.GetChar
                    EntryTB(iHandler).ContextMenu = cm
                Next
            End If
        End Sub

        ''' <summary>
        ''' Handle Paste from the Context Menu
        ''' </summary>
        ''' <param name="Sender"></param>
        ''' <param name="e"></param>
        Private Sub mnCopy(ByVal Sender As Object, ByVal e As System.EventArgs)
            If Me.EnablePaste = False Then
                Return
            End If

            Dim txt As String = GetTextFromClipboard()
            Select Case txt
                Case ""
                Case Else
                    ' The pattern accepts lower case, and upper-casing here keeps pasted codes
                    ' consistent with typed ones.
                    txt = txt.ToUpper
            End Select
            Me.InstallCode = txt
            ' RegistrationPasted makes GetvalueEntered skip its unchanged check, so a paste always
            ' reports the state of the boxes. That state may be unchanged if the 500 ms window
            ' dropped a repeat of the code held.
            RegistrationPasted = True

            GetvalueEntered()

            RegistrationPasted = False
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            InitEntryBoxes()
            MyBase.OnLoad(e)
        End Sub

        Private Function GetTextFromClipboard() As String
            ' The Clipboard class works only on an STA thread. From any other thread, a temporary
            ' STA thread reads the clipboard, and Join blocks until it has done so.
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
                Return Clipboard.GetText
            Else
                Dim sb As New System.Text.StringBuilder
                Dim NewThread As New Thread(New ParameterizedThreadStart(AddressOf CopyTextToSb))
                NewThread.SetApartmentState(ApartmentState.STA)
                ' The StringBuilder is the buffer the clipboard thread fills. It is read only
                ' after Join returns.
                NewThread.Start(sb)
                NewThread.Join()
                Return sb.ToString
            End If
        End Function

        Private Sub CopyTextToSb(ByVal o As Object)
            Dim sb As System.Text.StringBuilder = CType(o, System.Text.StringBuilder)
            sb.Append(Clipboard.GetText)
        End Sub

        ''' <summary>
        ''' Handle keyboard input here and assemble the raw code from it
        ''' </summary>
        Private Sub GetChar(ByVal Sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

            Dim SelPos As Integer = 0
            Dim upper As Char = UCase(e.KeyChar)
            Dim codeLength As Integer = rawCode.Length
            Try
                'Ctrl-V
                If e.KeyChar = ChrW(22) Then
                    If _EnablePaste = True Then
                        Dim usercodes As String = GetTextFromClipboard()
                        If usercodes <> "" Then
                            usercodes = usercodes.ToUpper
                        End If
                        Me.InstallCode = usercodes
                        e.Handled = True
                        RegistrationPasted = True
                    End If
                End If
                ' This stops the TextChanged events from this keystroke re-reading the boxes. A
                ' paste overrides it because RegistrationPasted is also set.
                SuppressSetInstallCode = True

                GetvalueEntered()
                Dim tb As TextBox = CType(Sender, TextBox)
                'Most likely if you click on a particular box that is the one you want to
                'work with
                Dim currentTextBoxIndex As Integer = Array.IndexOf(Me.EntryTB, tb)

                ' Only A–Z and 0–9 change the code. AndAlso binds tighter than OrElse, so this is
                ' two ranges joined by OrElse.
                If upper >= "0"c AndAlso upper <= "9"c OrElse upper >= "A"c AndAlso upper <= "Z"c Then

                    'Control has 6 TextBoxes
                    If rawCode.Length <= 25 OrElse tb.SelectionLength > 0 Then
                        'add all text prior to current box
                        Dim selStart As Integer
                        ' SelPos is the caret's position in rawCode. For example, with boxes 1 and
                        ' 2 full and the caret at position 2 in box 3, SelPos = 5 + 5 + 2 = 12.
                        For selStart = 0 To currentTextBoxIndex - 1
                            SelPos = SelPos + Me.EntryTB(selStart).TextLength
                        Next
                        SelPos += tb.SelectionStart

                        If tb.SelectionLength > 0 Then
                            rawCode = rawCode.Substring(0, SelPos) & upper & _
                                rawCode.Substring(SelPos + tb.SelectionLength, rawCode.Length - _
                                SelPos - tb.SelectionLength)
                        Else
                            ' A full box refuses further characters rather than pushing them into
                            ' the next box.
                            If EntryTB(currentTextBoxIndex).TextLength >= 5 Then
                                'box is full - do not overtype
                                e.Handled = True
                                Exit Sub
                            End If
                            rawCode = rawCode.Substring(0, SelPos) & upper & _
                                rawCode.Substring(SelPos + tb.SelectionLength, rawCode.Length - SelPos)
                        End If
                        ' Re-flowing rawCode across the boxes shifts every later character along.
                        ' An insert in box 1 therefore moves one character from each full box into
                        ' the next one.
                        RefreshEntryBoxes()

                        ' The event is raised only when the edit completes the code. With a
                        ' license it carries (True, verification result); without one it carries
                        ' (False, True).
                        If rawCode.Length = 26 Then
                            If Not Me.License Is Nothing Then
                                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, Me.License.VerifyInstallationCode(Me.InstallCode)))
                            Else
                                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                            End If
                        Else
                            ' codeLength was taken before the edit. Replacing a multi-character
                            ' selection can shorten a complete code, and that change is reported
                            ' as incomplete.
                            If codeLength = 26 Then
                                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                            End If
                        End If

                    End If
                    'e.Handled ignores everything not 0-9 A-Z
                    e.Handled = True

                ElseIf upper = ControlChars.Back Then
                    If rawCode.Length > 0 Then
                        Dim selStart As Integer
                        For selStart = 0 To currentTextBoxIndex - 1
                            SelPos = SelPos + Me.EntryTB(selStart).TextLength
                        Next
                        SelPos += tb.SelectionStart

                        ' With the caret at the very start of a box, the last character of the
                        ' box before it is removed. In box 1 nothing is removed.
                        If tb.SelectionStart = 0 AndAlso tb.SelectionLength = 0 Then
                            If currentTextBoxIndex > 0 Then
                                rawCode = rawCode.Substring(0, SelPos - 1) & rawCode.Substring(SelPos)
                                RefreshEntryBoxes()
                                ' If code now incorrect then raise event for code entry incorrect
                                If codeLength = 26 Then
                                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                                End If
                            End If
                            ' This returns early, so the refresh and event below are skipped for
                            ' this path.
                            e.Handled = True
                            Exit Sub
                        ElseIf tb.SelectionLength > 0 Then
                            'If selected chars then delete selected characters
                            rawCode = rawCode.Substring(0, SelPos) & _
                                rawCode.Substring(SelPos + tb.SelectionLength, _
                                rawCode.Length - SelPos - tb.SelectionLength)
                        Else
                            'expected case, delete previous char
                            rawCode = rawCode.Substring(0, SelPos - 1) & _
                                rawCode.Substring(SelPos, rawCode.Length - SelPos)
                        End If
                    End If
                    RefreshEntryBoxes()
                    If codeLength = 26 Then
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))

                    End If

                    e.Handled = True
                Else
                    e.Handled = True
                End If
            Catch exc As Exception
            Finally
                ' Both flags are always cleared, even on the early Exit Sub paths, so later
                ' TextChanged events are not left suppressed.
                SuppressSetInstallCode = False
                RegistrationPasted = False
            End Try
        End Sub

        ''' <summary>
        ''' Function go through this code to amalgamate input of code into buffer
        ''' </summary>
        Private Function GetvalueEntered() As String
            ' This is a per-instance Static guard. RefreshEntryBoxes below sets box text, which
            ' raises TextChanged and calls back in here.
            Static InGetvalueEntered As Boolean
            If InGetvalueEntered Then Return rawCode
            If UpdatingTextBoxes Then Return rawCode

            InGetvalueEntered = True

            Dim sb As New System.Text.StringBuilder
            For i As Integer = 0 To 5
                sb.Append(EntryTB(i).Text)
            Next
            Dim result As String = sb.ToString

            ' Unless this is a paste, the code is left alone and no event is raised when the box
            ' text is unchanged or a keystroke or refresh is in progress.
            If Not RegistrationPasted AndAlso (result = rawCode OrElse SuppressSetInstallCode) Then
                InGetvalueEntered = False
                Return rawCode
            End If

            ' rawCode takes the new code before the events, so InstallCode as read by the event
            ' and its verification is the code now in the boxes.
            Dim oldLength As Integer = rawCode.Length
            rawCode = result
            If result.Length = 26 Then
                If Not Me.License Is Nothing Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, Me.License.VerifyInstallationCode(Me.InstallCode)))
                Else
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                End If
            ElseIf RegistrationPasted AndAlso result.Length <> 26 OrElse oldLength = 26 Then
                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
            End If

            RefreshEntryBoxes()

            InGetvalueEntered = False
            Return rawCode

        End Function

        ' Distribute the raw code over the boxes
        Private Sub RefreshEntryBoxes()
            ' While this flag is set, GetvalueEntered ignores the TextChanged events caused by
            ' writing the boxes.
            UpdatingTextBoxes = True

            Try
                Dim codeLength As Integer = rawCode.Length
                ' rawCode is cut to 26 characters here, so it never holds more than that after a
                ' refresh.
                If codeLength > 26 Then
                    rawCode = rawCode.Substring(0, 26)
                    codeLength = 26
                End If

                ' Empty all control boxes starting at Box 1 to 6
                Dim counter As Integer
                For counter = 0 To 5
                    Me.EntryTB(counter).Text = ""
                Next

                ' Recalculate the control box entries from the code
                For counter = 0 To 5
                    ' The loop returns at the first box holding fewer than 5 characters, so
                    ' Substring never starts past the end. For a full code, box 6 gets the single
                    ' 26th character.
                    Dim s As String = rawCode.Substring(counter * 5)
                    If s.Length > 5 Then s = s.Substring(0, 5)
                    EntryTB(counter).Text = s
                    If s.Length < 5 Then
                        ' Focus and caret move to the end of the first box that is not full. This
                        ' is what advances the user from box to box while typing.
                        Me.EntryTB(counter).Focus()
                        Me.EntryTB(counter).Select(s.Length, 0)
                        Return
                    End If
                Next

            Catch ex As Exception
            Finally
                UpdatingTextBoxes = False
            End Try
        End Sub

        Private Sub RemoveHandlers(ByVal disposing As Boolean)

            Dim iHandler As Integer
            ' Handlers are removed only on an explicit dispose.
            If disposing Then
                For iHandler = 0 To 5
                    RemoveHandler EntryTB(iHandler).KeyPress, AddressOf Me.GetChar
                Next
            End If
        End Sub

        ' Flag used while the boxes are refreshed from the raw code
        Private UpdatingTextBoxes As Boolean
#End Region

#Region "Design - Box Setup"
        Private Sub EntryTextChanged(ByVal Sender As Object, ByVal e As EventArgs) Handles Entry1.TextChanged, Entry2.TextChanged, Entry3.TextChanged, Entry4.TextChanged, Entry5.TextChanged, Entry6.TextChanged
            GetvalueEntered()
        End Sub

#End Region

#Region "Events Flag"

        Private RegistrationPasted As Boolean
#End Region

    End Class

    'Class Used to broadcast that an Entry Code was Completed with the Entry of the 26th Character
    <DoNotObfuscate()>
    Public Class CodeEntryEventArgs

        Inherits System.EventArgs

        ''' <summary>Whether the code was checked by the Licensing Component</summary>
        ''' <remarks>
        ''' The first entry is whether you checked it against your licensing component,
        ''' the second value is the result of that check
        ''' </remarks>
        Public ValidationChecked As Boolean
        Public IsValid As Boolean

        ''' <summary>
        ''' The combinations raised are (True, result) when checked against a license, (False, True)
        ''' when complete without a license, and (False, False) when the code became incomplete.
        ''' </summary>
        Public Sub New(ByVal [checked] As Boolean, ByVal valid As Boolean)
            ValidationChecked = [checked]
            IsValid = valid
        End Sub

    End Class
End Namespace
