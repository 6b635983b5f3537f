Imports System.ComponentModel

Namespace Ralnorix.MachineLicense40

''' <summary>
''' A source of values that identify this system.
''' </summary>
Public Interface ISystemIdentifier
    ReadOnly Property Name As String
    ReadOnly Property Values As String()
End Interface

''' <summary>
''' An identifier that also keeps each real value with its hash.
''' </summary>
Public Interface ISystemIdentifier2
    Inherits ISystemIdentifier
    ReadOnly Property Validators As IDictionary
End Interface

''' <summary>
''' A component licensed through DlsProvider.
''' </summary>
Public Interface IDlsLicensedComponent
    Function VerifyLicenseKey(ByVal LicenseKey As String) As Boolean
    Function GetLicenseKey(ByVal UsageMode As LicenseUsageMode) As String
End Interface

''' <summary>
''' The built-in match rules, handed to an ISystemMatch2 so that it can defer to them.
''' </summary>
Public Interface IDefaultSystemMatchers
    Function DefaultDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function DefaultInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function OriginalDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function OriginalInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function TightDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function TightInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
End Interface

''' <summary>
''' A match process registered with SystemMatch.RegisterMatchProcess.
''' </summary>
Public Interface ISystemMatch
    Function CheckInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function CheckDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
End Interface

Public Interface ISystemMatch2
    Function CheckInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, ByVal DefaultMatchers As IDefaultSystemMatchers, ByVal EntryType As DataEntryTypes) As Boolean
    Function CheckDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, ByVal DefaultMatchers As IDefaultSystemMatchers, ByVal EntryType As DataEntryTypes) As Boolean
End Interface

End Namespace
