Namespace Ralnorix.MachineLicense40
''' <summary>
''' Holds one named identifier value as a pair of strings.
''' </summary>
Public Class SystemIdentifierInfo
    Private sin, siv As String

    Property Name() As String
        Get
            Return sin
        End Get
        Set(ByVal value As String)
            sin = value
        End Set
    End Property

    Property Value() As String
        Get
            Return siv
        End Get
        Set(ByVal value As String)
            siv = value
        End Set
    End Property

    Public Sub New(ByVal siName As String, ByVal siValue As String)
        MyBase.New()
        Name = siName
        Value = siValue
    End Sub

    ''' <summary>
    ''' Compares both parts with VB string equality, so Nothing equals an empty string.
    ''' Object.Equals and GetHashCode are not overridden, so hashed collections still compare by
    ''' reference, and a Nothing argument throws.
    ''' </summary>
    Public Overloads Function Equals(ByVal OtherIdentifier As SystemIdentifierInfo) As Boolean
        Return (Name = OtherIdentifier.Name) AndAlso (Value = OtherIdentifier.Value)
    End Function

End Class
End Namespace
