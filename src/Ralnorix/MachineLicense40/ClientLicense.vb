#Region "Imports statements"
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports System.Reflection
Imports System.IO.IsolatedStorage
Imports System.Resources
Imports System.Net

Imports System.Diagnostics


#End Region

Namespace Ralnorix.MachineLicense40

#Region "Client-side license class"
    ''' <summary>The main client-side licensing component</summary>
    ''' <remarks>For most purposes, ClientLicense will be the only licensing component you will use directly</remarks>
    <ToolboxBitmap(GetType(Bitmap))> _
    Public Class ClientLicense
        Inherits System.ComponentModel.Component
        Private Shared _debugChecked As Boolean
        Private Shared _debugValid As Boolean

        Private Shared _debugError As String
        Friend Declare Function InternetGetConnectedStateEx Lib "wininet.dll" (ByRef lpdwFlags As Int32, lpszConnectionName As System.Text.StringBuilder, dwNameLen As Int32, dwReserved As Int32) As Boolean

        Private Shared _debugLicense As ClientLicense
        Friend Shared _nameRegex As New Regex(StringTable.GetString(22824))

        Private _licenseServers As String()
        Private _applicationName As String
        Private _applicationPassword As String
        Private _demoExpiration As Integer
        Private _licenseFilePath As String
        Private _certificate As XmlDocument
        Private _additionalSystemIdentifiers As ISystemIdentifier()
        Private _customData As Specialized.StringDictionary
        Private _publicKey As String
        Private _installationDate As DateTime
        Private _expirationDate As DateTime
        Private _demoRequireInternet As Boolean
        Private _timeServerSettings As TimeServerOptions
        Private _defaultMatchAlgorithm As BuiltInMatchAlgorithms
        Private _keyDisabled As Boolean
        Private _installationSerial As String
        Private _runtimeKey As String
        Private _subscriptionDaysRemaining As Integer
        Private _certificateUpdateDate As DateTime
        Private _validationInfo As String
        Private _certificateVersion As Integer

        Private Const DefaultServerTimeout As Integer = 10000
        Friend Const TraceSourceName As String = "DLS20Client"

        Private Const ConnectionModem As Integer = 1
        Private Const ConnectionLan As Integer = 2
        Private Const ConnectionProxy As Integer = 4
        Private Const ConnectionModemBusy As Integer = 8
        Private Const ConnectionRasInstalled As Integer = 16
        Private Const ConnectionOffline As Integer = 32
        Private Const ConnectionConfigured As Integer = 64

        Public Sub New(ByVal Container As System.ComponentModel.IContainer)
            MyClass.New()
            'Required for Windows.Forms Class Composition Designer support
            Container.Add(Me)
            InitializeTracing()
        End Sub


        Public Sub New()
            MyBase.New()

            'This call is required by the Component Designer.
            InitializeTracing()
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
        End Sub

        'Component overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            Try
                RsaLicenseCrypto.Log.Listeners.Remove(_traceListener)
            Catch ex As Exception

            End Try

            MyBase.Dispose(disposing)
        End Sub

        'Required by the Component Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Component Designer
        'It can be modified using the Component Designer.
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        End Sub

        Event SaveLicense(ByVal sender As Object, ByVal e As SaveLicenseEventArgs)


        ''' <summary>Called if a license is no longer valid and we should kill the current on</summary>
        ''' <param name="sender">The ClientLicense component calling the method</param>
        ''' <param name="e">Contains arguments passed on to set where to look for the current setting</param>
        ''' <remarks></remarks>
        Event KillRecentLicense(ByVal sender As Object, ByVal e As SaveLicenseEventArgs)

        Private Sub InitializeTracing()
            Dim lindex As Integer

            _traceListener = New DLSTraceListener
            lindex = m_Trace.Listeners.Add(_traceListener)
            RsaLicenseCrypto.Log.Listeners.Add(_traceListener)

            _serverTimeout = DefaultServerTimeout
        End Sub
        Public Property DiagnosticLevel As SourceLevels
            Get
                If m_Trace.Switch IsNot Nothing Then
                    Return m_Trace.Switch.Level
                End If
                Return SourceLevels.Off
            End Get
            Set(value As SourceLevels)
                m_Trace.Switch = New SourceSwitch(StringTable.GetString(22885), value.ToString())
            End Set
        End Property
        Private _excludeDefaultIdentifiers As Boolean = False
        <DoNotObfuscate> Friend m_ClientTraceSwitch As New TraceSwitch(StringTable.GetString(22866), StringTable.GetString(22854))
        <DoNotObfuscate> Friend m_Trace As New TraceSource(StringTable.GetString(22907), SourceLevels.Error)
        Friend _traceListener As DLSTraceListener = Nothing
        Private _internalLicenseFilePath As String = Nothing
        Private _proxy As WebProxy = Nothing
        Private _credentials As NetworkCredential = Nothing
        Private _subscriptionEnd As DateTime = DateTime.MinValue
        Private _verificationMode As VerificationModes = VerificationModes.Normal
        Private _extraInstallData As IDictionary = Nothing
        Private _createdAt As DateTime = Now

