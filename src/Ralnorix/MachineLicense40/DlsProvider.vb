' Supplies a component-model LicenseProvider that accepts only instances implementing
' IDlsLicensedComponent. At runtime it reuses a saved key when the component verifies it;
' otherwise it asks the component for a new key. A granted key is stored back into the
' LicenseContext and wrapped in a DlsLicense, a License that only carries the key string.
Imports System.ComponentModel

Namespace Ralnorix.MachineLicense40



  Public Class DlsLicense
    Inherits License

    Dim m_key As String

    Public Sub New(ByVal RuntimeKey As String)
      Me.m_key = RuntimeKey
    End Sub

    Public Overrides ReadOnly Property LicenseKey() As String
      Get
        Return Me.m_key
      End Get
    End Property


    Public Overrides Sub Dispose()
      ' Nothing to dispose of
    End Sub
  End Class

  Public Class DlsProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Used only as a lock object; the shared context field below is published under it.
    ''' </summary>
    Friend Shared _contextLock As New System.Text.StringBuilder

    ''' <summary>
    ''' Holds the LicenseContext only while GetLicenseKey runs, so code reached from that call can
    ''' see it. It is Nothing at all other times.
    ''' </summary>
    Friend Shared _currentContext As LicenseContext

    Private dlscomp As IDlsLicensedComponent

    Public Sub New()
    End Sub

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal mytype As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License

      If context Is Nothing Then
        If allowExceptions Then
          Throw New LicenseException(mytype)
        Else
          Return Nothing
        End If
      End If

      Dim dlscomp As IDlsLicensedComponent = TryCast(instance, IDlsLicensedComponent)

      If dlscomp Is Nothing Then
        If allowExceptions Then
          Throw New LicenseException(mytype)
        Else
          Return Nothing
        End If
      End If

      Me.dlscomp = instance

      Dim licensekey As String

      If context.UsageMode = LicenseUsageMode.Runtime Then
        licensekey = context.GetSavedLicenseKey(mytype, Nothing)
        ' VB's <> treats Nothing as equal to "", so a missing saved key also skips verification. A
        ' key that fails verification falls through to requesting a fresh one.
        If licensekey <> "" Then
          If dlscomp.VerifyLicenseKey(licensekey) Then
            Return New DlsLicense(licensekey)
          End If
        End If
      End If


      ' The lock stops concurrent GetLicense calls from overwriting each other's published
      ' context.
      SyncLock _contextLock
        _currentContext = context
        licensekey = dlscomp.GetLicenseKey(context.UsageMode)
        _currentContext = Nothing
      End SyncLock

      If licensekey = "" Then
        If allowExceptions Then
          Throw New LicenseException(mytype)
        Else
          Return Nothing
        End If
      End If

      ' Saving the key lets a later runtime request take the verification path above.
      context.SetSavedLicenseKey(mytype, licensekey)
      Return New DlsLicense(licensekey)

    End Function
  End Class


  Public Class ClientLicenseEventArgs
    Inherits System.EventArgs
    Public InstallResults As InstallErrorResults

    Public Sub New(ByVal results As InstallErrorResults)
      Me.InstallResults = results
    End Sub

  End Class

End Namespace
