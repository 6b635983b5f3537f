Imports Act.Framework
Imports Act.UI
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Windows.Forms

Namespace CrystalClearEssentials2
''' <summary>
''' Shows the report Plugin.strReportName, logged on with the values the plug-in keeps at logon.
''' RunRpt hands in the host's objects and tears the form down after it closes.
''' </summary>
Public Class frmCrystalViewer
    Inherits System.Windows.Forms.Form

    Public MYACTFM As ActFramework
    Public MYACTAPP As ActApplication
    Public MyReportDocument As New ReportDocument
    ' The viewer control that shows the report.
    Public ReportViewer As New CrystalReportViewer With {.Dock = DockStyle.Fill}
    ' The database logon values of the report.
    Public LogonInfo As ConnectionInfo
    ' The status bar and its label, naming the database and user the report is logged on with.
    Public StatusBar As New StatusStrip
    Public StatusLabel As New ToolStripStatusLabel

    Public Sub New()
        Text = "Crystal Clear Report Viewer"
        ClientSize = New Size(640, 480)
        StatusBar.Items.Add(StatusLabel)
        Controls.Add(ReportViewer)
        Controls.Add(StatusBar)
    End Sub

    Private Sub frmCrystalViewer_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        MyReportDocument.Load(Plugin.strReportName)
        LogonInfo = New ConnectionInfo With {.ServerName = Plugin.sDatabasePad, .UserID = Plugin.sUsername, .Password = Plugin.sPassword}
        MyReportDocument.SetDatabaseLogon(LogonInfo)
        ReportViewer.ReportSource = MyReportDocument
        StatusLabel.Text = LogonInfo.ServerName & " - " & LogonInfo.UserID
    End Sub

End Class
End Namespace
