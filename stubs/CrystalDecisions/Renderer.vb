' Stand-in of the report renderer, which can't be had here: a report document that reads its file
' and keeps its logon values, and a viewer control that shows which report file is loaded and its
' size. It renders nothing.
Namespace CrystalDecisions.Shared

    ''' <summary>The database logon values of a report.</summary>
    Public Class ConnectionInfo
        Public Property ServerName As String
        Public Property UserID As String
        Public Property Password As String
    End Class

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Implements IDisposable

        Public ReadOnly Property FileName As String
        Public ReadOnly Property Size As Long
        Public ReadOnly Property IsLoaded As Boolean
        Public ReadOnly Property Connection As CrystalDecisions.Shared.ConnectionInfo

        ''' <summary>Reads the report file; a missing file throws.</summary>
        Public Sub Load(ByVal path As String)
            _Size = IO.File.ReadAllBytes(path).LongLength
            _FileName = path
            _IsLoaded = True
        End Sub

        Public Sub SetDatabaseLogon(ByVal connection As CrystalDecisions.Shared.ConnectionInfo)
            _Connection = connection
        End Sub

        Public Sub Close()
            _IsLoaded = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsLoaded = False
            _Connection = Nothing
        End Sub
    End Class

End Namespace

Namespace CrystalDecisions.Windows.Forms

    Public Class CrystalReportViewer
        Inherits UserControl

        Private ReadOnly display As New Label With {.Dock = DockStyle.Fill, .Name = "ReportLabel"}
        Private source As CrystalDecisions.CrystalReports.Engine.ReportDocument

        Public Sub New()
            Controls.Add(display)
        End Sub

        Public Property ReportSource As CrystalDecisions.CrystalReports.Engine.ReportDocument
            Get
                Return source
            End Get
            Set(ByVal value As CrystalDecisions.CrystalReports.Engine.ReportDocument)
                source = value
                display.Text = If(value Is Nothing, "", "Report: " & value.FileName & " (" & value.Size & " bytes)")
            End Set
        End Property
    End Class

End Namespace