#Region "SetupStuff"
        ''' <summary>This enables you to manually set the application information and license public key.</summary>
        ''' <param name="ApplicationName">Name of the software package to be licensed. This name must match your entry on the licensing web site</param>
        ''' <param name="Password">The Application Password. You must use the same password you used with the tools on the licensing web site</param>
        ''' <param name="PublicKey">The public key part of the key set generated using the tools on the licensing web site</param>
        ''' <remarks>You should call LoadFromResourceFile instead</remarks>
        ''' <exception cref="System.ArgumentException">Raised if invalid values are set</exception>
        Public Sub New(ByVal ApplicationName As String,
                       ByVal Password As String,
                       ByVal PublicKey As String)
            MyBase.New()
            InitializeTracing()

            If ApplicationName = "" OrElse Not _nameRegex.IsMatch(ApplicationName) OrElse ApplicationName.Length > 50 Then
                Trace(StringTable.GetString(22697), TraceLevel.Error)
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(22761)), StringTable.GetString(22552))
            End If
            If Password = "" OrElse Not _nameRegex.IsMatch(Password) OrElse Password.Length > 12 Then
                Trace(StringTable.GetString(22536), TraceLevel.Error)
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(22761)), StringTable.GetString(22599))
            End If
            If PublicKey = "" Then
                Trace(StringTable.GetString(22606), TraceLevel.Error)
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(22761)), StringTable.GetString(22429))
            End If
            _applicationName = ApplicationName
            _applicationPassword = Password
            _publicKey = PublicKey
            _defaultMatchAlgorithm = BuiltInMatchAlgorithms.newdefault
        End Sub

        ''' <summary>Constructor allowing storage of a sealed form of the data inside the assembly using the resource functionality</summary>
        ''' <param name="ResourceName">Name of the embedded resource containing identifying information</param>
        ''' <remarks>A convenient way to encode your protection settings is to add a resource file to your application</remarks>
        <SecuritySafeCritical()> Public Sub New(ByVal ResourceName As String)
            MyBase.New()

            LoadFromResource(ResourceName, System.Reflection.Assembly.GetCallingAssembly)


        End Sub

        ''' <summary>
        ''' Constructs a ClientLicense object with the provided resource assembly and file name
        ''' </summary>
        ''' <param name="ResourceName"></param>
        ''' <param name="AssemblyContainingResource"></param>
        ''' <remarks></remarks>
        <SecurityCritical()> Public Sub New(ByVal ResourceName As String, ByVal AssemblyContainingResource As System.Reflection.Assembly)
            MyBase.New()

            LoadFromResource(ResourceName, AssemblyContainingResource)

        End Sub

        ''' <summary>Constructor allowing storage of a sealed form of the data inside the assembly using the resource functionality</summary>
        ''' <param name="rr">A resource reader holding the licensing information</param>
        ''' <remarks></remarks>
        <SecurityCritical()>
        Public Sub New(ByVal rr As IResourceReader)
            MyBase.New()

            InitializeTracing()

            ReadResourceSettings(rr)
        End Sub

        <SecuritySafeCritical()> Private Sub LoadFromResource(ByVal ResourceName As String, ByVal AssemblyContainingResource As System.Reflection.Assembly)
            InitializeTracing()
            Try
                LoadResources(AssemblyContainingResource, ResourceName)
            Catch ex1 As Exception
                Trace(StringTable.GetString(22308), TraceLevel.Warning)
                Try
                    LoadResources(System.Reflection.Assembly.Load(StringTable.GetString(22160)), ResourceName)
                Catch ex As IO.FileNotFoundException
                    Trace(StringTable.GetString(22148), TraceLevel.Error)
                    Throw ex1
                Catch ex3 As Exception
                    Trace(StringTable.GetString(22241), TraceLevel.Error)
                    Throw ex3
                End Try

            End Try
        End Sub

        ''' <summary>Contains one or more urls to a verification service. The licenseserver should be spaced at least 10 minutes apart to avoid certificate invalidations.</summary>
        ''' <value>One or more fully qualified urls</value>
        ''' <remarks>Urls should end in activation.asmx and point to a web service. The library will append activation.asmx</remarks>
        <Description("URL of license servers to use")> _
        <Category("Licensing")> _
        Public Property LicenseServers As String()
            Get
                Return _licenseServers
            End Get
            Set(ByVal Value As String())
                If _resourceLocked Then
                    If Value Is Nothing Then Exit Property
                End If
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

                If Value IsNot Nothing Then
                    For j As Int32 = 0 To Value.Length - 1
                        Dim s As String = Value(j)

                        If s.ToLower.EndsWith(StringTable.GetString(22097)) Then Continue For
                        If Not s.EndsWith(StringTable.GetString(22082)) Then s = s & StringTable.GetString(22082)
                        s = s & StringTable.GetString(22097)
                        Value(j) = s
                    Next
                End If
                _licenseServers = Value
            End Set
        End Property

#End Region

#Region "Set license properties"

        <Category("Licensing")> _
        <Description("Timeout to use when contacting licensing servers")> _
        <DefaultValue(10000)> Public Property ServerTimeout() As Integer
            Get
                Return _serverTimeout
            End Get
            Set(ByVal Value As Integer)
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
                _serverTimeout = Value
            End Set
        End Property


#Region "Application application password and public key"
        ''' <summary>The name of your software product</summary>
        ''' <value>
        ''' <para>Identifies your software product. This is case sensitive and must match a product entry on the licensing web site.
        ''' This property can be set using a resource file or manually during run-time. If you are using a resource
        ''' to specify the application's licensing information then you should not set this property</para>
        ''' </value>
        ''' <returns></returns>
        ''' <remarks>Identifies your software product. This is case sensitive and must match a product entry on the licensing web site</remarks>
        ''' <seealso cref="PublicKey">PublicKey property</seealso>
        ''' <seealso cref="ApplicationPassword">ApplicationPassword property</seealso>
        <Category("Licensing")> _
        <Description("Identifies the application or component being licensed")> _
        Public Property ApplicationName() As String
            Get
                Return _applicationName
            End Get
            Set(ByVal Value As String)
                Dim s As Boolean

                If _resourceLocked Then Exit Property
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

                If Value = "" Then Exit Property
                s = _nameRegex.IsMatch(Value)
                If Not s OrElse Value.Length > 50 Then Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(22080)), StringTable.GetString(22135))

                _applicationName = Value

                _licenseFilePath = Nothing
            End Set
        End Property

        ''' <summary>The default match algorithm to use when creating or validating an installation</summary>
        ''' <returns>MatchAlgorithm enumeration</returns>
        ''' <remarks>The initial default value is defined by the setting in the </remarks>
        <Description("Identifies the built-in system matching algorithm to use")> _
        <Category("Licensing")> _
        Public Property DefaultMatchAlgorithm() As Integer
            Get
                Return _defaultMatchAlgorithm
            End Get
            Set(ByVal Value As Integer)
                If _resourceLocked Then Exit Property

                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

                If Value < 0 OrElse Value > 2 Then Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(22119)), StringTable.GetString(21910))

                _defaultMatchAlgorithm = CType(Value, BuiltInMatchAlgorithms)
            End Set
        End Property

        <Category("Licensing")> _
        <Description("Specifies the operation mode during verification")> _
        Public Property VerificationMode() As VerificationModes
            Get
                Return _verificationMode
            End Get
            Set(ByVal value As VerificationModes)
                _verificationMode = value
            End Set
        End Property

        ''' <summary>Identifies the resource containing the licensing information to be used for this application</summary>
        ''' <value>Name of the resource used to store licensing information</value>
        ''' <returns></returns>
        ''' <remarks>If you have created assemblies based on the </remarks>
        <Description("Identifies the name of the resource file containing licensing information")> <Category("Licensing")> Property ResourceName() As String
            Get
                Return _resourceName
            End Get
            <SecuritySafeCritical()> Set(ByVal Value As String)
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
                _resourceName = Value
                If DesignMode Then Exit Property
                Try
                    LoadResources(System.Reflection.Assembly.GetCallingAssembly, _resourceName)
                Catch eEntry As Exception
                    Try
                        LoadResources(System.Reflection.Assembly.Load(StringTable.GetString(21896)), _resourceName)

                    Catch ex As Exception
                        Throw eEntry
                    End Try
                End Try
                _resourceLocked = True
            End Set
        End Property

        ''' <summary>Specifies a public key securing this component from tampering by third parties</summary>
        ''' <value>
        ''' The public key is generated on the licensing web site. Do not set this property manually. 
        ''' This property is automatically set either during run-time using the resource settings or class constructor
        ''' </value>
        ''' <returns>A 280 character long public key</returns>
        ''' <remarks></remarks>
        ''' <seealso cref="ApplicationName">ApplicationName property</seealso>
        ''' <seealso cref="ApplicationPassword">ApplicationPassword property</seealso>
        <Description("Specifies the public key for the licenesed application")> _
        <Category("Licensing")> _
        Public Property PublicKey() As String
            Get
                Return _publicKey
            End Get
            Set(ByVal Value As String)
                If _resourceLocked Then Exit Property

                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
                _publicKey = Value
            End Set
        End Property

        ''' <summary>The application password for the application to be licensed</summary>
        ''' <value>
        ''' This value must be supplied when you verify or install a license. It also defines both the 
        ''' password on the licensing web site and the second part of the public key. This function is rarely called directly
        ''' </value>
        ''' <remarks>You should not set this property manually. Use the resource options instead</remarks>
        ''' <seealso cref="PublicKey">PublicKey property</seealso>
        ''' <seealso cref="ApplicationName">ApplicationName property</seealso>
        Public WriteOnly Property ApplicationPassword() As String
            Set(ByVal Value As String)

                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
                If Value = "" OrElse Not _nameRegex.IsMatch(Value) OrElse Value.Length > 12 Then Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(21948)), StringTable.GetString(21971))
                If _resourceLocked Then Exit Property
                _applicationPassword = Value
            End Set
        End Property

#End Region

#Region "Demo and subscription properties"
        ''' <summary>The number of days a demo installation is valid</summary>
        ''' <value>If set to zero, demo requests are silently ignored</value>
        ''' <returns></returns>
        ''' <remarks>Specify a positive, non-zero value if your software package allows evaluation </remarks>
        <Category("Licensing")> _
        <Description("The number of days a demo installation is valid. Zero for no demo support")> _
        <DefaultValue(0)> Public Property DemoExpiration() As Int32
            Get
                Return _demoExpiration
            End Get
            Set(ByVal Value As Int32)
                If _resourceLocked Then Exit Property

                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

                If Value < 0 Or Value > 365 Then Throw New ArgumentOutOfRangeException(StringTable.GetString(21980))
                _demoExpiration = Value
            End Set
        End Property

        ''' <summary>The number of days an installation is valid. Zero for life-time, -1 for no subscription support</summary>
        ''' <value>
        ''' If set to zero, the installation does not expire. This is the default value. If set to -1 then subscription
        ''' support is not enabled.
        ''' If you enable subscription support, you MUST define the 'valid days' of a subscription set on the licensing web site
        ''' in your development code. This is a security measure.
        ''' </value>
        ''' <returns>Subscriptions expiration value. Positive for number of days, zero for lifetime</returns>
        ''' <remarks></remarks>
        ''' <exception cref="System.ArgumentOutOfRangeException">Raised by setter if a negative value below -1 is supplied</exception>
        <Description("The number of days an installation is valid. -1 for no subscription support")> _
        <Category("Licensing")> _
        <DefaultValue(0)> Public Property SubscriptionExpiration() As Int32
            Get
                If _subscriptionEnd <> #12:00:00 AM# Then
                    Dim ts As TimeSpan = _subscriptionEnd.Subtract(Now)
                    Dim days As Int32 = CInt(ts.TotalDays)
                    If days < 0 Then Return 0

                    Return days
                End If
                Return -1
            End Get
            Set(ByVal Value As Int32)
                If _resourceLocked Then Exit Property
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
                If Value < -1 Then Throw New ArgumentOutOfRangeException(StringTable.GetString(21959))
                If Value <= 0 Then
                    _subscriptionEnd = #12:00:00 AM#
                Else
                    _subscriptionEnd = Now.AddDays(Value)
                End If
            End Set
        End Property

#End Region

        ''' <summary>Proxy information</summary>
        ''' <value>Information used if neecessary to cross firewall</value>
        ''' <returns>A WebProxy object</returns>
        ''' <remarks>Setting individual parameters of the proxy settings may be delayed until after WebProxy is set</remarks>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
          <Browsable(False)> Public Property Proxy() As WebProxy
            Get
                Return _proxy
            End Get
            Set(ByVal value As WebProxy)
                _proxy = value
            End Set
        End Property


        ''' <summary>Repesents the credentials that used to connect with proxy server</summary>
        ''' <value>Name of valid user account in proxy server</value>
        ''' <returns>A NetworkCredential object</returns>
        ''' <remarks>It is recommended that the callers use the constructor to initialize the object with corresponding credentials</remarks>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
          <Browsable(False)> Public Property Credentials() As NetworkCredential
            Get
                Return _credentials
            End Get
            Set(ByVal value As NetworkCredential)
                _credentials = value
            End Set
        End Property

#End Region

#Region "Locally set license properties"
        ''' <summary>Identifies an exact internal location to be used for positioning the certificates within the program's protected assembly resources</summary>
        ''' <value>Specifies an exact resource resource name used as the internal location for certificates.</value>
        ''' <returns></returns>
        ''' <remarks>This property is used internally and will not look at the value set for </remarks>
        ''' <seealso cref="LicenseFilePath">LicenseFilePath property</seealso>
        ''' <seealso cref="CertificateName">CertificateName property</seealso>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
          <Browsable(False)> WriteOnly Property InternalLicenseFilePath() As String
            Set(ByVal Value As String)
                _internalLicenseFilePath = Value
            End Set
        End Property

        ''' <summary>Identifies the location of the license certificate on disk or isolated storage</summary>
        ''' <returns></returns>
        ''' <remarks>The LicenseFilePath and LicenseFileName properties allow you to customize the location in which this class stores certificates.
        ''' With SystemIsolatedStorage is set, the LicensePath property may be a used to specify a directory within the common isolated
        ''' store of the system. With SystemIsolatedStorage is set, the value indicates a fully qualified disk path. If LicenseFilePath
        ''' is not defined and ClientLicense has properly been initialized with information about your application, a value will be
        ''' set on the first call to LicenseFile. Otherwise,  the call will fail with a LicenseException. If a 
        ''' fully qualified disk path is defined in SystemIsolatedStorage mode, then this property may be used to relocate the certificates.
        ''' If relocated, the first time VerifyLicense is called it will delete all the certificates from the old location and recreate 
        ''' the certificates in the new location.
        ''' If a user is not an administrator, SystemIsolatedStorage mode is disabled and this property will read
        ''' from, and write certificates to, the user's application data directory.
        ''' </remarks>
        ''' <seealso cref="CertificateName">CertificateName property</seealso>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property LicenseFilePath() As String
            Get
                If _licenseFilePath Is Nothing Then
                    If _applicationName = "" Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
                    _licenseFilePath = LicenseHelpers.ResolveLicenseFile(_applicationName, False)
                End If
                Return _licenseFilePath
            End Get
            Set(ByVal Value As String)
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

                If Value = "" OrElse Value.IndexOfAny(System.IO.Path.GetInvalidPathChars) >= 0 Then Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(22005)), StringTable.GetString(21988))
                _licenseFilePath = Value
            End Set
        End Property

#End Region

#Region "Advanced activation options"
        <Category("Licensing")>
        <DefaultValue(False)>
        <Description("When true, if additional SystemIdentifiers are specified, the default identifiers will be removed from the system identifier list")>
        Public Property ExcludeDefaultSystemIdentifiers() As Boolean
            Get
                Return _excludeDefaultIdentifiers
            End Get
            Set(ByVal Value As Boolean)
                _excludeDefaultIdentifiers = Value
            End Set
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property AdditionalSystemIdentifiers() As ISystemIdentifier()
            Get
                Return _additionalSystemIdentifiers
            End Get
            Set(ByVal Value As ISystemIdentifier())
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
                For Each a As ISystemIdentifier In Value
                    LicenseHelpers.ValidateNames(a.Name, a.Values)
                Next
                _additionalSystemIdentifiers = Value
            End Set
        End Property

        ''' <summary>Optional user-defined data to be added to a lisense certificate.</summary>
        ''' <value>A string dictionary object containing the applications data as name/value pairs</value>
        ''' <returns></returns>
        ''' <remarks>
        ''' This dictionary can be used to contain runtime information specific to your particular application.
        ''' 64 character limit for key strings, 255 character limit for value strings. No empty/null values allowed.
        ''' key strings should be unique and contain only letters (case insensitive), digits and underscore.
        ''' </remarks>
        <Browsable(False)> Public Property CustomData() As Specialized.StringDictionary
            Get
                Return _customData
            End Get
            Set(ByVal Value As Specialized.StringDictionary)
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
                If Value Is Nothing Then
                    _customData = Value
                    Exit Property
                Else
                    For Each s As String In Value.Keys
                        Dim key As String = s
                        Select Case key.Length
                            Case Is > 64
                                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                            Case Else
                                If Not _nameRegex.IsMatch(key) Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                                If Value(key).Length > 255 Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                                If Value(key).Length = 0 Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)

                        End Select

                    Next
                End If
                _customData = Value
            End Set
        End Property



#Region "Advanced install/verification options"
        <Category("Licensing")>
        <DefaultValue(False)>
        <Description("Specifies whether demos require an internet connection for date time validation.")>
        Public Property DemoRequireInternet() As Boolean
            Get
                Return _demoRequireInternet
            End Get
            Set(ByVal Value As Boolean)
                _demoRequireInternet = Value
            End Set
        End Property

        <Category("Licensing")> _
        <Description("Specify use of timer servers")> _
        Public Property TimerServerSettings() As TimeServerOptions
            Get
                Return _timeServerSettings
            End Get
            Set(ByVal Value As TimeServerOptions)
                _timeServerSettings = Value
            End Set
        End Property

        ' alternative way to store custom information inside the XML file
        <Browsable(False)> Public Property ExtraInstallData() As IDictionary
            Get
                Return _extraInstallData
            End Get
            Set(ByVal Value As IDictionary)
                If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

                If Value Is Nothing OrElse Value.Count = 0 Then _extraInstallData = Nothing : Return
                _extraInstallData = Value
            End Set
        End Property

#End Region


        <Browsable(False)> ReadOnly Property DemoVersion() As Boolean
            Get
                Return _demoVersion
            End Get
        End Property
        <Browsable(False)> ReadOnly Property Licensed() As Boolean
            Get
                Return _licensed
            End Get
        End Property
#End Region

#Region "Temporary License Properties"


        ''' <summary>Returns wheter the license is currently a temporary license</summary>
        ''' <value>Unknown. Setting this value has no effect</value>
        ''' <returns>True if the temporary license has been granted, false if this is an update or not a deferred license at all</returns>
        ''' <remarks>
        ''' Deferred licenses are never requested by the framework during an update. This property will always be false
        ''' during an update. 
        ''' </remarks>
        <Browsable(False)> _
        ReadOnly Property DeferredLicense() As Boolean
            Get
                Return _deferredLicense
            End Get
        End Property

        ''' <summary>The InstallError property contains the last error condition raised in response to an Inst</summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        ReadOnly Property InstallError() As InstallErrorResults
            Get
                Return _installError
            End Get
        End Property

        ''' <summary>The PluginError property contains the last error condition raised in response to a Plugin call</summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        ReadOnly Property InstallPluginResult() As Int32
            Get
                Return _pluginResult
            End Get
        End Property

        ''' <summary>The InstallThread property contains the installation thread used for an asynchronous InstallLicense call</summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        ReadOnly Property InstallThread() As Thread
            Get
                Return _installThread
            End Get
        End Property

        ''' <summary>For demo installations, DemoDaysRemaining says how many days remain.</summary>
        ''' <remarks>Value is only meaningful if DemoVersion is set and is undefined otherwise</remarks>
        <Browsable(False)> _
        ReadOnly Property DemoDaysRemaining() As Int32
            Get
                Return _demoDaysRemaining
            End Get
        End Property

        ''' <summary>Subscription days remaining</summary>
        ''' <remarks>UInt32.MaxValue is always returned for 
        ''' lifetime licenses</remarks>
        <Browsable(False)> _
        ReadOnly Property SubscriptionDaysRemaining() As Int32
            Get
                Return _subscriptionDaysRemaining
            End Get
        End Property

        ''' <summary>Installation code used for the currently verified or installed license.</summary>
        ''' <value>Current value is always undefined</value>
        ''' <returns>Installation code for verified or installed license and an empty string if no license is available</returns>
        ''' <remarks></remarks>
        <Browsable(False)> _
        ReadOnly Property InstallationSerial() As String
            Get
                Return _installationSerial
            End Get
        End Property

        ''' <summary>InstallationDate returns the date on which the currently verified or installed certificate was installed.</summary>
        ''' <value>Not defined</value>
        ''' <returns>Returns MinValue if no certificate is defined</returns>
        ''' <remarks>This property becomes defined immediately after a successful InstallLicense call. It can be set by VerifyLicense
        ''' and is also returned by the GetEDLSC call. Unlike other date values in this library, InstallationDate has no time zone associated with it
        ''' and is returned as provided by the server. Use this value for effective dates associated with a subscription license
        ''' for an application.</remarks>
        <Browsable(False)> _
        ReadOnly Property InstallationDate() As DateTime
            Get
                Return _installationDate
            End Get
        End Property

        ''' <summary>Expiration date of the current installation</summary>
        ''' <remarks>Returns Nothing for lifetime licenses</remarks>
        <Browsable(False)> _
        ReadOnly Property ExpirationDate() As DateTime
            Get
                Return _expirationDate
            End Get
        End Property

        ''' <remarks>This property should be called whenever InstallLicense or VerifyLicense return KeyDisabled 
        ''' Call the Deactivate method on the ClientLicense object to disable deactivate an installation and reuse keys.
        ''' </remarks>
        <Browsable(False)> _
        ReadOnly Property KeyDisabled() As Boolean
            Get
                Return _keyDisabled
            End Get
        End Property

        ''' <summary>Returns current certificate.</summary>
        ''' <value>During an InstallLicense call the value should be consifered unreliable. Note that this property is settable internally but not externally</value>
        ''' <returns>Certificate or null when no certificate is defined</returns>
        ''' <remarks>A certificate is always defined following a call to VerifyLicense. It remains stored in XML form. 
        ''' During a deferred license call, a read to this property may return the current license from disk rather than the certificate
        ''' required for verifying or updating a license.
        ''' </remarks>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
          <Browsable(False)> Property Certificate() As XmlDocument
            Get
                If _certificate Is Nothing Then Return Nothing
                Return DirectCast(_certificate.Clone, XmlDocument)
            End Get
            Friend Set(ByVal Value As XmlDocument)
                _certificate = Value
            End Set
        End Property

        ''' <summary>Server data defines whether the installation used in the current license 
        ''' matched an expired or demo version of the server</summary>
        ''' <remarks>Server data is only defined for internal update checks during a client activation call </remarks>
        <Browsable(False)> _
        ReadOnly Property ServerData() As String
            Get
                If _certificate Is Nothing Then Return Nothing
                Return LicenseValidator.GetElementText(_certificate, StringTable.GetString(21780))
            End Get
        End Property

        ''' <summary>Returns server meta data retrieved from the license servers</summary>
        ''' <value>Value cannot be set.</value>
        ''' <returns>Returns server meta data embedded in the cert file as a dictionary object.</returns>
        ''' <remarks>If either the server metadata is missing from the license certificate or
        ''' contains invalid data, this function will return the nothing</remarks>
        <Browsable(False)> _
        ReadOnly Property ServerMetaData() As IDictionary
            Get
                If _certificate Is Nothing Then Return Nothing

                Dim encoded As String = LicenseValidator.GetElementText(_certificate, StringTable.GetString(21761))
                If encoded = "" Then Return Nothing

                Try
                    Dim bytes() As Byte = Convert.FromBase64String(encoded)
                    Return DictionarySerializer.BDeserialize(bytes)
                Catch ex As Exception
                    Trace(StringTable.GetString(21810), ex, TraceLevel.Error)
                    Return Nothing
                End Try

            End Get
        End Property

        ''' <summary>This string contains optional information to be displayed in the UI for debuggingcautious users.</summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        ReadOnly Property ExternalCertificateValidationInfo() As String
            Get
                If _certificate Is Nothing Then Return Nothing
                Return _validationInfo
            End Get
        End Property

        ''' <summary>Date on which the current certificate was received from the license server</summary>
        ''' <remarks>Date stored as universal time.</remarks>
        <Browsable(False)> _
        ReadOnly Property CertificateUpdateDate() As DateTime
            Get
                Return _certificateUpdateDate
            End Get
        End Property

        ''' <summary>Current certificate version.</summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        ReadOnly Property CertificateVersion() As Int32
            Get
                Return _certificateVersion
            End Get
        End Property
#End Region


#Region "VerifyLicense"
        ''' <summary>Called to check on a License</summary>
        ''' <param name="DeferredCheckInBackground">Should an in-progress license request be keep going if necessary</param>
        ''' <returns>ValidationResult enumeration with a verification status</returns>
        ''' <remarks></remarks>
        ''' <exception cref="MachineLicenseException">May be generated if there is an internal information error or if ClientLicense
        ''' cannot secure enough information to uniquely identify the current machine. It can also be called in SystemIsolatedStorage
        ''' secondary storage
        ''' mode if PermissionMachineIsolatedStorage is not available to register and certificate in the system isolated store.</exception>
        Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean) As ValidationStatus
            Return VerifyLicense(DeferredCheckInBackground, CType(Nothing, XmlDocument))
        End Function

        ''' <summary>Called to check on a License</summary>
        ''' <param name="DeferredCheckInBackground">Should an in-progress license request be ignore if necessary</param>
        ''' <param name="isolatedStorageName">In IsolatedStorage mode, also defines the name of the machine, or this property contains the name of the isolated storage file to be used. (Disk path must be fully qualified)</param>
        ''' <param name="StorageMode">Defines whether a certificate is stored on disk, in isolated storage, or at the default location.</param>
        ''' <returns>ValidationResult enumeration with a verification status</returns>
        ''' <remarks>VerifyLicense must be called periodically to check on the current status of a license so that expired licenses due to not exist. DLS 
        ''' will automatically update a license if necessary and, if the website is not available, silently grant a temporary benefit
        ''' period granting three days of continue operation.
        ''' </remarks>
        ''' <exception cref="MachineLicenseException">May be generated if there is an internal information error or if ClientLicense
        ''' cannot secure enough information to uniquely identify the current machine. It can also be called in SystemIsolatedStorage
        ''' secondary storage
        ''' mode if PermissionMachineIsolatedStorage is not available to register and certificate in the system isolated store.</exception>
        <SecuritySafeCritical()> _
        Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean, _
                                      ByVal IsolatedStorageName As String, _
                                      ByVal StorageMode As SaveLicenseModes) As ValidationStatus
            Try
                Return VerifyLicense(DeferredCheckInBackground, ReadIsolatedCertificate(IsolatedStorageName, StorageMode))
            Catch
                _certificate = Nothing
                Return ValidationStatus.InvalidCertificate
            End Try
        End Function
        ''' <summary>Pulls the certificate from an isolated storage file</summary>
        ''' <param name="isolatedName">Name of the isolated storage file containing the certificate (full disk path must be provided)</param>
        ''' <param name="storagemode">Determines whether the certificate is stored in the machine store or the personal store</param>
        ''' <returns>Certificate document</returns>
        ''' <remarks></remarks>
        <SecuritySafeCritical()> _
        Private Function ReadIsolatedCertificate(ByVal isolatedName As String, ByVal storagemode As SaveLicenseModes) As XmlDocument
            Try

                Dim ilp As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                ilp.Assert()
            Catch
                Trace(StringTable.GetString(21801), TraceLevel.Verbose)
            End Try

            Dim xd As New XmlDocument
            Dim isf As IsolatedStorageFile = GetIsolatedStore(storagemode)

            If isolatedName = "" Then
                isolatedName = LicenseHelpers.WrapLicenseName(_applicationName)
            End If
            Dim iss As New IsolatedStorageFileStream(isolatedName, FileMode.Open, isf)
            xd.Load(iss)

            iss.Close()
            isf.Close()
            iss.Dispose()
            isf.Dispose()

            Return xd
        End Function

        ''' <summary>Used in a no-internet situation during temporary licensing.</summary>
        ''' <param name="DeferredCheckInBackground">Check into the website?</param>
        ''' <param name="SourceDocument">We just read the license from an IsolatedStorage Document</param>
        ''' <returns>Returns the ValidationStatus, the same as VerifyLicense</returns>
        ''' <remarks></remarks>
        Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean,
                                      ByVal SourceDocument As XmlDocument) As ValidationStatus
            ResetState()

            If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            If _applicationName = "" OrElse _applicationPassword = "" OrElse _publicKey = "" Then Trace(StringTable.GetString(21656), TraceLevel.Error) : Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
            If Not SourceDocument Is Nothing Then
                _certificate = DirectCast(SourceDocument.Clone, XmlDocument)
            Else
                LoadLicenseFile()
            End If
            If _certificate Is Nothing Then
                Trace(StringTable.GetString(21724) & LicenseFilePath & StringTable.GetString(21710), TraceLevel.Error)
                Return ValidationStatus.InvalidCertificate
            End If

            Dim validator As New LicenseValidator(Nothing, _applicationName, _applicationPassword, _defaultMatchAlgorithm, _subscriptionEnd)
            validator.AddSystemIdentifiers(_additionalSystemIdentifiers, _excludeDefaultIdentifiers)
            validator.CustomData = _customData
            validator.VerifyLicenseDocument(_certificate, _publicKey, _verificationMode, _demoRequireInternet, _timeServerSettings)

            ' Add to the trace log
            DLSTraceListener.AppendToTraceLogs(m_Trace, validator.DiagnosticLog)
            ' The name of the current licensing status
            Trace(StringTable.GetString(21741) & System.Enum.GetName(GetType(ValidationStatus), validator.Status), TraceLevel.Info)

            _customData = validator.CustomData
            _validationInfo = validator.SerializeValidators ' this contains information that is useful for debugging

            _installationDate = validator.InstallationDate
            _expirationDate = validator.ExpirationDate
            _subscriptionDaysRemaining = validator.SubscriptionDaysRemaining
            _keyDisabled = validator.IsSignatureFlagged

            _certificateUpdateDate = validator.CertificateUpdateDate
            _certificateVersion = validator.CertificateVersion

            If validator.Status <> ValidationStatus.Success Then Return validator.Status


            ' any install that gets this far must be a good install

            If validator.IsDemo Then
                If validator.IsDemoExpired Then Return ValidationStatus.DemoExpired
                If validator.InstallationDate > Now.AddDays(1) Then Return ValidationStatus.DemoExpired
            End If

            _installationSerial = validator.ProductKeyCode

            If validator.IsDemo Then
                _demoVersion = True
                _demoDaysRemaining = validator.DemoDaysRemaining
            Else
                ' Good run so show we are licensed
                If validator.IsSignatureFlagged Then
                    _licensed = False
                    _keyDisabled = True
                Else
                    _licensed = True
                    _keyDisabled = False
                End If
                If _subscriptionDaysRemaining = 0 Then
                    _licensed = False
                End If
            End If
            _runtimeKey = validator.RuntimeKey

            If validator.IsVerified Then
                Trace(StringTable.GetString(21561), TraceLevel.Info)
                If _subscriptionDaysRemaining = 0 Then Return ValidationStatus.SubscriptionExpired
                If _keyDisabled Then Return ValidationStatus.InstallKeyDisabled
                Return ValidationStatus.Success
            End If


            If validator.IsDemo Then
                _demoVersion = True
            Else
                _licensed = True
            End If

            If (_verificationMode And VerificationModes.LocalOnly) <> 0 Then
                _deferredLicense = True
                If _subscriptionDaysRemaining = 0 Then Return ValidationStatus.SubscriptionExpired
                Return ValidationStatus.TempSuccess
            End If

            validator.WriteSystemIdentifiers(_additionalSystemIdentifiers, _certificate, False)

            If DeferredCheckInBackground Then
                _deferredLicense = True
                StartAsyncRequest()
                _installError = InstallErrorResults.AsyncRequestStarted
                Trace(StringTable.GetString(21593), TraceLevel.Verbose)
                If _subscriptionDaysRemaining = 0 Then Return ValidationStatus.SubscriptionExpired
                Return ValidationStatus.TempSuccess
            End If

            _installError = ContactLicenseServers()

            ' interpret the result
            Trace(StringTable.GetString(21628) & System.Enum.GetName(GetType(InstallErrorResults), _installError), TraceLevel.Info)
            Select Case _installError
                Case InstallErrorResults.NoError, InstallErrorResults.CodeReuseWarning, InstallErrorResults.InstallKeyDisabled
                    _deferredLicense = False
                    If _subscriptionDaysRemaining = 0 Then Return ValidationStatus.SubscriptionExpired
                    If _keyDisabled Then Return ValidationStatus.InstallKeyDisabled Else Return ValidationStatus.Success
                Case Else
                    _deferredLicense = True
            End Select

            If _subscriptionDaysRemaining = 0 Then Return ValidationStatus.SubscriptionExpired
            Return ValidationStatus.TempSuccess
        End Function

        Private Sub ResetState()
            _demoVersion = False
            _licensed = False
            _deferredLicense = False
            _installError = InstallErrorResults.NoOperationCalled
            _keyDisabled = False
            _isUpdate = False
            _subscriptionDaysRemaining = -1
            _installationSerial = ""
            _installationDate = Nothing
            _certificateUpdateDate = Nothing
            _certificateVersion = 0
        End Sub
