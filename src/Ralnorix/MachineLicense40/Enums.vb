' Declares the option flags, result codes, status values and mode choices shared across this
' licensing namespace, as plain enums whose numbers come from declaration order unless set.
Imports System.Xml.Serialization

Namespace Ralnorix.MachineLicense40
''' <summary>
''' Bit flags combine with Or, e.g. LocalOnly Or SkipExpirationDisableCheck = 5; Normal is 0, so it
''' is never set as a bit and is tested by equality.
''' </summary>
<Flags> Public Enum VerificationModes
  Normal = 0
  LocalOnly = 1
  NoSystemVerification = 2
  SkipExpirationDisableCheck = 4 'For expiring certificates and/or disables
End Enum

<XmlType(Namespace:="http://licenseserver.ralnorix.com/")>
Public Enum SigningResults
    ''' <summary>
    ''' Values count from 0 in order, so DemoExpired is 1 here but 6 in InstallErrorResults; only
    ''' PluginBlock, 10000, matches across both.
    ''' </summary>
    Success
    DemoExpired
    InvalidCode
    CodeReuseWarning
    CodeReuseBlock
    CertInvalid
    ServerError
    AlreadySigned
    NoSuchApplication
    DemoInstallOnRegisteredSystem
    NoLicenseServer
    SubscriptionExpired
    NoDemoUpdate
    InstallKeyDisabled
    UpdateConflict
    PluginBlock = 10000
End Enum

Public Enum ValidationStatus
    Success
    TempSuccess
    MissingOrIncorrectApplication
    SignatureVerificationError
    InvalidCertificate
    MissingInstallKey
    IncorrectSystem
    DemoExpired
    DemoNoInternetDate
    SubscriptionExpired
    InstallKeyDisabled
    ''' <summary>
    ''' Aliases share numbers with Success (0) and TempSuccess (1), so either name compares equal to
    ''' its twin.
    ''' </summary>
    ValidationSuccessful = Success
    DemoLicenseValid = TempSuccess
End Enum

Public Enum InstallErrorResults
    NoError
    AsyncRequestStarted
    CertSaveError
    CodeReuseBlocked
    CodeReuseWarning
    DeferServerError
    DemoExpired
    DemoInstallOnPrevRegisteredSystem
    DemoInstallOnRegisteredSystem
    InstallKeyDisabled
    InvalidCertificate
    InvalidCode
    NoLicenseServers
    NoOperationCalled
    NoSuchApplication
    ServerError
    SubscriptionExpired
    UpdateDBConflict
    ''' <summary>
    ''' Same value as SigningResults.PluginBlock; GetResultDescription reads values from here up as
    ''' plug-in results.
    ''' </summary>
    PluginBlock = 10000
End Enum

Public Enum SaveLicenseModes
    SaveToDisk
    SaveToMachineIsolatedStorage
    SaveToUserIsolatedStorage
    SaveToMachineThenUserIsolatedStorage
    CustomSave
End Enum

Public Enum InstallationModes
    SyncActivationRequired
    SyncAllowDeferred
    AsyncAllowDeferred
End Enum

''' <summary>
''' ClientLicense.DefaultMatchAlgorithm accepts these values, 0 to 2.
''' </summary>
Public Enum BuiltInMatchAlgorithms
    ''' <summary>
    ''' Implicit values 0, 1, 2 follow this order; reordering changes what a stored number selects.
    ''' </summary>
    originalloose
    newdefault
    tight
End Enum

Public Enum DataEntryTypes
    NoEntry
End Enum

Public Enum TimeServerOptions
  ''' <summary>
  ''' Disable takes the next value, 1.
  ''' </summary>
  [Default] = 0
  Disable
End Enum

End Namespace
