Namespace CrystalClearEssentials2
''' <summary>
''' Text pieces shared by the add-in's forms.
''' </summary>
Public Class cAspectBase
    ''' <summary>The line break that CertificateInfo puts between the lines of its text.</summary>
    Public Shared ReadOnly NewLineBreak As String = vbCrLf
End Class
End Namespace
