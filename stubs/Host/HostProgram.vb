' Stand-in start program of the host: it does the host's part and no more. It opens the main window,
' loads the add-in from its DLL through IPlugin, logs on with the database file and user name given
' on its command line, and its own menu logs off and on again.
Imports System.Reflection

Namespace Act.UI

    Public Module HostProgram

        Public Sub Main(ByVal args As String())
            If args.Length < 2 Then
                Console.Error.WriteLine("usage: Act.exe <database file> <user name>")
                Environment.Exit(2)
            End If
            Dim app As New ActApplication
            Dim dll As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CrystalClearEssentials2.dll")
            Dim plugin As IPlugin = CType(Activator.CreateInstance(Assembly.LoadFrom(dll).GetType("CrystalClearEssentials2.Plugin", True)), IPlugin)
            plugin.OnLoad(app)

            Dim session As New ToolStripMenuItem("Session")
            session.DropDownItems.Add("Log off", Nothing, Sub() app.Logoff())
            session.DropDownItems.Add("Log on", Nothing, Sub() app.Logon(args(0), args(1)))
            app.MainMenuStrip.Items.Insert(0, session)

            app.Logon(args(0), args(1))
            Application.Run(app)
            plugin.OnUnLoad()
        End Sub

    End Module

End Namespace
