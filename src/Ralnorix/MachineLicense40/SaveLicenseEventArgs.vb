' Carries a license XML document and where to save it, either on disk at a file path or under an
' isolated storage name, so event handlers can inspect or change the destination. Both the
' constructor and Clone copy the document, so an instance never shares its XmlDocument with the
' caller or with a clone.
Imports System.ComponentModel

Namespace Ralnorix.MachineLicense40

  Public Class SaveLicenseEventArgs
    Inherits EventArgs
    Implements ICloneable

    Private m_filepath As String
    Private m_IsoStorageName As String
    Private m_doc As System.Xml.XmlDocument
    Private m_SavetoDisk As SaveLicenseModes
    Private m_DoNotOverwriteExistingLicense As Boolean


    Public Property LicenseFilePath() As String
      Get
        Return Me.m_filepath
      End Get
      Set(ByVal Value As String)
        Me.m_filepath = Value
      End Set
    End Property

    Public Property IsolatedStorageName() As String
      Get
        Return Me.m_IsoStorageName
      End Get
      Set(ByVal Value As String)
        Me.m_IsoStorageName = Value
      End Set
    End Property

    Public Property SaveLicenseMode() As SaveLicenseModes
      Get
        Return m_SavetoDisk
      End Get
      Set(ByVal Value As SaveLicenseModes)
        m_SavetoDisk = Value
      End Set
    End Property

    ReadOnly Property XMLDoc() As System.Xml.XmlDocument
      Get
        Return Me.m_doc
      End Get
    End Property

    ''' <summary>
    ''' Only the constructor sets this; handlers can read it but not change it.
    ''' </summary>
    ReadOnly Property DoNotOverwriteExistingLicense() As Boolean
      Get
        Return Me.m_DoNotOverwriteExistingLicense
      End Get

    End Property


    Public Sub New(ByVal doc As System.Xml.XmlDocument, ByVal licpath As String, ByVal DontOverwrite As Boolean, ByVal appname As String)
      ' Throws if doc is Nothing. XmlDocument.Clone copies the whole tree, so edits made by
      ' handlers never reach the caller's document.
      Me.m_doc = doc.Clone
      ' The wrapped application name set below replaces this Nothing.
      Me.m_IsoStorageName = Nothing
      Me.m_filepath = licpath
      ' Saving to disk is the default until a handler changes SaveLicenseMode.
      Me.m_SavetoDisk = SaveLicenseModes.SaveToDisk
      Me.m_DoNotOverwriteExistingLicense = DontOverwrite
      Me.m_IsoStorageName = LicenseHelpers.WrapLicenseName(appname)
    End Sub

    ''' <summary>
    ''' Exists only so Clone can create an empty instance and fill in its fields.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
      Dim result As New SaveLicenseEventArgs
      With result
        .m_filepath = Me.m_filepath
        .m_IsoStorageName = Me.m_IsoStorageName
        .m_SavetoDisk = Me.m_SavetoDisk
        ' Another deep copy, so the clone and the original can be edited independently; the
        ' strings, enum and Boolean need no copying.
        .m_doc = Me.m_doc.Clone
        .m_DoNotOverwriteExistingLicense = Me.m_DoNotOverwriteExistingLicense
      End With

      Return result
    End Function

  End Class

End Namespace
