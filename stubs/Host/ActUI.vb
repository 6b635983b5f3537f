' Stand-in of the host's user interface types (Act.UI, Act.UI.Core): the main window with its menu
' bar and the plug-in contract, only what the add-in calls. The host program can't be had here.
Imports Act.Framework
Imports Act.UI.Core

Namespace Act.UI

    Public Interface IPlugin
        Sub OnLoad(ByVal App As ActApplication)
        Sub OnUnLoad()
    End Interface

    Public Delegate Sub CommandHandler(ByVal text As String)

    Public Enum RegisterType
        PopupCommand
    End Enum

    ''' <summary>The host's main window, with the menu bar "mnuMain" and its empty "Silent" menu.</summary>
    Public Class ActApplication
        Inherits Form

        Private ReadOnly commands As New Dictionary(Of String, CommandHandler)

        Public ReadOnly Property ActFramework As New ActFramework
        Public ReadOnly Property Explorer As New ActExplorer
        Public Property PADFileToOpen As String

        Public Event BeforeLogon As EventHandler
        Public Event AfterLogon As EventHandler
        Public Event BeforeLogoff As EventHandler
        Public Event AfterLogoff As EventHandler
        Public Event Shutdown As EventHandler
        Public Event UIClosing As EventHandler

        Public Sub New()
            Text = "Host"
            Dim bar As New MenuStrip With {.Name = "mnuMain"}
            Controls.Add(bar)
            MainMenuStrip = bar
            Explorer.Bars.Add("mnuMain", New CommandBar(bar, Me))
            Explorer.CommandBarCollection("mnuMain").Add(New CommandBarControl("Silent", "Silent"))
        End Sub

        Public Sub RegisterCommand(ByVal urn As String, ByVal handler As CommandHandler, ByVal type As RegisterType)
            commands(urn) = handler
        End Sub

        Public Sub RevokeCommand(ByVal urn As String)
            commands.Remove(urn)
        End Sub

        ''' <summary>Runs the handler registered under the URN, as a click on its menu item does.</summary>
        Public Sub RunCommand(ByVal urn As String, ByVal text As String)
            Dim handler As CommandHandler = Nothing
            If commands.TryGetValue(urn, handler) Then handler(text)
        End Sub

        ''' <summary>
        ''' Opens no database, unlike the host's logon. This stub only records the file and user
        ''' name between the two logon events.
        ''' </summary>
        Public Sub Logon(ByVal databaseFile As String, ByVal userName As String)
            RaiseEvent BeforeLogon(Me, EventArgs.Empty)
            PADFileToOpen = databaseFile
            ActFramework.CurrentUser.UserLogOn = userName
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
        End Sub

        Public Sub Logoff()
            RaiseEvent BeforeLogoff(Me, EventArgs.Empty)
            RaiseEvent AfterLogoff(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            RaiseEvent UIClosing(Me, EventArgs.Empty)
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            MyBase.OnFormClosed(e)
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class ActExplorer
        Friend ReadOnly Bars As New Dictionary(Of String, CommandBar)

        Public Function CommandBarCollection(ByVal name As String) As CommandBar
            Return Bars(name)
        End Function
    End Class

End Namespace

Namespace Act.UI.Core

    ''' <summary>A menu bar of the main window.</summary>
    Public Class CommandBar
        Private ReadOnly strip As MenuStrip
        Private ReadOnly app As ActApplication
        Private ReadOnly top As New List(Of CommandBarControl)

        Friend Sub New(ByVal strip As MenuStrip, ByVal app As ActApplication)
            Me.strip = strip
            Me.app = app
        End Sub

        Friend Sub Add(ByVal control As CommandBarControl)
            control.Attach(app)
            top.Add(control)
            strip.Items.Add(control.MenuItem)
        End Sub

        ''' <summary>Finds a control anywhere in the bar by URN; Nothing where there is none.</summary>
        Public Function ControlCollection(ByVal urn As String) As CommandBarControl
            Return FindIn(top, urn)
        End Function

        Friend Shared Function FindIn(ByVal controls As List(Of CommandBarControl), ByVal urn As String) As CommandBarControl
            For Each c As CommandBarControl In controls
                Dim found As CommandBarControl = c.Find(urn)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class

    Public Class CommandBarControl
        Public Enum ItemDisplayStyle
            DefaultTextOnly
        End Enum

        Public ReadOnly Property Urn As String
        Public ReadOnly Property MenuItem As ToolStripMenuItem
        Public ReadOnly Property SubItems As New List(Of CommandBarControl)
        Public Property DisplayStyle As ItemDisplayStyle
        Private app As ActApplication

        Public Sub New(ByVal text As String, ByVal urn As String)
            Me.Urn = urn
            MenuItem = New ToolStripMenuItem(text)
            AddHandler MenuItem.Click, Sub() If app IsNot Nothing AndAlso SubItems.Count = 0 Then app.RunCommand(Me.Urn, MenuItem.Text)
        End Sub

        Friend Sub Attach(ByVal owner As ActApplication)
            app = owner
            For Each c As CommandBarControl In SubItems
                c.Attach(owner)
            Next
        End Sub

        Friend Function Find(ByVal urn As String) As CommandBarControl
            If Me.Urn = urn Then Return Me
            Return CommandBar.FindIn(SubItems, urn)
        End Function

        Public Sub AddSubItem(ByVal item As CommandBarControl)
            item.Attach(app)
            SubItems.Add(item)
            MenuItem.DropDownItems.Add(item.MenuItem)
        End Sub

        Public Sub RemoveSubItem(ByVal item As CommandBarControl)
            SubItems.Remove(item)
            MenuItem.DropDownItems.Remove(item.MenuItem)
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        ''' <summary>
        ''' The image, shortcut and tag arguments are ignored here, so the menu item gets no picture
        ''' or shortcut key, unlike the host's button.
        ''' </summary>
        Public Sub New(ByVal text As String, ByVal toolTip As String, ByVal image As Object, ByVal urn As String, ByVal shortcut As Object, ByVal tag As Object)
            MyBase.New(text, urn)
            MenuItem.ToolTipText = toolTip
        End Sub
    End Class

End Namespace