#End Region

#Region "Install"
        ''' <summary>Called to check make a sure we have a local license as a server is needed</summary>
        ''' <param name="InstallAsync">True requests async update (i.e. in another thread</param>
        ''' <returns>A string containing the name of the error condition or the value empty to indicate success</returns>
        ''' <remarks>Returns a string rather than an enumerated type since there is a set of defined failure types
        ''' (i.e. enumerated types) and users can set their own errors (i.e. values not defined in an enumerated type).
        ''' </remarks>
        Public Function UpdateLicense(ByVal InstallAsync As Boolean) As InstallErrorResults
            Return UpdateLicenseCore(InstallAsync, Nothing)
        End Function

        ''' <summary>Called to check make a sure we have a local license</summary>
        ''' <param name="InstallAsync">True requests async update (i.e. in another thread</param>
        ''' <returns>A string containing the name of the error condition or the value empty to indicate success</returns>
        ''' <remarks>Returns a string rather than an enumerated type since there is a set of defined failure types
        ''' (i.e. enumerated types) and users can set their own errors (i.e. values not defined in an enumerated type).
        ''' </remarks>
        Public Function UpdateLicense(ByVal InstallAsync As Boolean, _
                                      ByVal IsolatedStorageName As String, _
                                      ByVal StorageMode As SaveLicenseModes) As InstallErrorResults
            Try
                Return UpdateLicenseCore(InstallAsync, ReadIsolatedCertificate(IsolatedStorageName, StorageMode))
            Catch
                Return InstallErrorResults.InvalidCertificate
            End Try
        End Function

        ''' <summary>Called to update existing licenses</summary>
        ''' <param name="InstallAsync">True requests async update (i.e. in another thread</param>
        ''' <returns>A string containing the name of the error condition or the value empty to indicate success</returns>
        ''' <remarks>Returns a string rather than an enumerated type since there is a set of defined failure types
        ''' (i.e. enumerated types) and users can set their own errors (i.e. values not defined in an enumerated type).
        ''' </remarks>
        Public Function UpdateLicense(ByVal InstallAsync As Boolean, _
                                      ByVal SourceDocument As XmlDocument) As InstallErrorResults
            Return UpdateLicenseCore(InstallAsync, SourceDocument)
        End Function

        Private Function UpdateLicenseCore(ByVal installAsync As Boolean, _
                            ByVal sourceDocument As XmlDocument) As InstallErrorResults

            VerifyWhenDebugging()
            ResetState()
            Dim er As ValidationStatus
            Dim savedMode As VerificationModes

            savedMode = VerificationMode
            VerificationMode = VerificationModes.LocalOnly
            er = VerifyLicense(False, sourceDocument)
            If er = ValidationStatus.TempSuccess Then
                VerificationMode = VerificationModes.Normal
                er = VerifyLicense(installAsync, sourceDocument)

                If er = ValidationStatus.Success Then
                    Return _installError
                End If
                Return InstallErrorResults.AsyncRequestStarted
            End If
            VerificationMode = savedMode


            If Not _offlineMode Then
                If _licenseServers Is Nothing OrElse _licenseServers.Length = 0 Then Return InstallErrorResults.NoLicenseServers
            End If
            _demoInstall = False

            If installAsync Then
                _isUpdate = True
                _deferredLicense = True
                StartAsyncRequest()
                _installError = InstallErrorResults.AsyncRequestStarted
                Return _installError
            Else
                _isUpdate = True
            End If

            _installError = ContactLicenseServers()
            Return _installError
        End Function

        ''' <summary>Installs a license given an installation code</summary>
        ''' <param name="InstallationCode">An installation code</param>
        ''' <param name="InstallMode">Specifies whether install is for a demo, uses async support, or standard sync mode</param>
        ''' <returns>A string containing the name of the error condition or the value empty to indicate success</returns>
        ''' <remarks>Returns a string rather than an enumerated type since there is a set of defined failure types
        ''' (i.e. enumerated types) and users can set their own errors (i.e. values not defined in an enumerated type).
        ''' </remarks>
        ''' <exception cref="MachineLicenseException"> May be raised if there is an internal information error
        ''' or if the license server is not properly set (i.e name does not end in Activation.asmx or it cannot be contacted)
        ''' or if InstallDemo is called with DemoVersion set to false.</exception>
        Public Function InstallLicense(ByVal InstallationCode As String, ByVal InstallMode As InstallationModes) As InstallErrorResults
            Dim result As InstallErrorResults

            ResetState()
            VerifyWhenDebugging()
            If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            If _applicationName = "" OrElse _applicationPassword = "" OrElse _publicKey = "" Then Trace(StringTable.GetString(21381), TraceLevel.Error) : Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
            If Not _offlineMode AndAlso (InstallMode = InstallationModes.SyncActivationRequired) Then
                If _licenseServers Is Nothing OrElse _licenseServers.Length = 0 Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If


            Dim code As New MachineLicense(InstallationCode, _applicationPassword)
            If Not code.IsValid Then Return InstallErrorResults.InvalidCode

            Dim validator As New LicenseValidator(code, _applicationName, _applicationPassword, _defaultMatchAlgorithm, _subscriptionEnd)
            validator.AddSystemIdentifiers(_additionalSystemIdentifiers, _excludeDefaultIdentifiers)
            validator.CustomData = _customData

            _certificate = validator.BuildLicenseXml
            _demoInstall = False

            Select Case InstallMode
                Case InstallationModes.AsyncAllowDeferred
                    SaveCertificate(_certificate, False)
                    If _installError = InstallErrorResults.CertSaveError Then Return _installError
                    _saveOnFirstLicense = True
                    _deferredLicense = True
                    StartAsyncRequest()
                    Return InstallErrorResults.AsyncRequestStarted

                Case InstallationModes.SyncActivationRequired
                    _installError = ContactLicenseServers()
                    Return _installError
                Case InstallationModes.SyncAllowDeferred
                    SaveCertificate(_certificate, False)
                    If _installError = InstallErrorResults.CertSaveError Then Return _installError
                    _deferredLicense = True
                    _saveOnFirstLicense = True
                    _installError = ContactLicenseServers()
                    Return _installError
            End Select

            Return result
        End Function

        ''' <summary>Installs a local demo lic</summary>
        ''' <param name="InstallMode"></param>
        ''' <returns>A string containing the name of the error condition or the value empty to indicate success</returns>
        ''' <remarks></remarks>
        Public Function InstallDemo(ByVal InstallMode As InstallationModes) As InstallErrorResults
            Dim result As InstallErrorResults
            ResetState()
            VerifyWhenDebugging()
            If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            If Not _offlineMode AndAlso (InstallMode = InstallationModes.SyncActivationRequired) Then
                If _licenseServers Is Nothing OrElse _licenseServers.Length = 0 Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If

            If _applicationName = "" OrElse _applicationPassword = "" OrElse _publicKey = "" Then

                Trace(StringTable.GetString(21465), TraceLevel.Error)

                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
            End If
            If _demoExpiration <= 0 Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidDemoRequest)

            Dim validator As New LicenseValidator(Nothing, _applicationName, _applicationPassword, _defaultMatchAlgorithm, _subscriptionEnd)
            validator.AddSystemIdentifiers(_additionalSystemIdentifiers, _excludeDefaultIdentifiers)
            validator.CustomData = _customData
            validator.DemoExpiration = _demoExpiration
            _certificate = validator.BuildLicenseXml
            If InstallMode <> InstallationModes.SyncActivationRequired Then SaveCertificate(_certificate, False)
            _demoInstall = True

            Select Case InstallMode
                Case InstallationModes.AsyncAllowDeferred
                    SaveCertificate(_certificate, False)
                    If _installError = InstallErrorResults.CertSaveError Then Return _installError
                    _saveOnFirstLicense = True
                    _deferredLicense = True
                    StartAsyncRequest()
                    Return InstallErrorResults.AsyncRequestStarted

            End Select

            Select Case InstallMode
                Case InstallationModes.SyncActivationRequired
                    _installError = ContactLicenseServers()
                    Return _installError
                Case InstallationModes.SyncAllowDeferred
                    SaveCertificate(_certificate, False)
                    If _installError = InstallErrorResults.CertSaveError Then Return _installError
                    _saveOnFirstLicense = True
                    _deferredLicense = True
                    _installError = ContactLicenseServers()

                    Return _installError
            End Select

            Return result
        End Function

        ''' <summary>Provides a copy of the current runtime key which can be used as a reference in the SaveLicense event. See the notes on SaveLicense
        ''' to understand its proper use.</summary>
        ''' <remarks></remarks>
        ReadOnly Property RuntimeKey() As String
            Get
                Return _runtimeKey
            End Get
        End Property

        ''' <summary>Enables you to verify a prior license</summary>
        ''' <param name="runtimekey">key to verify</param>
        ''' <returns>Whether the key is verified</returns>
        ''' <remarks></remarks>
        Public Function VerifyRuntimeKey(ByVal runtimekey As String) As Boolean
            If runtimekey = "" Then Return False
            Try
                Dim parts() As String = runtimekey.Split(","c)
                If parts.Length <> 3 Then Return False
                Dim kind As String = parts(0)
                Select Case kind
                    Case Is = StringTable.GetString(21485)
                        Return RsaLicenseCrypto.VerifyData(_publicKey, parts(2), New Guid(parts(1)))
                    Case StringTable.GetString(21267)
                        If parts(1) <> LicenseCrypto.GetAsciiString(LicenseCrypto.DecryptBytes(Convert.FromBase64String(parts(2)), LicenseCrypto.HashKeyBytes(_applicationPassword), Nothing)) Then Return False
                        Return True
                End Select
            Catch
                Return False
            End Try
            Return False
        End Function
        ''' <summary>Enables you to verify a prior installation code.</summary>
        ''' <param name="InstallCode">installation codeto verify</param>
        ''' <returns>Whether the code is verified</returns>
        ''' <remarks></remarks>
        Public Function VerifyInstallationCode(ByVal InstallCode As String) As Boolean
            Dim code As New MachineLicense(InstallCode, _applicationPassword)
            Return code.IsValid
        End Function

        ''' <summary>Event fired when a deferred install completes</summary>
        ''' <remarks></remarks>
        Public Event DeferredInstallComplete(ByVal Sender As Object, ByVal e As ClientLicenseEventArgs)

#End Region

#Region "Translations"

        Public Function GetResultDescription(
                                             ByVal ValidationResult As ValidationStatus) As String


            Dim name As String = System.Enum.GetName(GetType(ValidationStatus), ValidationResult)
            Return MachineLicenseException.GetLocalizedString(name)
        End Function

        ''' <summary>Given the result of an install call, returns a description.</summary>
        ''' <param name="InstallationResult">Commonly, one of the inputs supplied by a SyncComplete, AsyncComplete, or SystemChange event. Also, the return value of an InstallLicense call</param>
        ''' <returns>A string describing the result</returns>
        ''' <remarks>While the ValidataionStatus must be one of the names defined within the
        ''' ValidationStatus enumeration, InstallationResult can take any value other than the reserved value
        ''' PluginBlock. When it is a value not associated with this enumeration type it is the result of an
        ''' interaction with a third party plugin and the result of a call to the PluginCommand function by the
        ''' third-party plugin. In thise case, an additional description is filled in on the licensing web site regarding
        ''' the definition of the result.
        ''' </remarks>
        Public Function GetResultDescription(
                                             ByVal InstallationResult As InstallErrorResults) As String

            Dim name As String = System.Enum.GetName(GetType(InstallErrorResults), InstallationResult)
            If name = "" AndAlso InstallationResult >= 10000 Then
                Return MachineLicenseException.GetLocalizedString(InstallErrorResults.PluginBlock.ToString()) & StringTable.GetString(21265) & InstallationResult.ToString
            End If

            Return MachineLicenseException.GetLocalizedString(name)
        End Function
#End Region

#Region "Upgrade Check"
        ''' <summary>Retrieves the last date of an available update to the application</summary>
        ''' <remarks>Returns MinValue if no update is available or the launapplicationApplicationID value is not available</remarks>
        Public Function LastUpdateDate() As DateTime
            If _installationSerial = "" Then Return Nothing
            Dim au As New ActivationCaller
            au.AllowAutoRedirect = True
            For Each Str As String In _licenseServers
                Dim newdate As DateTime
                au.Url = Str

                If _proxy IsNot Nothing Then
                    au.Proxy = _proxy
                End If

                If _credentials IsNot Nothing Then
                    au.Credentials = _credentials
                End If

                newdate = Nothing
                Try
                    newdate = au.LatestUpdate(_installationSerial)
                Catch ex As Exception
                End Try
                If newdate > Nothing Then
                    Return newdate

                End If
            Next
            Return Nothing
        End Function
#End Region

#Region "Plugin Support"

        ''' <summary>Enable an installed plugin to call a method on it's corresponding License Extender module</summary>
        ''' <param name="objectname">Identifier of the Plugin to distinguish between multiple plugins supporting the plugin interface</param>
        ''' <param name="DirectGUID">When set, indicates that the calling application does not have a certificate and that the connection to the LicenseExtender will instead depend on this GUID</param>
        ''' <param name="params">Parameters to be passed on to the plugin</param>
        ''' <param name="SkipCertificate">Set to false if a certificate is required to be sent</param>
        ''' <returns>Commonly nothing if a completely silent transaction is expected (i.e. no UI allowed on the remote end) or an object of unknown type depending on the nature of the transaction</returns>
        ''' <remarks>The server side plugin of a license extender will support defined Plugin calls based on it's own unique abilities. This delegate allows the client license to pass a command and parameters to that remote Plugin and get a response.</remarks>
        ''' <exception cref="MachineLicenseException">Raised if an error occurs stemming from either an improper application setup, 
        ''' and inability to contact any license server, or an inconsistancy between the client and license extender lib being used.</exception>
        Public Function PluginCommand(ByVal objectname As String, ByVal DirectGUID As String, ByVal params As System.Collections.IDictionary, ByVal SkipCertificate As Boolean) As Object
            Dim requestKey As Byte() = Nothing
            Dim sessionKey As Byte() = Nothing
            Dim result As IDictionary = Nothing

            VerifyWhenDebugging()

            If _applicationName = "" OrElse _applicationPassword = "" OrElse _publicKey = "" Then Trace(StringTable.GetString(21271), TraceLevel.Error) : Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
            If objectname = "" Then Throw New ArgumentException(MachineLicenseException.GetLocalizedString(StringTable.GetString(21339)), StringTable.GetString(21322))
            If Not SkipCertificate AndAlso (_certificate Is Nothing OrElse Not (Licensed Or DemoVersion) OrElse KeyDisabled) Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginClientNoLicense)
            If Not _offlineMode AndAlso (_licenseServers Is Nothing OrElse _licenseServers.Length = 0) Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            If SkipCertificate AndAlso DirectGUID = "" Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginCertRequired)

            Dim request As String
            Try
                request = RsaLicenseCrypto.BuildLicenseDocument(_publicKey, If(SkipCertificate, Nothing, _certificate), DirectGUID, params, requestKey, sessionKey).ToString
            Catch ex As Exception
                Trace(StringTable.GetString(21367), ex, TraceLevel.Error)
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.ClientConfigurationError, ex, Nothing)
            End Try

            Dim caller As New ActivationCaller
            caller.Timeout = _serverTimeout
            caller.AllowAutoRedirect = True

            Dim response As Byte()
            Dim succeeded As Boolean = False
            Dim server As String
            For Each server In _licenseServers
                caller.Url = server
                If _proxy IsNot Nothing Then
                    caller.Proxy = _proxy
                End If

                If _credentials IsNot Nothing Then
                    caller.Credentials = _credentials
                End If

                Try
                    Trace(StringTable.GetString(21137) & caller.Url & StringTable.GetString(21134) & Now.ToString, TraceLevel.Verbose)

                    response = caller.ClientPluginCall(objectname, _applicationName, request)
                    If response IsNot Nothing Then
                        result = DictionarySerializer.BDeserialize(LicenseCrypto.DecryptBytes(response, sessionKey, Nothing))
                    End If
                    Trace(StringTable.GetString(21169) & caller.Url & StringTable.GetString(21134) & Now.ToString, TraceLevel.Verbose)
                    succeeded = True
                Catch ex As Exception
                    Trace(StringTable.GetString(21156) & caller.Url, ex, TraceLevel.Error)
                End Try
            Next

            If Not succeeded Then Trace(StringTable.GetString(21188), TraceLevel.Warning) : Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginNoServer)

            If result Is Nothing Then Return Nothing
            If result.Keys.Count = 1 AndAlso result.Contains(StringTable.GetString(21226)) Then
                Return result.Item(StringTable.GetString(21226))
            End If
            Return result
        End Function
