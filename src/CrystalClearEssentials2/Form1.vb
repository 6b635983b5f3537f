' A Windows form that keeps the host application and framework objects handed in by its caller
' through two properties, alongside fields for contact and company field descriptors.
Imports Act.Framework
Imports Act.UI

Namespace CrystalClearEssentials2
Public Class Form1
    Inherits System.Windows.Forms.Form
    Private myACTFMVar As ActFramework
    Private myACTAPPVar As ActApplication
    ''' <summary>
    ''' Separate from myACTFMVar: HostFramework reads and writes myACTFMVar, so setting that
    ''' property leaves this field unchanged.
    ''' </summary>
    Dim myActFramework As ActFramework

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Property MYACTAPP() As ActApplication
        Get
            Return Me.myACTAPPVar
        End Get
        Set(ByVal Value As ActApplication)
            Me.myACTAPPVar = Value
        End Set
    End Property

    Public Property HostFramework() As ActFramework
        Get
            Return myACTFMVar
        End Get
        Set(ByVal Value As ActFramework)
            myACTFMVar = Value
        End Set
    End Property
    Dim blnActive As Boolean
    ''' <summary>
    ''' Starts as an empty string, not Nothing.
    ''' </summary>
    Dim PrevViewName As String = String.Empty
    Dim myConFD() As Contacts.ContactFieldDescriptor
    Dim myConFD1 As Contacts.ContactFieldDescriptor
    Dim myCompanyFD() As Companies.CompanyFieldDescriptor
    Dim myCompanyFD1 As Companies.CompanyFieldDescriptor
    Dim intCount1 As Integer
    Dim strCompKey As String

End Class
End Namespace
