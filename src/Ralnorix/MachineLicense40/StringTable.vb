Namespace Ralnorix.MachineLicense40

''' <summary>
''' Stand-in for the table of strings that the code hides. It decodes nothing: each call returns a
''' stable token made from the string's number alone.
''' </summary>
Friend NotInheritable Class StringTable

    Friend Shared Function GetString(ByVal index As Integer) As String
        Return "S" & index.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function ajz(ByVal index As Integer) As String
        Return GetString(index)
    End Function

End Class
End Namespace