#End Region

#Region "Enhanced Data"


        Public Function GetEDLSC() As XDocument
            Return GetEDLSC(_publicKey)
        End Function

        Public Function GetEDLSC(AlternateKey As String) As XDocument
            Dim requestKey As Byte() = Nothing
            Dim sessionKey As Byte() = Nothing

            VerifyWhenDebugging()

            If _applicationName = "" OrElse _applicationPassword = "" OrElse AlternateKey = "" Then Trace(StringTable.GetString(21008), TraceLevel.Error) : Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)

            Dim document As XDocument
            Try
                document = RsaLicenseCrypto.BuildLicenseDocument(AlternateKey, _certificate, Nothing, ExtraInstallData, requestKey, sessionKey)
            Catch ex As Exception
                Trace(StringTable.GetString(21073), ex, TraceLevel.Error)
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.ClientConfigurationError, ex, Nothing)
            End Try
            Return document

        End Function


        Public Function VerifyEDLSC(ByVal edlsc As XDocument) As ValidationStatus
            Dim keyBytes As Byte() = Nothing
            Dim certificateDocument As XmlDocument = Nothing
            Dim info As String = Nothing

            Dim extraData As IDictionary = Nothing
            Try
                RsaLicenseCrypto.ReadLicense(_publicKey, edlsc, keyBytes, certificateDocument, extraData, info)
            Catch ex As Exception
                Trace(StringTable.GetString(21107), ex, TraceLevel.Error)
                Return ValidationStatus.InvalidCertificate
            End Try

            ExtraInstallData = extraData

            Return VerifyLicense(False, certificateDocument)
        End Function
        Public Function VerifyEDLSC(ByVal edlsc As XDocument, ByVal SymmetricKey As Byte()) As ValidationStatus
            Dim certificateDocument As XmlDocument = Nothing
            Dim info As String = Nothing

            Dim extraData As IDictionary = Nothing
            Try
                RsaLicenseCrypto.ReadLicense(edlsc, SymmetricKey, certificateDocument, extraData, info)
            Catch ex As Exception
                Trace(StringTable.GetString(20870), ex, TraceLevel.Error)
                Return ValidationStatus.InvalidCertificate
            End Try

            ExtraInstallData = extraData

            Return VerifyLicense(False, certificateDocument)
        End Function

        Public Shared Function DecryptAndDecodeEDLSC(edlsc As XDocument, rsakey As System.Security.Cryptography.RSACryptoServiceProvider, ByRef cert As XmlDocument, ByRef params As IDictionary) As Boolean
            Dim keyBytes As Byte() = Nothing
            Try
                RsaLicenseCrypto.ReadLicense(rsakey, edlsc, keyBytes, cert, params, Nothing)
            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function


