Imports System.Globalization
Imports System.Resources
Imports System.Runtime.Serialization

Namespace Ralnorix.MachineLicense40
''' <summary>
''' Represents an error condition raised by the <see cref="Ralnorix.MachineLicense40.License">License</see> functions.
''' </summary>
''' <remarks>
''' Each exception is constructed
''' with a default description and an enumeration that indicates the reason the exception 
''' happened. Code can test the value of the enumeration to detect the problem and potentially
''' handle it. The best practice is, however, for the application to simply display an error
''' message and not attempt execution any further.
''' </remarks>
<Serializable(), DoNotObfuscate()> _
Public NotInheritable Class MachineLicenseException
    Inherits ApplicationException 'Custom exceptions should always send base class as ApplicationException

    Private Shared m_ResourceManager As ResourceManager
    Private Shared m_SyncRoot() As Integer = {0}
    ''' <summary>
    ''' Enumerates the specific reason for an exception
    ''' </summary>
    Public Enum MachineLicenseExceptionTypes As Integer
        Undefined = 0
        NoApplication = 1
        InvalidDemoRequest = 2
        InvalidInstallCode = 3
        AsyncInProgress = 4
        BadName = 5
        BadSystemID = 6
        NoResource = 7
        NoServers = 8
        InvalidCustomData = 9
        LicenseFailure = 10
        BadSystemID2 = 11
        InvalidISCertificate = 12
        AlreadySigned = 13
        PluginClientNoLicense = 14
        ClientConfigurationError = 15
        PluginCertRequired = 16
        PluginNoServer = 17
        WMIError800705AF = 18 'Security zone problem during WMI access
        UnsafeString = 19
        FileResourceError = 20
        FileNotFound = 21
        InvalidLicense = 22
    End Enum

    Private m_ExceptionType As MachineLicenseExceptionTypes
    ''' <summary>
    ''' Obtains the specific reason for this exception.
    ''' </summary>
    Public ReadOnly Property ExceptionType() As MachineLicenseExceptionTypes
        Get
            Return m_ExceptionType
        End Get
    End Property
    ''' <summary>
    ''' Creates an exception with the specified message.
    ''' </summary>
    ''' <remarks>
    ''' ExceptionType is left at a default value of <see cref="MachineLicenseExceptionTypes.Undefined"/>
    ''' </remarks>
    ''' <param name="message">A string that describes the error condition</param>
    Public Sub New(ByVal message As String)
        MyBase.New(GetLocalizedString(message))
    End Sub
    ''' <summary>
    ''' Creates an exception with the specified message and inner exception.
    ''' </summary>
    ''' <remarks>
    ''' The inner exception contains the underlying exception that triggered
    ''' this exception.
    ''' ExceptionType is left at a default value of <see cref="MachineLicenseExceptionTypes.Undefined"/>
    ''' </remarks>
    ''' <param name="message">A string that describes the error condition</param>
    ''' <param name="innerexception">The underlying exception</param>
    Public Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(GetLocalizedString(message), innerexception)
    End Sub
    ''' <summary>
    ''' Creates an exception with the default string for the undefined exception type.
    ''' </summary>

    Public Sub New()
        MyBase.New(GetLocalizedString("Undefined"))
    End Sub
    ''' <summary>
    ''' Used to serialize the exception. Currently unused.
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes) As MachineLicenseException
        Dim M As MachineLicenseException = CreateException(ExceptionType, Nothing, Nothing)
        M.m_ExceptionType = ExceptionType
        Return M
    End Function
    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal Parameter As String) As MachineLicenseException
        Dim M As MachineLicenseException = CreateException(ExceptionType, Nothing, Parameter)
        M.m_ExceptionType = ExceptionType
        Return M
    End Function

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal InnerException As Exception, ByVal ParamArray Parameters() As String) As MachineLicenseException
        Dim Key As String
        Key = System.Enum.GetName(GetType(MachineLicenseExceptionTypes), ExceptionType)
        Dim LocalizedMessage As String = GetLocalizedString(Key)
        Dim FinalMessage As String = LocalizedMessage
        'Do not include the error code in the output.
        If Key = FinalMessage Then
            ' No localized resource exists for this exception type
            FinalMessage = "An unknown licensing error occurred."
        End If
        If Parameters IsNot Nothing Then
            Try
                FinalMessage = String.Format(CultureInfo.CurrentCulture, FinalMessage, Parameters)
            Catch
                ' If String.Format fails, just fall back to the non-parameterized message. 
                ' Will only happen due to developer error.
            End Try
        End If
        Dim MLE As MachineLicenseException
        If InnerException Is Nothing Then
            MLE = New MachineLicenseException(FinalMessage)
        Else
            MLE = New MachineLicenseException(FinalMessage, InnerException)
        End If
        MLE.m_ExceptionType = ExceptionType
        Return MLE
    End Function

    '    +++ returns localized string for Exception or Warning 

    Friend Shared Function GetLocalizedString(ByVal ExceptionName As String) As String
        Dim LocalizedString As String = ExceptionName
        Try
            SyncLock m_SyncRoot
                If m_ResourceManager Is Nothing Then
                    Dim ResourceManagerName As String = GetType(MachineLicenseException).Namespace & ".Messages"
                    m_ResourceManager = New ResourceManager(ResourceManagerName, GetType(MachineLicenseException).Assembly)
                End If
                LocalizedString = m_ResourceManager.GetString( _
                   ExceptionName, System.Globalization.CultureInfo.CurrentUICulture())
                If LocalizedString Is Nothing Then
                    LocalizedString = ExceptionName
                End If
            End SyncLock
        Catch
            ' If the resource lookup fails, just fall back to the exception name.
        End Try
        Return LocalizedString
    End Function

End Class
End Namespace