#End Region

#Region "LoadLicense"

        <SecuritySafeCritical()> Private Sub LoadResources(ByVal source As System.Reflection.Assembly, ByVal name As String)
            Dim resourceStream As IO.Stream = Nothing
            Dim reader As ResourceReader = Nothing

            Try
                Dim permission As New SecurityPermission(SecurityPermissionFlag.SerializationFormatter)
                permission.Assert()

            Catch ex As Exception
                Trace(StringTable.GetString(20953), TraceLevel.Info)
            End Try


            If _asyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            Try

                Dim RNames() As String
                RNames = source.GetManifestResourceNames
                If RNames Is Nothing Then
                    Trace(StringTable.GetString(20744), TraceLevel.Error)
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.FileResourceError, Nothing, name)
                End If

                Dim rn As String
                rn = (name & StringTable.GetString(20855)).ToLower
                ' See if a root is defined, and if so, compute the root
                Dim separator() As Char = {"."c}
                Dim defaultroot() As String = rn.Split(separator)
                Dim defaultlength As Int32 = defaultroot.Length

                For Each item As String In RNames
                    Dim thischeck() As String = item.ToLower.Split(separator)
                    Dim i As Int32 = thischeck.Length
                    If defaultlength = i Then
                        If rn = item.ToLower Then
                            name = item
                            Exit For
                        End If
                    ElseIf i > defaultlength Then
                        Dim newroot As String = String.Join(StringTable.GetString(20860), thischeck, i - defaultlength, defaultlength)
                        If rn = newroot Then
                            name = item
                            Exit For
                        End If
                    End If
                Next
                Trace(StringTable.GetString(20834) & name & StringTable.GetString(20626), TraceLevel.Verbose)


                resourceStream = source.GetManifestResourceStream(name)
                If resourceStream Is Nothing Then Trace(StringTable.GetString(20656) & name & StringTable.GetString(20626), TraceLevel.Error) : Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.FileResourceError, name)
                _defaultMatchAlgorithm = BuiltInMatchAlgorithms.originalloose
                reader = New ResourceReader(resourceStream)
                Me.ReadResourceSettings(reader)

            Catch ex2 As Exception
                Throw ex2
            Finally
                If Not reader Is Nothing Then
                    reader.Close()
                End If
                If Not resourceStream Is Nothing Then
                    resourceStream.Close()
                End If
            End Try

        End Sub

        Private Sub ReadResourceSettings(ByVal reader As IResourceReader)
            Dim key() As Byte = Nothing
            Try
                Dim diMyEnumerator As IDictionaryEnumerator
                diMyEnumerator = reader.GetEnumerator()
                While diMyEnumerator.MoveNext()
                    Trace(StringTable.GetString(20698) & diMyEnumerator.Key.ToString(), TraceLevel.Info)
                    Dim keystring As String = diMyEnumerator.Key.ToString
                    Select Case keystring
                        Case StringTable.GetString(20711)
                            _demoExpiration = CInt(diMyEnumerator.Value)
                        Case StringTable.GetString(20709)
                            key = DirectCast(diMyEnumerator.Value, Byte())
                        Case StringTable.GetString(20715)
                            _publicKey = diMyEnumerator.Value.ToString
                        Case StringTable.GetString(20713)
                            _applicationName = diMyEnumerator.Value.ToString
                            _licenseFilePath = Nothing
                        Case StringTable.GetString(20719)
                            Dim days As Int32 = CInt(diMyEnumerator.Value)
                            If days = 0 Then
                                _subscriptionEnd = Nothing
                            Else
                                _subscriptionEnd = Now.AddDays(days)
                            End If
                        Case StringTable.GetString(20717)
                            _defaultMatchAlgorithm = CType(CInt(diMyEnumerator.Value), BuiltInMatchAlgorithms)
                        Case StringTable.GetString(20499)
                            _licenseServers = {diMyEnumerator.Value.ToString}


                    End Select
                End While
                _applicationPassword = LicenseCrypto.GetAsciiString(LicenseCrypto.DecryptBytes(key, LicenseCrypto.HashKeyBytes(_applicationName), Nothing))


            Catch ex As Exception
                Trace(StringTable.GetString(20511) & ex.Message, TraceLevel.Error)
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.FileResourceError, ex, ResourceName)
            End Try

        End Sub

        ' Return false if no license file
        Private Sub LoadLicenseFile()
            Dim b1 As New Xml.XmlDocument

            Try
                b1.Load(LicenseFilePath)
                _certificate = b1
            Catch ex1 As Exception
                Trace(ex1.Message, TraceLevel.Error)
                _certificate = Nothing
            End Try
        End Sub

        Private _demoInstall As Boolean
        Private _demoVersion As Boolean
        Private _licensed As Boolean
        Private _deferredLicense As Boolean
        Private _installError As InstallErrorResults
        Private _pluginResult As Integer
        Private _offlineMode As Boolean

        Private _reservedFlag As Boolean

#End Region

        <SecuritySafeCritical()> Private Sub SaveCertificate(ByVal document As XmlDocument, ByVal keepExisting As Boolean)
            Trace(StringTable.GetString(20570), TraceLevel.Verbose)
            If document Is Nothing Then Trace(StringTable.GetString(20595), TraceLevel.Warning) : Exit Sub
            _certificate = document

            Dim defaultPath As String = _licenseFilePath
            If defaultPath = "" Then
                defaultPath = LicenseHelpers.ResolveLicenseFile(_applicationName, True)
            End If

            Dim SLE As New SaveLicenseEventArgs(document, defaultPath, keepExisting, _applicationName)
            Try
                RaiseEvent SaveLicense(Me, SLE)
                If SLE.LicenseFilePath = defaultPath AndAlso _licenseFilePath = "" AndAlso SLE.SaveLicenseMode = SaveLicenseModes.SaveToDisk Then
                    SLE.LicenseFilePath = LicenseHelpers.ResolveLicenseFile(_applicationName, False)
                End If

                _lastSaveArgs = CType(SLE.Clone(), SaveLicenseEventArgs)

                If SLE.SaveLicenseMode = SaveLicenseModes.CustomSave Then
                    Trace(StringTable.GetString(12185), TraceLevel.Verbose)
                    Exit Sub
                End If
            Catch ex As Exception
                Trace(StringTable.GetString(12199), ex, TraceLevel.Error)
                _installError = InstallErrorResults.CertSaveError
                Exit Sub
            End Try

            Select Case SLE.SaveLicenseMode
                Case SaveLicenseModes.SaveToDisk
                    Try
                        If keepExisting Then
                            Dim fil2 As New IO.FileInfo(SLE.LicenseFilePath)
                            If fil2.Exists Then
                                Trace(StringTable.GetString(12234), TraceLevel.Info)
                                Exit Select
                            End If
                            If _installError = InstallErrorResults.DemoInstallOnRegisteredSystem Then _installError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                        End If
                        document.Save(SLE.LicenseFilePath)
                    Catch ex2 As Exception
                        Trace(StringTable.GetString(12040), ex2, TraceLevel.Error)

                        _installError = InstallErrorResults.CertSaveError

                    End Try

                Case SaveLicenseModes.SaveToMachineIsolatedStorage, SaveLicenseModes.SaveToUserIsolatedStorage, SaveLicenseModes.SaveToMachineThenUserIsolatedStorage
                    Try
                        Dim permission As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                        permission.Assert()
                    Catch ex4 As Exception
                        Trace(StringTable.GetString(12072), TraceLevel.Verbose)
                    End Try

                    Try
                        Dim isf As IsolatedStorageFile = GetIsolatedStore(SLE.SaveLicenseMode)
                        If keepExisting Then
                            Dim sd() As String = isf.GetFileNames(SLE.IsolatedStorageName)
                            If sd IsNot Nothing AndAlso sd.Length > 0 Then
                                Trace(StringTable.GetString(11933), TraceLevel.Info)
                                Exit Select
                            End If
                            If _installError = InstallErrorResults.DemoInstallOnRegisteredSystem Then _installError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                        End If

                        Dim dir As String = IO.Path.GetDirectoryName(SLE.IsolatedStorageName)
                        If Not isf.DirectoryExists(dir) Then
                            isf.CreateDirectory(dir)
                        End If
                        Dim iss As New IsolatedStorageFileStream(SLE.IsolatedStorageName, FileMode.Create, isf)
                        document.Save(iss)

                        iss.Close()
                        iss.Dispose()
                        isf.Close()
                        isf.Dispose()

                    Catch e As Exception
                        Trace(StringTable.GetString(12040), e, TraceLevel.Error)
                        _installError = InstallErrorResults.CertSaveError

                    End Try

            End Select

        End Sub

        Private Function GetIsolatedStore(ByVal mode As SaveLicenseModes) As IsolatedStorageFile
            Dim ils As IsolatedStorageFile = Nothing

            Try
                If mode = SaveLicenseModes.SaveToMachineIsolatedStorage OrElse mode = SaveLicenseModes.SaveToMachineThenUserIsolatedStorage Then
                    If HasStrongNameEvidence() Then
                        ils = IsolatedStorageFile.GetStore(IsolatedStorageScope.Assembly Or
                                                           IsolatedStorageScope.Domain Or
                                                           IsolatedStorageScope.Machine, _
                                                           GetType(System.Security.Policy.StrongName), GetType(System.Security.Policy.StrongName))
                    Else
                        ils = IsolatedStorageFile.GetMachineStoreForDomain
                    End If

                    Trace(StringTable.GetString(12018), TraceLevel.Verbose)
                    Return ils
                End If
            Catch eEntry As Exception
                Trace(StringTable.GetString(11781), eEntry, TraceLevel.Info)
            End Try

            Try
                If mode = SaveLicenseModes.SaveToMachineThenUserIsolatedStorage OrElse mode = SaveLicenseModes.SaveToUserIsolatedStorage Then
                    If HasStrongNameEvidence() Then

                        ils = IsolatedStorageFile.GetStore(IsolatedStorageScope.Assembly Or
                                                           IsolatedStorageScope.Domain Or
                                                           IsolatedStorageScope.User, _
                                                           GetType(System.Security.Policy.StrongName), GetType(System.Security.Policy.StrongName))
                    Else
                        ils = IsolatedStorageFile.GetUserStoreForDomain
                    End If

                End If
                Trace(StringTable.GetString(11865), TraceLevel.Info)

                Return ils
            Catch ex1 As Exception
                Trace(StringTable.GetString(11887), ex1, TraceLevel.Error)
            End Try
            Return Nothing
        End Function

        <SecuritySafeCritical()> Private Function HasStrongNameEvidence() As Boolean

            Try
                Dim permission As New SecurityPermission(SecurityPermissionFlag.ControlEvidence)
                permission.Assert()

            Catch ex As Exception
                Trace(StringTable.GetString(11710), TraceLevel.Verbose)
            End Try


            Dim strongName As System.Security.Policy.StrongName = AppDomain.CurrentDomain.Evidence.GetHostEvidence(Of System.Security.Policy.StrongName)()
            If Not strongName Is Nothing Then
                Return True
            End If

            Return False
        End Function


        Private Sub KillLicense()
            Dim lastArgs As SaveLicenseEventArgs = _lastSaveArgs
            If lastArgs Is Nothing Then Trace(StringTable.GetString(11541), TraceLevel.Warning) : Exit Sub
            Try

                RaiseEvent KillRecentLicense(Me, CType(_lastSaveArgs.Clone(), SaveLicenseEventArgs))
            Catch eEntry As Exception
                Trace(StringTable.GetString(11604), eEntry, TraceLevel.Warning)
            End Try

            Select Case _lastSaveArgs.SaveLicenseMode
                Case SaveLicenseModes.CustomSave

                Case SaveLicenseModes.SaveToDisk

                    Try
                        Dim fil2 As New IO.FileInfo(_lastSaveArgs.LicenseFilePath)
                        If fil2.Exists Then
                            fil2.Delete()

                        End If

                    Catch
                        Trace(StringTable.GetString(11413), TraceLevel.Warning)
                    End Try

                Case SaveLicenseModes.SaveToMachineIsolatedStorage, SaveLicenseModes.SaveToUserIsolatedStorage, SaveLicenseModes.SaveToMachineThenUserIsolatedStorage
                    Try

                        Dim permission As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                        permission.Assert()

                    Catch ex4 As Exception
                        Trace(StringTable.GetString(11431), TraceLevel.Verbose)
                    End Try

                    Try
                        Dim isf As IsolatedStorageFile = GetIsolatedStore(_lastSaveArgs.SaveLicenseMode)

                        Dim sd() As String = isf.GetFileNames(_lastSaveArgs.IsolatedStorageName)
                        If sd IsNot Nothing AndAlso sd.Length > 0 Then
                            isf.DeleteFile(_lastSaveArgs.IsolatedStorageName)
                        End If

                        isf.Close()
                        isf.Dispose()


                    Catch ex1 As Exception
                        Trace(StringTable.GetString(11289) & _lastSaveArgs.IsolatedStorageName, TraceLevel.Warning)
                    End Try
            End Select
            _certificate = Nothing
            _deferredLicense = False
        End Sub
        Private _saveOnFirstLicense As Boolean

        Private _isUpdate As Boolean

        ' Perform the action called by a synchronous or asynchronous call to the verify license object based on passing information 
        ' _licenseServers contains the array of urls to use in a call to get a license
        ' _certificate contains the original xml document with information on the current license

        Private Function ContactLicenseServers() As InstallErrorResults
            Dim requestKey As Byte() = Nothing, request As Byte() = Nothing
            Dim response As Byte() = Nothing

            Dim signedDocument As XmlDocument = Nothing

            Dim sessionKey As Byte() = Nothing
            ' _isUpdate is saying this is an update.

            Dim saveOnFirst As Boolean = _saveOnFirstLicense
            _saveOnFirstLicense = False
            If _isUpdate Then saveOnFirst = False

            ' The saveonfirstlicense flag indicates we should save the first time we request an install, even if errors occur

            If Not _offlineMode AndAlso
                (_licenseServers Is Nothing OrElse _licenseServers.Length = 0) Then
                _installError = InstallErrorResults.NoLicenseServers
                Return _installError
            End If

            Trace(StringTable.GetString(11352) & Now.ToString, TraceLevel.Verbose)

            Try
                Dim server As String
                Dim caller As ActivationCaller

                Dim signingResult As SigningResults
                Dim extraData As Byte() = Nothing
                Try
                    request = RsaLicenseCrypto.EncryptDocument(_publicKey, _certificate, requestKey, sessionKey)


                    If Not _extraInstallData Is Nothing Then
                        extraData = LicenseCrypto.EncryptBytes(DictionarySerializer.BSerialize(_extraInstallData), sessionKey, Nothing)
                    End If

                    Trace(StringTable.GetString(11383) & Now.ToString, TraceLevel.Verbose)

                    If request Is Nothing OrElse requestKey Is Nothing Then
                        Trace(StringTable.GetString(11159), TraceLevel.Error)
                        If request Is Nothing Then
                            Trace(StringTable.GetString(11187), TraceLevel.Error)
                        End If
                        If requestKey Is Nothing Then
                            Trace(StringTable.GetString(11179), TraceLevel.Error)
                        End If
                        _installError = InstallErrorResults.InvalidCertificate
                        Return InstallErrorResults.InvalidCertificate
                    End If
                Catch ex As Exception
                    Trace(StringTable.GetString(11200), ex, TraceLevel.Error)
                    _installError = InstallErrorResults.InvalidCertificate
                    Return InstallErrorResults.InvalidCertificate
                End Try

                If _offlineMode Then
                    _installError = InstallErrorResults.DeferServerError
                    Return InstallErrorResults.DeferServerError
                End If

                caller = New ActivationCaller
                caller.Timeout = _serverTimeout
                caller.AllowAutoRedirect = True

                Dim contacted As Boolean = False

                For Each server In _licenseServers
                    Try
                        caller.Url = server
                    Catch ex3 As Exception
                        Trace(StringTable.GetString(11238), ex3, TraceLevel.Warning)
                    End Try
                    If _proxy IsNot Nothing Then
                        caller.Proxy = _proxy
                    End If
                    If _credentials IsNot Nothing Then
                        caller.Credentials = _credentials
                    End If
                    Try
                        If _isUpdate Then
                            Trace(StringTable.GetString(11020) & caller.Url & StringTable.GetString(11040) & Now.ToString, TraceLevel.Verbose)

                            response = caller.Update(_applicationName, request, requestKey, signingResult, _pluginResult, extraData)
                            Trace(StringTable.GetString(11051) & caller.Url & StringTable.GetString(11040) & Now.ToString, TraceLevel.Verbose)
                        Else
                            Trace(StringTable.GetString(11102) & caller.Url & StringTable.GetString(11040) & Now.ToString, TraceLevel.Verbose)

                            response = caller.Activate2(_applicationName, request, requestKey, signingResult, _pluginResult, extraData)
                            Trace(StringTable.GetString(11120) & caller.Url & StringTable.GetString(11040) & Now.ToString, TraceLevel.Verbose)

                        End If

                        If response IsNot Nothing Then
                            Trace(StringTable.GetString(11113), TraceLevel.Verbose)
                            response = LicenseCrypto.DecryptBytes(response, sessionKey, Nothing)
                        Else
                            Trace(StringTable.GetString(10895), TraceLevel.Info)

                        End If
                        contacted = True
                        Dim str As String = System.Enum.GetName(GetType(SigningResults), signingResult)
                        Trace(StringTable.GetString(10960) & str, TraceLevel.Info)

                        Select Case signingResult
                            Case SigningResults.ServerError, SigningResults.NoSuchApplication

                                Trace(StringTable.GetString(10950) & Now.ToString, TraceLevel.Info)
                            Case Else

                                Trace(StringTable.GetString(10981) & Now.ToString, TraceLevel.Info)

                                Exit For
                        End Select
                    Catch ex As Exception
                        Trace(StringTable.GetString(10755) & caller.Url, ex, TraceLevel.Error)
                    End Try
                Next
                If Not contacted Then Trace(StringTable.GetString(10787), TraceLevel.Warning) : signingResult = SigningResults.NoLicenseServer

                If response IsNot Nothing Then
                    Dim responseStream As New IO.MemoryStream(response)

                    signedDocument = New XmlDocument
                    signedDocument.Load(responseStream)
                    Trace(StringTable.GetString(10817), TraceLevel.Verbose)
                Else
                    Trace(StringTable.GetString(10878), TraceLevel.Warning)
                End If
                Trace(StringTable.GetString(10631) & signingResult.ToString, TraceLevel.Info)
                Dim demoregistered As Boolean
                Select Case signingResult
                    Case SigningResults.AlreadySigned
                        _installError = InstallErrorResults.InvalidCertificate
                        If saveOnFirst Then KillLicense()

                    Case SigningResults.CertInvalid
                        _installError = InstallErrorResults.InvalidCertificate
                        If saveOnFirst Then KillLicense()

                    Case SigningResults.CodeReuseBlock
                        _installError = InstallErrorResults.CodeReuseBlocked
                        If saveOnFirst Then KillLicense()

                    Case SigningResults.CodeReuseWarning
                        _installError = InstallErrorResults.CodeReuseWarning

                    Case SigningResults.DemoExpired
                        _installError = InstallErrorResults.DemoExpired

                    Case SigningResults.DemoInstallOnRegisteredSystem
                        If saveOnFirst Then
                            _installError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                        Else
                            If _deferredLicense AndAlso _demoVersion Then
                                _installError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                            Else
                                _installError = InstallErrorResults.DemoInstallOnRegisteredSystem
                                demoregistered = True
                            End If
                        End If
                    Case SigningResults.InvalidCode
                        _installError = InstallErrorResults.InvalidCode
                        If saveOnFirst Then KillLicense()

                    Case SigningResults.NoSuchApplication
                        _installError = InstallErrorResults.NoSuchApplication

                    Case SigningResults.ServerError
                        _installError = InstallErrorResults.ServerError

                    Case SigningResults.Success
                        _installError = InstallErrorResults.NoError

                    Case SigningResults.NoLicenseServer
                        _installError = InstallErrorResults.NoLicenseServers

                    Case SigningResults.SubscriptionExpired
                        _installError = InstallErrorResults.SubscriptionExpired

                    Case SigningResults.InstallKeyDisabled
                        _installError = InstallErrorResults.InstallKeyDisabled

                    Case SigningResults.UpdateConflict
                        _installError = InstallErrorResults.UpdateDBConflict
                    Case SigningResults.PluginBlock
                        _installError = InstallErrorResults.PluginBlock
                End Select
                If Not signedDocument Is Nothing Then
                    SaveCertificate(signedDocument, demoregistered)
                    If _installError <> InstallErrorResults.CertSaveError Then
                        _deferredLicense = False
                    End If

                Else
                    Trace(StringTable.GetString(10656), TraceLevel.Info)
                End If
                Return _installError
            Catch generalexception As Exception
                Trace(StringTable.GetString(10740), generalexception, TraceLevel.Error)
                _installError = InstallErrorResults.ServerError
                Return _installError
            Finally
                If _asyncInProgress Then
                    _asyncInProgress = False
                    RaiseEvent DeferredInstallComplete(Me, New ClientLicenseEventArgs(_installError))
                End If
            End Try
        End Function

        Private _asyncInProgress As Boolean

        Private _installThread As System.Threading.Thread
        Private Function StartAsyncRequest() As InstallErrorResults
            _installThread = New System.Threading.Thread(AddressOf AsyncRequestWorker)
            _installThread.Name = StringTable.GetString(10522)
            _asyncInProgress = True
            _installThread.Start()

            Return InstallErrorResults.AsyncRequestStarted
        End Function

        Private Sub AsyncRequestWorker()
            ContactLicenseServers()
            _installThread = Nothing
        End Sub

        Private _resourceLocked As Boolean
        Private _serverTimeout As Integer
        Private _resourceName As String

        Private _lastSaveArgs As SaveLicenseEventArgs

        Private _timeChecked As Boolean
        Private _demoDaysRemaining As Int32

        Public Sub Trace(ByVal message As String, ByVal level As TraceLevel)
            m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message))
            m_Trace.Flush()
        End Sub
        Public Sub Trace(ByVal message As String, ByVal ex As Exception, ByVal level As TraceLevel)
            m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message, ex))
            m_Trace.Flush()
        End Sub


        Function GetDiagnosticsText() As String
            Return DiagnosticLogEntry.PullTextLogData(DateTime.MinValue, DateTime.MaxValue, _traceListener.Logdata)
        End Function

        Function GetDiagnosticsXML() As XDocument
            Return DiagnosticLogEntry.PullLogData(DateTime.MinValue, DateTime.MaxValue, _traceListener.Logdata)
        End Function


        ''' <summary>Given a number of seconds to wait for an answer, will get the internet time from time servers or return MinValue if unsuccessful</summary>
        ''' <param name="WaitTime">Number of milliseconds to read for an answer from a timeserver</param>
        ''' <value></value>
        ''' <returns> </returns>
        ''' <remarks></remarks>
        Public Function GetInternetTime(Optional ByVal WaitTime As Int32 = 150) As DateTime
            Try
                Dim client As New NetworkTimeClient
                Dim si As DateTime

                si = client.GetTime(WaitTime)

                Return si
            Catch
                Return Nothing
            End Try
        End Function

        Public Function GetActivationServerTime(Optional ByVal waittime As Int32 = 150) As DateTime
            Dim au As New ActivationCaller
            Dim b2 As Boolean = False
            au.Timeout = waittime
            au.AllowAutoRedirect = True
            For Each Str As String In _licenseServers
                Dim newdate As DateTime

                au.Url = Str
                If _proxy IsNot Nothing Then
                    au.Proxy = _proxy
                End If
                If _credentials IsNot Nothing Then
                    au.Credentials = _credentials
                End If
                newdate = au.GetServerDate(b2)
                If b2 Then
                    Return newdate
                End If
            Next
            Return Nothing
        End Function

        Shared Private Function GetAsciiBytes(ByVal text As String) As Byte()
            Return System.Text.Encoding.ASCII.GetBytes(text)
        End Function

        Shared Private Function GetAsciiText(ByVal bytes As Byte()) As String
            Return System.Text.Encoding.ASCII.GetString(bytes)
        End Function

        Shared Private Function EncryptData(ByVal data As Byte(), ByVal key As Byte(), ByVal iv As Byte()) As Byte()
            Return LicenseCrypto.EncryptBytes(data, key, iv)
        End Function

        Shared Private Function DecryptData(ByVal data As Byte(), ByVal key As Byte(), ByVal iv As Byte()) As Byte()
            Return LicenseCrypto.DecryptBytes(data, key, iv)
        End Function

        Shared Private Function HashSha256(ByVal text As String) As Byte()
            Return LicenseCrypto.ComputeSha256(text, False)
        End Function

        Friend Shared Function DecryptServerData(ByVal encryptKey As String, ByVal iv As Byte(), ByVal data As String) As String
            Dim decrypted As Byte()
            Try

                Dim keyBytes As Byte() = LicenseCrypto.HashKeyBytes(encryptKey)

                Dim unicode As New System.Text.UnicodeEncoding
                Dim unicodeBytes() As Byte = Convert.FromBase64String(data)

                Dim base64Text As String = New String(unicode.GetChars(unicodeBytes))
                Dim encrypted As Byte() = Convert.FromBase64String(base64Text)
                decrypted = DecryptData(encrypted, keyBytes, iv)
                If decrypted Is Nothing Then Return Nothing
                Return GetAsciiText(decrypted)

            Catch ex As Exception


            End Try
            Return Nothing
        End Function


        ''' <summary>Enable a license to pass a sensitive information to a library in an encrypted form</summary>
        ''' <param name="EncryptKey"></param>
        ''' <param name="iv"></param>
        ''' <param name="data">Data to be encrypted using a string format</param>
        ''' <returns></returns>
        ''' <remarks>Using this call any .Net language (pretty much) can call a string that cannot be read by disassemblers or anyone opening the underlying XML file containing the embedded resources.
        ''' The string once decrypted is returned in a string format. If you need to return binary data, use Convert.ToBase64String to turn the binary value into a string value. Switch back using 
        ''' Convert.FromBase64String before converting the actual string to binary data. If you need a more effective way to store sensitive data within a plugin, see the GETEnhancedDataLicenseSigningCertificate function.
        ''' </remarks>
        Function GetEncryptedServerData(ByVal encryptkey As String, ByVal iv As Byte(), ByVal data As String) As String
            Return DecryptServerData(encryptkey, iv, data)

        End Function

        Friend Shared Function EncryptServerDataBytes(ByVal encryptKey As String, ByVal iv As Byte(), ByVal data As String) As Byte()

            Dim encrypted As Byte()
            Try

                Dim keyBytes As Byte() = LicenseCrypto.HashKeyBytes(encryptKey)
                Dim plainBytes() As Byte = GetAsciiBytes(data)

                encrypted = EncryptData(plainBytes, keyBytes, iv)
                If encrypted Is Nothing Then Return Nothing

                Dim base64Text As String = Convert.ToBase64String(encrypted)

                Dim unicode As New System.Text.UnicodeEncoding
                Return unicode.GetBytes(base64Text)

            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>Enable a license to pass a sensitive information to a library in an encrypted form</summary>
        ''' <param name="EncryptKey"></param>
        ''' <param name="iv"></param>
        ''' <param name="ServerdataString"></param>
        ''' <returns></returns>
        ''' <remarks>Using this call any .Net language (pretty much) can call a string that cannot be read by disassemblers or anyone opening the underlying XML file containing the embedded resources.
        ''' The string once decrypted is returned in a string format. If you need to return binary data, use Convert.ToBase64String to turn the binary value into a string value. Switch back using 
        ''' Convert.FromBase64String before converting the actual string to binary data. If you need a more effective way to store sensitive data within a plugin, see the GETEnhancedDataLicenseSigningCertificate function.
        ''' </remarks>
        Function EncryptServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal serverdatastring As String) As Byte()
            Return EncryptServerDataBytes(encryptkey, iv, serverdatastring)
        End Function


#Region "V20 Functions to avoid"

        ''' <param name="IsolatedStorageName">Name of the isolated storage file containing the certificate (full disk path must be provided)</param>
        ''' <param name="StorageMode">Determines whether the certificate is stored in the machine store or the personal store</param>
        ''' <returns>Certificate document</returns>
        ''' <remarks></remarks>
        <SecuritySafeCritical()> _
        Public Function VerifyAndRetrieveUnsignedCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As XmlDocument

            Dim xd As New XmlDocument
            Dim iss As System.IO.IsolatedStorage.IsolatedStorageFileStream = Nothing
            Dim isf As IsolatedStorageFile = Nothing


            Try
                Dim ilp As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                ilp.Assert()
            Catch
                Trace(StringTable.GetString(10546), TraceLevel.Verbose)
            End Try
            Try
                isf = GetIsolatedStore(StorageMode)
                If IsolatedStorageName = "" Then
                    IsolatedStorageName = LicenseHelpers.WrapLicenseName(_applicationName)
                End If
                iss = New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Open, isf)
                xd.Load(iss)

                iss.Close()
                isf.Close()
                iss.Dispose()
                isf.Dispose()

                Dim status As ValidationStatus = VerifyLicense(False, xd)
                Select Case status
                    Case ValidationStatus.Success, ValidationStatus.TempSuccess
                        If Not DeferredLicense Then
                            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AlreadySigned)
                        End If
                    Case Else
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.FileNotFound, StringTable.GetString(10394))
                End Select
            Catch ex As Exception
                _certificate = Nothing : Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.FileNotFound, ex, StringTable.GetString(10394))
            Finally
                If Not iss Is Nothing Then
                    iss.Close()
                End If
                If Not isf Is Nothing Then
                    isf.Close()
                End If
            End Try
            Return Certificate
        End Function


        ''' <summary>This stores a certificate as an isolatedstorage file or updates an existing certificate in the file</summary>
        ''' <param name="IsolatedStorageName">Name of the isolated storage file containing the certificate (full disk path must be provided)</param>
        <SecuritySafeCritical()> _
        Public Function StoreOrUpdateSignedCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes, ByVal xdoc As XmlDocument) As InstallErrorResults
            Dim iss As System.IO.IsolatedStorage.IsolatedStorageFileStream = Nothing
            Dim isf As IsolatedStorageFile = Nothing


            Try
                Dim ilp As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                ilp.Assert()
            Catch
                Trace(StringTable.GetString(10382), TraceLevel.Verbose)
            End Try

            Try

                Select Case VerifyLicense(False, xdoc)
                    Case ValidationStatus.Success
                        isf = GetIsolatedStore(StorageMode)
                        If IsolatedStorageName = "" Then
                            IsolatedStorageName = LicenseHelpers.WrapLicenseName(_applicationName)
                        End If
                        iss = New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Create, isf)
                        xdoc.Save(iss)

                        iss.Close()
                        isf.Close()
                        iss.Dispose()
                        isf.Dispose()
                        Exit Select
                    Case Else
                        Return InstallErrorResults.InvalidCertificate
                End Select

                Return InstallErrorResults.NoError
            Catch ex As Exception

                Return InstallErrorResults.CertSaveError

            Finally
                If Not iss Is Nothing Then
                    iss.Close()
                End If
                If Not isf Is Nothing Then
                    isf.Close()
                End If
            End Try

        End Function

        ''' <summary>This deletes an existing certificate within isolated storage.</summary>
        ''' <param name="IsolatedStorageName">Name of the isolated storage file containing the certificate (full disk path must be provided)</param>
        ''' <remarks>No operation is performed if the certificate does exist within the isolated storage file</remarks>
        <SecuritySafeCritical()> _
        Public Sub DeleteExistingCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes)
            Dim iss As System.IO.IsolatedStorage.IsolatedStorageFileStream = Nothing
            Dim isf As IsolatedStorageFile = Nothing

            If VerifyLicense(False, IsolatedStorageName, StorageMode) <> ValidationStatus.InvalidCertificate Then
                Try
                    Dim ilp As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                    ilp.Assert()
                Catch eEntry As Exception
                    Trace(StringTable.GetString(10476), TraceLevel.Verbose)
                End Try
            End If

            Try
                isf = GetIsolatedStore(StorageMode)
                If IsolatedStorageName = "" Then
                    IsolatedStorageName = LicenseHelpers.WrapLicenseName(_applicationName)
                End If
                isf.DeleteFile(IsolatedStorageName)
                isf.Close()
                isf.Dispose()
            Catch
            Finally
                If Not isf Is Nothing Then
                    isf.Close()
                End If
            End Try
        End Sub

        Friend Sub VerifyWhenDebugging()
            If Not System.Diagnostics.Debugger.IsAttached Then Exit Sub
            If _offlineMode Then Exit Sub

            Dim er As ValidationStatus

            If _debugChecked Then
                If Not _debugValid Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicense, _debugError)
                End If
            Else
                If _debugLicense Is Nothing Then
                    _debugLicense = New ClientLicense(StringTable.GetString(10319))
                    If _internalLicenseFilePath <> "" Then
                        _debugLicense.LicenseFilePath = _internalLicenseFilePath
                    End If
                End If
                SyncLock _debugLicense
                    er = _debugLicense.VerifyLicense(True)
                    _debugChecked = True
                    Select Case er
                        Case ValidationStatus.Success, ValidationStatus.TempSuccess
                            _debugValid = True
                        Case Else
                            _debugError = GetResultDescription(er)
                            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicense, _debugError)
                    End Select
                End SyncLock

            End If

        End Sub
#End Region

    End Class
#End Region

End Namespace
