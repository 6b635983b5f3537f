Imports System.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices

Namespace Ralnorix.MachineLicense40
    ''' <summary>
    ''' Class LicenseValidator
    ''' </summary>
    Friend Class LicenseValidator

#Region "Protected Data Declarations"
        ''' <summary>
        ''' The license manager object holds the common initialization data
        ''' </summary>
        Protected Context As MachineLicense

        ''' <summary>
        ''' The application name we defined
        ''' </summary>
        Protected AppName As String

        ''' <summary>
        ''' The password for the application
        ''' </summary>
        Protected AppPassword As String

        ''' <summary>
        ''' The custom data stored in the license
        ''' </summary>
        Protected CustomDataStore As StringDictionary

        ''' <summary>
        ''' Number of days a demo lasts
        ''' </summary>
        Protected DemoExpirationDays As Integer

        ''' <summary>
        ''' The identifiers to be used for the current system.
        ''' </summary>
        ''' <remarks>If set to Nothing, uses the built-in system identifiers.</remarks>
        Protected SystemIdentifiers() As ISystemIdentifier

        ''' <summary>
        ''' The outcome of the most recent verification.
        ''' </summary>
        Protected StatusValue As ValidationStatus

        ''' <summary>
        ''' These three flags are cleared at the start of every VerifyLicenseDocument run.
        ''' DemoActive is set when the certificate has a demo start date but no full-license
        ''' element. DemoExpired is set together with the DemoExpired status. VerifiedSuccess
        ''' becomes True only when the signature check returns Success, so a certificate taken
        ''' through the missing-signature path can still be returned with VerifiedSuccess left
        ''' False.
        ''' </summary>
        Protected DemoActive As Boolean
        Protected DemoExpired As Boolean
        Protected VerifiedSuccess As Boolean

        ''' <summary>
        ''' The date the license expires.
        ''' </summary>
        Protected ExpirationTime As Date

        ''' <summary>
        ''' The date on which the machine license was installed.
        ''' </summary>
        Protected InstallationTime As Date

        ''' <summary>
        ''' The certificate version.
        ''' </summary>
        Protected CertVersion As Integer

        ''' <summary>
        ''' The certificate version that we are creating
        ''' </summary>
        Public Const CertificateFormatVersion As Integer = 2

        ''' <summary>
        ''' Being Shared, this switch applies to every instance at once. It selects which regular
        ''' expression VerifyLicenseDocument uses to check identifier values read from a
        ''' certificate.
        ''' </summary>
        Protected Shared UseLegacyPatterns As Boolean

        ''' <summary>
        ''' When True, VerifyLicenseDocument reports any demo certificate as DemoExpired, whatever
        ''' the current time, and leaves DemoDaysLeft at its previous value.
        ''' </summary>
        Protected DemoLocked As Boolean

#End Region

        Protected CreatedAt As Date

        ''' <summary>
        ''' The value for the runtime key code
        ''' </summary>
        Protected KeyCode As String

        ''' <summary>
        ''' The value for the runtime key secret
        ''' </summary>
        Protected KeySecret As String

        ''' <summary>
        ''' The number of days remaining in the demo
        ''' </summary>
        Protected DemoDaysLeft As Integer

        ''' <summary>
        ''' Holds the diagnostic information for this validation.
        ''' </summary>
        Protected LogEntries As List(Of DiagnosticLogEntry) = Nothing

        ''' <summary>
        ''' Shared with HasCachedTime. After one successful network time request, every later
        ''' verification in the process, on any instance, uses this same fixed moment instead of
        ''' asking again or reading the clock.
        ''' </summary>
        Protected Shared CachedNetworkTime As Date

        ''' <summary>
        ''' The constructor overwrites this default. The value is passed to
        ''' SystemMatch.CheckInstallationMatch when the local identifiers are compared with those in
        ''' a certificate.
        ''' </summary>
        Protected MatchAlgorithm As BuiltInMatchAlgorithms = BuiltInMatchAlgorithms.originalloose

        ''' <summary>
        ''' Date.MinValue here means the last verified certificate had no update-date element.
        ''' </summary>
        Protected CertificateUpdated As Date = Date.MinValue

        ''' <summary>
        ''' SubscriptionEnd is written into a new certificate only when it is not Date.MinValue and
        ''' Context is set. SubscriptionDays is -1 when no subscription date applies, 0 once the
        ''' date has passed, and otherwise the remaining days rounded to a whole number.
        ''' </summary>
        Protected SubscriptionEnd As Date
        Protected SubscriptionDays As Integer = -1

        ''' <summary>
        ''' Mirrors the flag value most recently read or written by ValidateSignatureElement.
        ''' </summary>
        Protected SignatureFlag As Boolean = False

        ''' <summary>
        ''' Log keeps an entry only when CInt(LogLevelSetting) &gt;= CInt(level). SourceLevels.Error
        ''' has the value 3, so the default admits TraceLevel Error (1), Warning (2) and Info (3)
        ''' but drops Verbose (4).
        ''' </summary>
        Protected Shared LogLevelSetting As SourceLevels = SourceLevels.Error
        Protected Shared HasCachedTime As Boolean = False

        Friend ReadOnly Property ApplicationName As String
            Get
                Return AppName
            End Get
        End Property

        Friend ReadOnly Property ApplicationPassword As String
            Get
                Return AppPassword
            End Get
        End Property

        Friend ReadOnly Property Host As MachineLicense
            Get
                ' This is the manager passed to the constructor. BuildLicenseXml reads its
                ' LicenseKey when it is not Nothing.
                Return Context
            End Get
        End Property

#Region "Support for identity checking"

        ''' <summary>
        ''' This serializes the system identifier list into an XML element.
        ''' </summary>
        ''' <param name="idlist">An array of ISystemIdentifier</param>
        ''' <param name="doc">The XmlDocument for creating the XML element</param>
        ''' <returns>Returns the XmlElement containing the data.</returns>
        Public Shared Function CreateSystemIdentifiersElement(ByVal idlist As ISystemIdentifier(), ByVal doc As XmlDocument) As XmlElement
            Dim systemid As XmlElement
            Dim newnode As XmlElement
            Dim att As XmlAttribute

            ' Each value of each identifier becomes its own child element, and every child carries
            ' that identifier's Name as an attribute. For example, an identifier with three values
            ' produces three children with the same name attribute. Identifiers whose Values is
            ' Nothing add nothing, and an empty idlist yields an element with no children.
            systemid = doc.CreateElement(StringTable.ajz(9719))

            For Each iid As ISystemIdentifier In idlist
                Dim values As String() = iid.Values
                If values IsNot Nothing Then
                    For Each strId As String In values
                        newnode = doc.CreateElement(StringTable.ajz(9701))
                        att = doc.CreateAttribute(StringTable.ajz(9490))
                        att.Value = iid.Name
                        newnode.Attributes.Append(att)

                        newnode.AppendChild(doc.CreateTextNode(strId))
                        systemid.AppendChild(newnode)
                    Next
                End If
            Next
            ' The element is created through doc but is not attached to it. Callers must append it
            ' or use it to replace an existing node.
            Return systemid
        End Function

        Public Shared Function ToSystemIdentifierInfos(idlist As ISystemIdentifier()) As SystemIdentifierInfo()
            ' This flattens the list the same way CreateSystemIdentifiersElement does: one
            ' SystemIdentifierInfo per name/value pair, in list order. For example, identifiers
            ' with two values and one value give three entries. VerifyLicenseDocument uses this
            ' form to compare the local machine with the pairs stored in a certificate.
            Dim sysinfos As New ArrayList

            For Each iid As ISystemIdentifier In idlist
                Dim values As String() = iid.Values
                If values IsNot Nothing Then
                    For Each strId As String In values
                        sysinfos.Add(New SystemIdentifierInfo(iid.Name, strId))
                    Next
                End If
            Next
            Return CType(sysinfos.ToArray(GetType(SystemIdentifierInfo)), SystemIdentifierInfo())
        End Function

        Public Shared Function ParseSystemIdentifiers(ele As XmlElement) As SystemIdentifierInfo()
            ' Get the elements directly inside the system ID root
            Dim result As New ArrayList
            Dim infotables As XmlNodeList = ele.GetElementsByTagName(StringTable.ajz(9493))
            Dim rtaglist As XmlNodeList = infotables
            ' The search covers all descendants. Both a missing block and more than one block
            ' reject the certificate, so exactly one must exist.
            If rtaglist Is Nothing OrElse rtaglist.Count <> 1 Then
                Return Nothing
            End If
            Dim systemtag As XmlElement = CType(rtaglist(0), XmlElement)
            rtaglist = systemtag.GetElementsByTagName(StringTable.ajz(9483))
            For Each entry As XmlNode In rtaglist
                Dim currentname As String
                Dim currentvalue As String
                Try
                    ' Only the first attribute of each entry is checked. If it is not the expected
                    ' name attribute, the whole parse returns Nothing instead of skipping the
                    ' entry. An entry with no attributes or no text child throws, and that also
                    ' ends in Nothing.
                    If entry.Attributes.Item(0).Name = StringTable.ajz(9520) Then
                        currentname = entry.Attributes.Item(0).Value
                        currentvalue = entry.FirstChild.Value
                        result.Add(New SystemIdentifierInfo(currentname, currentvalue))
                        Continue For
                    End If
                    Return Nothing
                Catch ex As Exception
                    Return Nothing
                End Try
            Next
            ' Pairs come back in document order, which is the order CreateSystemIdentifiersElement
            ' wrote them.
            Return CType(result.ToArray(GetType(SystemIdentifierInfo)), SystemIdentifierInfo())
        End Function

        ''' <summary>
        ''' Returns the built-in system identifiers for the current system.
        ''' </summary>
        Public Shared Function GetSystemIdentifiers() As ISystemIdentifier()
            Dim nextitem As ISystemIdentifier
            ' Fresh source objects are created on every call, always in this fixed order. The
            ' order matters because VerifyLicenseDocument inspects the Name of element 0.
            Dim result As New List(Of ISystemIdentifier)

            Try
                nextitem = New MachineNameIdentifier
                If nextitem IsNot Nothing Then
                    result.Add(nextitem)
                End If

                nextitem = New NetworkAddressIdentifier
                If nextitem IsNot Nothing Then
                    result.Add(nextitem)
                End If

                nextitem = New VolumeSerialSource
                If nextitem IsNot Nothing Then
                    result.Add(nextitem)
                End If

                nextitem = New SystemInfoSource
                If nextitem IsNot Nothing Then
                    result.Add(nextitem)
                End If

                nextitem = New WmiAdapterSource
                If nextitem IsNot Nothing Then
                    result.Add(nextitem)
                End If
            Catch ex As COMException
                ' A COMException with HRESULT &H800705AF is wrapped in the library's own exception
                ' type, with the original kept as the inner exception. Everything else is
                ' rethrown. A failure in any one source aborts the whole call, so no partial list
                ' is ever returned.
                If ex.ErrorCode = &H800705AF Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.WMIError800705AF, ex, Nothing)
                End If
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try

            Return result.ToArray
        End Function

        ''' <summary>
        ''' Allows setting the system IDs to use on the current system in addition to the built-in system IDs.
        ''' </summary>
        ''' <param name="AdditionalSystemIdentifiers"></param>
        ''' <param name="ReplaceExisting">If ReplaceExisting is true, then the standard system identifiers
        ''' are not used.</param>
        Public Sub AddSystemIdentifiers(AdditionalSystemIdentifiers() As ISystemIdentifier, Optional ReplaceExisting As Boolean = False)
            ' Passing Nothing leaves SystemIdentifiers untouched. That includes Nothing, in which
            ' case BuildLicenseXml and VerifyLicenseDocument later load the built-in list.
            If AdditionalSystemIdentifiers Is Nothing Then Return

            If ReplaceExisting Then
                ' An empty replacement list is rejected, because it would leave nothing to match a
                ' machine against. Without ReplaceExisting, an empty array simply yields the
                ' built-in identifiers alone.
                If AdditionalSystemIdentifiers.Length < 1 Then

                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadSystemID2)

                Else
                    ' The caller's array is copied into a new array, so replacing its slots later
                    ' does not change this list.
                    ReDim SystemIdentifiers(AdditionalSystemIdentifiers.Length - 1)
                    AdditionalSystemIdentifiers.CopyTo(SystemIdentifiers, 0)
                End If

            Else
                ' Built-in identifiers are gathered again here and can throw the WMI exception
                ' described in GetSystemIdentifiers.
                Dim BuiltIn = GetSystemIdentifiers()

                ' ReDim without Preserve discards any earlier list, so each call rebuilds from
                ' scratch rather than adding to previous additions. For example, five built-ins
                ' plus two extras give seven slots: built-ins at 0 to 4 and extras at 5 and 6.
                ReDim SystemIdentifiers(AdditionalSystemIdentifiers.Length + BuiltIn.Length - 1)
                BuiltIn.CopyTo(SystemIdentifiers, 0)
                AdditionalSystemIdentifiers.CopyTo(SystemIdentifiers, BuiltIn.Length)
            End If

        End Sub

        ''' <summary>
        ''' Replaces the existing system ID section of a machine license XML document with the
        ''' system identifiers in use.
        ''' </summary>
        ''' <param name="NewIdentifiers">Array of ISystemIdentifier objects to be added.</param>
        ''' <param name="Document">An XmlDocument object to be updated.</param>
        ''' <param name="ReplaceExisting">If true, the standard system identifiers are not used.</param>
        Public Sub WriteSystemIdentifiers(NewIdentifiers() As ISystemIdentifier, Document As XmlDocument, Optional ReplaceExisting As Boolean = False)
            ' The in-memory list is updated first, even when Document is Nothing. Later
            ' BuildLicenseXml and VerifyLicenseDocument calls on this instance therefore use it
            ' either way.
            AddSystemIdentifiers(NewIdentifiers, ReplaceExisting)

            If Document Is Nothing Then Return

            Dim NodeList As XmlNodeList = Document.GetElementsByTagName(StringTable.ajz(9531))

            ' Surplus matching elements are removed one at a time until at most one remains. The
            ' list is fetched again after each removal so the count reflects the current tree.
            While NodeList.Count > 1
                NodeList.Item(0).ParentNode.RemoveChild(NodeList.Item(0))
                NodeList = Document.GetElementsByTagName(StringTable.ajz(9531))
            End While
            Dim NewNode As XmlElement = CreateSystemIdentifiersElement(SystemIdentifiers, Document)
            ' A single remaining element is replaced where it stands, which keeps its position.
            ' Otherwise the new element is appended under the first element with the other tag. If
            ' that element is also absent, the new block is not inserted at all.
            If NodeList.Count = 1 Then
                NodeList.Item(0).ParentNode.ReplaceChild(NewNode, NodeList.Item(0))
            Else
                Dim Node As XmlElement = TryCast(Document.GetElementsByTagName(StringTable.ajz(9513)).Item(0), XmlElement)
                If Node IsNot Nothing Then
                    Node.AppendChild(NewNode)
                End If
            End If
        End Sub

        Public Function SerializeValidators() As String
            ' Returns Nothing until a list exists, that is before AddSystemIdentifiers,
            ' BuildLicenseXml or VerifyLicenseDocument has set one.
            If SystemIdentifiers Is Nothing Then
                Return Nothing
            End If

            Dim ht As New Hashtable
            ' Only ISystemIdentifier2 entries contribute validators. When two identifiers share a
            ' key, the one earlier in SystemIdentifiers wins, because later duplicates are
            ' skipped.
            For Each sID As ISystemIdentifier In SystemIdentifiers
                If TypeOf sID Is ISystemIdentifier2 Then
                    Dim sid2 As ISystemIdentifier2 = CType(sID, ISystemIdentifier2)
                    ' Add all of the validators to the table
                    For Each vEntry As DictionaryEntry In sid2.Validators
                        If Not ht.ContainsKey(vEntry.Key) Then
                            ht.Add(vEntry.Key, vEntry.Value)
                        End If
                    Next
                End If
            Next

            Return DictionarySerializer.Serialize(ht)
        End Function
#End Region

        ''' <summary>
        ''' Construct the base loader given the system license manager.
        ''' </summary>
        ''' <param name="manager">The license manager.</param>
        Sub New(manager As MachineLicense, ApplicationName As String, Password As String, algorithm As BuiltInMatchAlgorithms,
                SubscriptionExpiration As Date)
            Context = manager
            AppName = ApplicationName
            AppPassword = Password
            ' Starting with Nothing defers loading the built-in identifiers until BuildLicenseXml
            ' or VerifyLicenseDocument needs them, unless AddSystemIdentifiers runs first. A
            ' SubscriptionExpiration of Date.MinValue means no subscription date is written.
            SystemIdentifiers = Nothing
            CreatedAt = Now
            MatchAlgorithm = algorithm
            SubscriptionEnd = SubscriptionExpiration
        End Sub

        ''' <summary>
        ''' CustomData defines any additional data that you want to distribute to the user
        ''' at the same time as distributing a license.
        ''' </summary>
        Public Property CustomData As StringDictionary
            Get
                Return CustomDataStore
            End Get
            Set(ByVal Value As StringDictionary)
                ' The setter stores the reference without copying it. VerifyLicenseDocument later
                ' adds certificate entries into this same dictionary, so a caller's dictionary set
                ' here changes during verification.
                CustomDataStore = Value
            End Set
        End Property

        ''' <summary>
        ''' A copy of the custom data.
        ''' </summary>
        Public ReadOnly Property CustomDataSnapshot As StringDictionary
            Get
                ' A new dictionary is built on every read, and an empty one is returned when
                ' nothing is stored, so callers never get Nothing and cannot alter the live store
                ' through it.
                If CustomDataStore IsNot Nothing Then
                    Dim newdict As New StringDictionary
                    For Each dataKey As String In CustomDataStore.Keys
                        newdict.Add(dataKey, CustomDataStore(dataKey))
                    Next
                    Return newdict
                End If
                Return New StringDictionary
            End Get
        End Property

        ''' <summary>
        ''' The number of days a demonstration copy may be used before expiring.
        ''' </summary>
        Public Property DemoExpiration As Integer
            Get
                Return DemoExpirationDays
            End Get
            Set(ByVal Value As Integer)
                ' Zero means BuildLicenseXml writes no demo expiry. For example, 30 sets the
                ' expiry 30 days after the creation time. A negative value puts the expiry before
                ' creation.
                DemoExpirationDays = Value
            End Set
        End Property

        Friend ReadOnly Property MatchMode As BuiltInMatchAlgorithms
            Get
                Return MatchAlgorithm
            End Get
        End Property

        ''' <summary>
        ''' Returns the number of days remaining in the subscription
        ''' </summary>
        ''' <returns>The number of days remaining (-1 if not specified)</returns>
        Friend ReadOnly Property SubscriptionDaysRemaining As Integer
            Get
                ' Assigned only by VerifyLicenseDocument, and only when the expiration check is
                ' not skipped and the certificate version is above 1. Otherwise it keeps its
                ' earlier value, which starts at -1.
                Return SubscriptionDays
            End Get
        End Property

        Friend Overridable Property SubscriptionExpiration As Date
            Get
                Return SubscriptionEnd
            End Get
            Set(value As Date)
                SubscriptionEnd = value
            End Set
        End Property

        ''' <summary>
        ''' Loads the stored subscription expiration date.
        ''' </summary>
        ''' <param name="Document"></param>
        ''' <param name="Password"></param>
        ''' <returns></returns>
        Protected Shared Function ParseCertificateDate(Document As XmlDocument, Password As String) As Date

            ' A missing document, a missing element and an empty element all give Date.MinValue.
            ' In VB, Nothing = "" is True, so an absent element takes the first branch. Decoding
            ' needs the same password used when the token was written, and decode errors propagate
            ' to the caller.
            If Document Is Nothing Then
                Return Date.MinValue
            End If

            Dim subscriptiondate As Date
            Try
                Dim subscription As String = GetElementText(Document, StringTable.ajz(9557))
                If subscription = "" Then
                    subscriptiondate = Date.MinValue
                Else
                    subscriptiondate = ProtectedDateCodec.FromToken(subscription, Password)
                End If
            Catch ex As Exception
                Throw ex
            End Try

            Return subscriptiondate
        End Function

        ''' <summary>
        ''' The result of validation
        ''' </summary>
        Public ReadOnly Property Status As ValidationStatus
            Get
                ' Written by VerifyLicenseDocument and, when reading the flag fails, by
                ' ValidateSignatureElement. Before any verification it holds the enum's default
                ' value.
                Return StatusValue
            End Get
        End Property

        Public ReadOnly Property IsDemo As Boolean
            Get
                Return DemoActive
            End Get
        End Property

        Public ReadOnly Property IsDemoExpired As Boolean
            Get
                Return DemoExpired
            End Get
        End Property

        Public ReadOnly Property IsVerified As Boolean
            Get
                Return VerifiedSuccess
            End Get
        End Property

        ''' <summary>
        ''' Returns the runtime key for this system.
        ''' </summary>
        ''' <returns>The runtime key.</returns>
        ''' <remarks>The runtime key is available only when the validation succeeded
        ''' or the demo license is valid.</remarks>
        Public ReadOnly Property RuntimeKey As String
            Get
                Dim guidkey As Guid
                ' A key is produced only for the two passing statuses. Every other status,
                ' including the enum default before verification, yields Nothing.
                Select Case StatusValue
                    Case ValidationStatus.ValidationSuccessful, ValidationStatus.DemoLicenseValid
                        ' A secret stored in the certificate takes priority. KeySecret of Nothing
                        ' compares equal to "" in VB, so a missing secret also falls through.
                        If KeySecret <> "" Then
                            Return StringTable.ajz(9586) & KeyCode & StringTable.ajz(9591) & KeySecret
                        End If

                        ' Generate a unique key to run from this system
                        guidkey = Guid.NewGuid()
                        ' A new GUID is generated on every read, so two reads give different keys.
                        ' The GUID bytes are encrypted with a key hashed from AppPassword and
                        ' Base64 encoded after the separator.
                        Return StringTable.ajz(9589) & guidkey.ToString & StringTable.ajz(9591) & Convert.ToBase64String(LicenseCrypto.EncryptBytes(guidkey.ToByteArray(),
                                            LicenseCrypto.HashKeyBytes(AppPassword), Nothing))
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Returns the days remaining in the demo.
        ''' </summary>
        Public ReadOnly Property DemoDaysRemaining As Integer
            Get
                ' TimeSpan.Days truncates, so 3 days and 20 hours remaining reports 3. The value
                ' is set only while a demo is active, unlocked and not yet expired.
                Return DemoDaysLeft
            End Get
        End Property

        ''' <summary>
        ''' Returns the installation date of this system license.
        ''' </summary>
        Public ReadOnly Property InstallationDate As Date
            Get
                ' Set by BuildLicenseXml to the creation time, or by VerifyLicenseDocument from
                ' the certificate's install or license date token.
                Return InstallationTime
            End Get
        End Property

        Public ReadOnly Property ProductKeyCode As String
            Get
                Return KeyCode
            End Get
        End Property

        ''' <summary>
        ''' Returns the collected diagnostic information as text.
        ''' </summary>
        Public ReadOnly Property DiagnosticLogText As String
            Get
                ' An empty string is returned when nothing has been logged on this instance. Each
                ' entry is followed by the separator string.
                If LogEntries Is Nothing Then Return ""
                Dim sb As New StringBuilder
                For Each Entry As DiagnosticLogEntry In LogEntries
                    sb.Append(Entry.ToString)
                    sb.Append(StringTable.ajz(9594))
                Next

                Return sb.ToString()
            End Get
        End Property

        Public ReadOnly Property DiagnosticLog As List(Of DiagnosticLogEntry)
            Get
                ' This returns the live list. VerifyLicenseDocument replaces it with a new list on
                ' each run, so a reference kept from an earlier run does not see later entries.
                Return LogEntries
            End Get
        End Property

        Public Shared Property LogLevel As SourceLevels
            Get
                ' Shared across all instances. Entries are filtered when they are logged, so
                ' raising the level afterwards does not recover messages that were dropped.
                Return LogLevelSetting
            End Get
            Set(value As SourceLevels)
                LogLevelSetting = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the expiration date of the current system license.
        ''' </summary>
        Public ReadOnly Property ExpirationDate As Date
            Get
                ' After verifying a full license this equals InstallationTime. After
                ' BuildLicenseXml it is the creation time, or the creation time plus the demo
                ' days.
                Return ExpirationTime
            End Get
        End Property

        ''' <summary>
        ''' Returns the certificate version.
        ''' </summary>
        Public ReadOnly Property CertificateVersion As Integer
            Get
                ' Set to 1 when a verified certificate has no version element, and to
                ' CertificateFormatVersion by BuildLicenseXml.
                Return CertVersion
            End Get
        End Property

        Public ReadOnly Property IsSignatureFlagged As Boolean
            Get
                ' Reflects the last read or write made by ValidateSignatureElement.
                ' BuildLicenseXml always leaves it False.
                Return SignatureFlag
            End Get
        End Property

        ''' <summary>
        ''' Returns the date on which the certificate was last updated.
        ''' </summary>
        Public ReadOnly Property CertificateUpdateDate As Date
            Get
                Return CertificateUpdated
            End Get
        End Property

#Region "Certificate creation"

        Public Function BuildLicenseXml() As XmlDocument
            ' Builds a new, unattached document whose children are written in this order: the
            ' application name, the format version, the system identifiers, custom data, three
            ' date tokens, optional demo expiry tokens, the license key and subscription date, and
            ' finally the flag element. As side effects it sets CertVersion, InstallationTime,
            ' ExpirationTime and, if unset, SystemIdentifiers.
            Dim doc As New XmlDocument

            ' Both values come from the local clock and may differ slightly. appclock2 drives the
            ' first two tokens, the install and expiry fields and the demo date. appclock feeds
            ' only the third date element.
            Dim appclock2 As Date = Now

            Dim appclock As Date = Now

            Dim MachineLicenseNode As XmlElement = doc.CreateElement(StringTable.ajz(9599))
            doc.AppendChild(MachineLicenseNode)

            Dim NowNode As XmlElement = doc.CreateElement(StringTable.ajz(9579))
            NowNode.AppendChild(doc.CreateElement(StringTable.ajz(9367)))
            NowNode.FirstChild.AppendChild(doc.CreateTextNode(AppName))
            MachineLicenseNode.AppendChild(NowNode)

            NowNode = doc.CreateElement(StringTable.ajz(9370))
            NowNode.AppendChild(doc.CreateTextNode(CertificateFormatVersion.ToString))
            MachineLicenseNode.AppendChild(NowNode)
            ' Updated here so the CertificateVersion property describes the document just built.
            CertVersion = CertificateFormatVersion

            ' The loaded built-in list is kept on the instance, so a later VerifyLicenseDocument
            ' on the same object compares against the same sources.
            If SystemIdentifiers Is Nothing Then
                SystemIdentifiers = GetSystemIdentifiers()
            End If

            MachineLicenseNode.AppendChild(CreateSystemIdentifiersElement(SystemIdentifiers, doc))

            If CustomDataStore IsNot Nothing Then
                Dim CustomDataNode As XmlElement = doc.CreateElement(StringTable.ajz(9359))
                ' StringDictionary stores keys in lower case, so keys are written lower-cased no
                ' matter how they were added.
                For Each dataKey As String In CustomDataStore.Keys
                    NowNode = doc.CreateElement(StringTable.ajz(9405))

                    Dim NameAttribute As XmlAttribute = doc.CreateAttribute(StringTable.ajz(9367))
                    ' EncodeName turns any text into legal XML name characters, for example "my
                    ' key" becomes "my_x0020_key". The value goes through the same encoding, and
                    ' VerifyLicenseDocument reverses both with DecodeName.
                    NameAttribute.Value = XmlConvert.EncodeName(dataKey)
                    NowNode.Attributes.Append(NameAttribute)

                    NowNode.AppendChild(doc.CreateTextNode(XmlConvert.EncodeName(CustomDataStore(dataKey))))

                    CustomDataNode.AppendChild(NowNode)
                Next
                MachineLicenseNode.AppendChild(CustomDataNode)
            End If

            NowNode = doc.CreateElement(StringTable.ajz(9376))
            ' Every date is stored as a token protected with AppPassword. A validator built with a
            ' different password cannot decode them, and the decode failure surfaces as
            ' InvalidCertificate.
            NowNode.AppendChild(doc.CreateTextNode(ProtectedDateCodec.ToBinaryToken(appclock2, AppPassword)))
            MachineLicenseNode.AppendChild(NowNode)
            NowNode = doc.CreateElement(StringTable.ajz(9431))
            NowNode.AppendChild(doc.CreateTextNode(ProtectedDateCodec.ToXmlToken(appclock2, AppPassword)))
            MachineLicenseNode.AppendChild(NowNode)
            NowNode = doc.CreateElement(StringTable.ajz(9413))
            NowNode.AppendChild(doc.CreateTextNode(ProtectedDateCodec.ToXmlToken(appclock, AppPassword)))
            MachineLicenseNode.AppendChild(NowNode)
            InstallationTime = appclock2
            ExpirationTime = appclock2

            ' Demo elements are written only for a nonzero day count. For example, creation at
            ' 10:00 with 14 days gives an expiry 14 days later at 10:00, stored in both the binary
            ' and the XML token form.
            If DemoExpirationDays <> 0 Then
                NowNode = doc.CreateElement(StringTable.ajz(9466))
                Dim DemoTime As Date = appclock2.AddDays(DemoExpirationDays) ' refer to install time
                ExpirationTime = DemoTime

                NowNode.AppendChild(doc.CreateTextNode(ProtectedDateCodec.ToBinaryToken(DemoTime, AppPassword)))
                MachineLicenseNode.AppendChild(NowNode)

                NowNode = doc.CreateElement(StringTable.ajz(9451))
                NowNode.AppendChild(doc.CreateTextNode(ProtectedDateCodec.ToXmlToken(DemoTime, AppPassword)))
                MachineLicenseNode.AppendChild(NowNode)

            End If

            ' Without Context, neither the license key nor a subscription date is written, even if
            ' SubscriptionEnd was set.
            If Context IsNot Nothing Then
                NowNode = doc.CreateElement(StringTable.ajz(9243))
                NowNode.AppendChild(doc.CreateTextNode(Context.LicenseKey))
                MachineLicenseNode.AppendChild(NowNode)

                ' Add subscription data if set
                If SubscriptionEnd <> Date.MinValue Then
                    NowNode = doc.CreateElement(StringTable.ajz(9216))
                    NowNode.AppendChild(doc.CreateTextNode(ProtectedDateCodec.ToXmlToken(SubscriptionEnd, AppPassword)))
                    MachineLicenseNode.AppendChild(NowNode)
                End If
            End If

            ' Write mode with the flag False: this appends an encrypted False flag element to the
            ' root and sets SignatureFlag to False.
            ValidateSignatureElement(doc, MachineLicenseNode, True, False)

            Return doc
        End Function

        ''' <summary>
        ''' Gets the text content of the first element with the given tag.
        ''' </summary>
        ''' <param name="ele">The XML element to load from.</param>
        ''' <param name="datatag">The data tag to obtain content from.</param>
        ''' <returns>The text, or Nothing if not found.</returns>
        Protected Shared Function GetElementText(ByVal ele As XmlElement, ByVal datatag As String) As String
            Try
                ' Searches all descendants and uses only the first match. Nothing is returned when
                ' the tag is missing, when its first child is not a text node (the cast fails), or
                ' when the element is empty (FirstChild is Nothing). Callers test the result with
                ' = "", which in VB also matches Nothing.
                Dim tagnode As XmlNodeList = ele.GetElementsByTagName(datatag)
                If tagnode Is Nothing Or tagnode.Count = 0 Then
                    Return Nothing
                End If
                Dim textnode As XmlText = CType(CType(tagnode.Item(0), XmlElement).FirstChild, XmlText)
                Return textnode.Value
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Protected Friend Shared Function GetElementText(ByVal doc As XmlDocument, ByVal datatag As String) As String
            Try
                ' When no license element is found, the Nothing result makes the lookup below
                ' throw inside the Try, so the method returns Nothing.
                Dim MachineLicenseNode As XmlElement = FindLicenseElement(doc)

                Dim tagnode As XmlNodeList = MachineLicenseNode.GetElementsByTagName(datatag)
                If tagnode Is Nothing Or tagnode.Count = 0 Then
                    Return Nothing
                End If
                Dim textnode As XmlText = CType(CType(tagnode.Item(0), XmlElement).FirstChild, XmlText)
                Return textnode.Value
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#End Region

#Region "Runtime Verification common code"
        ''' <summary>
        ''' Do a complete verification of the certificate.
        ''' </summary>
        ''' <param name="cert">The certificate document.</param>
        ''' <returns>The verified license element, or Nothing on failure.</returns>
        Protected Friend Function VerifyLicenseDocument(cert As XmlDocument, appId As String, verify As VerificationModes,
                                      Nonetswitch As Boolean, TimeTestOption As TimeServerOptions) As XmlElement
            ' Works through the certificate in order: signature, application name, version,
            ' full-license marker, current time, demo and install dates, identifier sanity checks,
            ' machine match, subscription and flag, runtime key, then custom data. It returns the
            ' license element on success. On failure it returns Nothing, with StatusValue naming
            ' the step that failed.
            Dim coretree As XmlElement = Nothing
            Dim recurrentnodes As XmlNodeList = Nothing

            ' A new log list and cleared flags keep results from an earlier run out of this one.
            ' Fields such as ExpirationTime, KeyCode and SubscriptionDays keep their old values
            ' until a later step overwrites them.
            LogEntries = New List(Of DiagnosticLogEntry)

            ' The status starts as success and is lowered by whichever step fails. Reaching the
            ' end without a failure leaves ValidationSuccessful.
            StatusValue = ValidationStatus.ValidationSuccessful

            DemoActive = False
            DemoExpired = False
            VerifiedSuccess = False

            Log(StringTable.ajz(9277) & Now.ToString, TraceLevel.Verbose)

            ' VerifyDocument returns the signed license element through the ByRef coretree
            ' argument.
            Dim resultcode As RsaLicenseCrypto.VerifyDocResults = RsaLicenseCrypto.VerifyDocument(appId, cert, coretree)
            Log(StringTable.ajz(9298) & resultcode.ToString, TraceLevel.Info)

            If coretree Is Nothing Then
                Log(StringTable.ajz(9287), TraceLevel.Warning)
            End If

            ' A bad signature stops verification at once. A missing signature continues with the
            ' element found by tag name, while VerifiedSuccess stays False. If no such element
            ' exists, Item(0) yields Nothing, and the failure shows up at the application check
            ' below. Result codes not listed here continue with whatever tree VerifyDocument
            ' produced.
            Select Case resultcode
                Case RsaLicenseCrypto.VerifyDocResults.SignatureVerificationFailure
                    StatusValue = ValidationStatus.SignatureVerificationError
                    Return Nothing
                Case RsaLicenseCrypto.VerifyDocResults.MissingSignature
                    Try
                        coretree = CType(cert.GetElementsByTagName(StringTable.ajz(9334)).Item(0), XmlElement)
                    Catch ex As Exception
                        Log(StringTable.ajz(9314), TraceLevel.Warning)
                        StatusValue = ValidationStatus.InvalidCertificate
                        Return Nothing
                    End Try
                Case RsaLicenseCrypto.VerifyDocResults.Success
                    VerifiedSuccess = True
            End Select

            ' Check if the application ID is correct
            Dim treehash As XmlElement
            Dim licappid As String
            Try
                ' A certificate for another application, one with no name element, or a Nothing
                ' coretree (which throws here) all end with MissingOrIncorrectApplication.
                treehash = CType(coretree.GetElementsByTagName(StringTable.ajz(9150)).Item(0), XmlElement)

                licappid = GetElementText(treehash, StringTable.ajz(9130))

                If licappid <> AppName Then
                    Log(StringTable.ajz(9133) & licappid & StringTable.ajz(9155) & AppName, TraceLevel.Warning)
                    StatusValue = ValidationStatus.MissingOrIncorrectApplication
                    Return Nothing ' not the right application for this machine license
                End If

            Catch ex As Exception
                Log(StringTable.ajz(9213) & ex.Message, ex, TraceLevel.Warning)
                StatusValue = ValidationStatus.MissingOrIncorrectApplication
                Return Nothing
            End Try

            ' Get the certificate version
            Try
                ' A missing version element counts as version 1. Non-numeric text makes CInt
                ' throw, and that gives InvalidCertificate.
                Dim versionnode As XmlNodeList = coretree.GetElementsByTagName(StringTable.ajz(8966))
                If versionnode Is Nothing OrElse versionnode.Count = 0 Then
                    ' If no version code, assume the original
                    CertVersion = 1
                Else
                    CertVersion = CInt(versionnode.Item(0).FirstChild.Value)
                End If
            Catch ex As Exception
                Log(StringTable.ajz(9019), ex, TraceLevel.Warning)
                StatusValue = ValidationStatus.InvalidCertificate
                Return Nothing
            End Try

            Dim fullLicenseNode As XmlElement = Nothing

            Try
                ' The presence of this element decides between a full license and a demo. It also
                ' decides how a network time failure is handled below. Lookup errors are ignored
                ' and leave the node as Nothing.
                recurrentnodes = coretree.GetElementsByTagName(StringTable.ajz(9027))
                If recurrentnodes IsNot Nothing AndAlso recurrentnodes.Count > 0 Then
                    fullLicenseNode = CType(recurrentnodes.Item(0), XmlElement)
                End If
            Catch
            End Try

            ' Get the current time; the network time is requested only once per session.
            Dim currentTime As Date
            ' The time source is chosen in this order: a cached network time, then the local clock
            ' if time servers are disabled, then a network request. With Nonetswitch False, one
            ' request is made with arguments 200 and 1, and failure falls back to the local clock.
            ' With Nonetswitch True, a demo certificate gets a second request with 500 and 5, and
            ' if that fails too it ends with DemoNoInternetDate. A full license uses the local
            ' clock instead.
            If HasCachedTime Then
                currentTime = CachedNetworkTime
            ElseIf TimeTestOption = TimeServerOptions.Disable Then
                currentTime = Now
            Else
                If Not Nonetswitch Then
                    Dim cli As New NetworkTimeClient
                    Try
                        currentTime = cli.GetTime(200, 1)
                        CachedNetworkTime = currentTime
                        HasCachedTime = True
                    Catch ex As Exception
                        Log(StringTable.ajz(9032), ex, TraceLevel.Warning)
                        currentTime = Now
                    End Try
                Else
                    Dim cli As New NetworkTimeClient
                    Try
                        currentTime = cli.GetTime(150)
                        CachedNetworkTime = currentTime
                        HasCachedTime = True
                    Catch ex As Exception
                        Log(StringTable.ajz(8855), ex, TraceLevel.Warning)
                        If fullLicenseNode Is Nothing Then
                            Try
                                currentTime = cli.GetTime(500, 5)
                                CachedNetworkTime = currentTime
                                HasCachedTime = True
                            Catch ex2 As Exception
                                Log(StringTable.ajz(8894), ex2, TraceLevel.Warning)
                                StatusValue = ValidationStatus.DemoNoInternetDate
                                Return Nothing
                            End Try
                        Else
                            currentTime = Now
                        End If
                    End Try
                End If
            End If

            Try
                Log(StringTable.ajz(8901), TraceLevel.Verbose)

                ' With no demo start date, a full-license element is required, otherwise the
                ' certificate is invalid. When both exist, the certificate is treated as a full
                ' license and the demo dates are ignored.
                Dim demoStart As String = GetElementText(coretree, StringTable.ajz(8937))
                Dim demoEnd As String = GetElementText(coretree, StringTable.ajz(8730))

                If demoStart = "" Then
                    If fullLicenseNode Is Nothing Then
                        Log(StringTable.ajz(8714), TraceLevel.Warning)
                        StatusValue = ValidationStatus.InvalidCertificate
                        Return Nothing
                    End If
                Else
                    If fullLicenseNode Is Nothing Then
                        DemoActive = True
                    End If
                End If

                Dim licensedate As String = GetElementText(coretree, StringTable.ajz(8786))
                Dim installdate As String = GetElementText(coretree, StringTable.ajz(8769))

                ' Only a missing license date is fatal. The install date falls back to the license
                ' date when it is absent or empty.
                If licensedate Is Nothing Then
                    Log(StringTable.ajz(8823), TraceLevel.Warning)
                    StatusValue = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If

                If installdate <> "" Then
                    InstallationTime = ProtectedDateCodec.FromToken(installdate, AppPassword)
                Else
                    InstallationTime = ProtectedDateCodec.FromToken(licensedate, AppPassword)
                End If

                Log(StringTable.ajz(8594), TraceLevel.Verbose)

                Dim updatedate As String = GetElementText(coretree, StringTable.ajz(8628))
                ' The update date is optional. Its absence resets CertificateUpdated to
                ' Date.MinValue rather than keeping the previous certificate's value.
                If updatedate <> "" Then
                    CertificateUpdated = ProtectedDateCodec.FromToken(updatedate, AppPassword)
                Else
                    CertificateUpdated = Date.MinValue
                End If

                Log(StringTable.ajz(8617), TraceLevel.Verbose)

                ' A demo's expiry comes from the demo end token, or from the start token when
                ' there is no end token. For example, an expiry 10.5 days after currentTime passes
                ' and sets DemoDaysLeft to 10. An expiry already in the past returns DemoExpired.
                If DemoActive Then
                    ' trial version
                    If demoEnd <> "" Then
                        ExpirationTime = ProtectedDateCodec.FromToken(demoEnd, AppPassword)
                    Else
                        ExpirationTime = ProtectedDateCodec.FromToken(demoStart, AppPassword)
                    End If

                    If currentTime > ExpirationTime OrElse DemoLocked Then
                        StatusValue = ValidationStatus.DemoExpired
                        DemoExpired = True
                        Return Nothing
                    End If

                    If Not DemoLocked Then
                        DemoDaysLeft = ExpirationTime.Subtract(currentTime).Days
                    End If
                Else
                    ' A full license reports its install time as its expiration date.
                    ExpirationTime = InstallationTime
                End If

                Log(StringTable.ajz(8653), TraceLevel.Verbose)

                ' Now find out which systems can use it.
                Dim newparams() As SystemIdentifierInfo = ParseSystemIdentifiers(coretree)

                ' examine all the data to detect tampering
                For Each test As SystemIdentifierInfo In newparams
                    ' Each stored pair must have a value of at most 64 characters and a name of at
                    ' most 50, and both must match their patterns. The name pattern is always the
                    ' same table entry as the legacy value pattern. UseLegacyPatterns changes only
                    ' the value pattern.
                    Dim ipregex As Regex
                    If UseLegacyPatterns Then
                        ipregex = New Regex(StringTable.ajz(8679))
                    Else
                        ipregex = New Regex(StringTable.ajz(8471))
                    End If
                    Dim regexName As New Regex(StringTable.ajz(8679))

                    If test.Value.Length > 64 OrElse test.Name.Length > 50 Then
                        Log(StringTable.ajz(8448), TraceLevel.Warning)
                        StatusValue = ValidationStatus.InvalidCertificate
                        Return Nothing
                    End If

                    If (Not regexName.IsMatch(test.Name)) OrElse (Not ipregex.IsMatch(test.Value)) Then
                        Log(StringTable.ajz(8486), TraceLevel.Warning)
                        StatusValue = ValidationStatus.InvalidCertificate
                        Return Nothing
                    End If
                Next
                Log(StringTable.ajz(8561), TraceLevel.Verbose)

                ' Verify the current system identifiers unless the mode disables it
                If (verify And VerificationModes.NoSystemVerification) = 0 Then
                    If SystemIdentifiers Is Nothing Then
                        SystemIdentifiers = GetSystemIdentifiers()
                    End If

                    ' When the first local identifier carries the name from this table entry, no
                    ' machine comparison is made. Otherwise the flattened local pairs are matched
                    ' against the certificate's pairs using MatchAlgorithm, and a mismatch gives
                    ' IncorrectSystem.
                    If SystemIdentifiers(0).Name <> StringTable.ajz(8349) Then
                        Dim matchIDs() As SystemIdentifierInfo = ToSystemIdentifierInfos(SystemIdentifiers)
                        If Not SystemMatch.CheckInstallationMatch(AppName,
                                matchIDs, newparams,
                                MatchAlgorithm,
                                DataEntryTypes.NoEntry) Then
                            StatusValue = ValidationStatus.IncorrectSystem
                            Return Nothing
                        End If
                    End If
                End If

                If (verify And VerificationModes.SkipExpirationDisableCheck) = 0 Then

                    Log(StringTable.ajz(8334), TraceLevel.Verbose)

                    ' Version 1 certificates carry no subscription data, so SubscriptionDays keeps
                    ' its previous value for them. A date that cannot be decoded is treated as no
                    ' date and gives -1.
                    If CertVersion > 1 Then
                        Dim disablingDate As Date

                        Try
                            ' This reads the whole document through FindLicenseElement, not the
                            ' coretree element, so the first matching element anywhere in the
                            ' license element is used.
                            disablingDate = ParseCertificateDate(cert, AppPassword)
                        Catch ex As Exception
                            Log(StringTable.ajz(8410), ex, TraceLevel.Warning)
                            disablingDate = Date.MinValue
                        End Try
                        If disablingDate <> Date.MinValue Then
                            If disablingDate < currentTime Then
                                SubscriptionDays = 0
                            Else
                                ' CInt rounds to the nearest whole number and sends halves to the
                                ' even number. For example, 10.6 days gives 11, and 10.5 gives 10.
                                SubscriptionDays = CInt(disablingDate.Subtract(currentTime).TotalDays)
                            End If
                        Else
                            SubscriptionDays = -1
                        End If
                    End If

                    ' Read mode updates SignatureFlag, and the return value is not used. If
                    ' reading fails, StatusValue becomes InvalidCertificate, yet this method
                    ' continues and still returns the tree.
                    ValidateSignatureElement(cert, coretree, False, False)
                End If

                Log(StringTable.ajz(8430), TraceLevel.Verbose)

                ' Runtime key section
                Dim infoNode As XmlElement = CType(coretree.GetElementsByTagName(StringTable.ajz(8244)).Item(0), XmlElement)
                KeyCode = GetElementText(infoNode, StringTable.ajz(8233))
                KeySecret = GetElementText(infoNode, StringTable.ajz(8236))

                Log(StringTable.ajz(8281), TraceLevel.Verbose)

                ' Custom data is read only when exactly one block exists. A non-element child
                ' throws on the cast and gives InvalidCertificate.
                Dim itemEnumerator As XmlNodeList = coretree.GetElementsByTagName(StringTable.ajz(8291))
                If itemEnumerator IsNot Nothing AndAlso itemEnumerator.Count = 1 Then
                    For Each Item As XmlElement In itemEnumerator(0).ChildNodes
                        Dim Customer As String = XmlConvert.DecodeName(Item.Attributes(StringTable.ajz(9130)).Value)
                        Dim CustomerValue As String = XmlConvert.DecodeName(Item.FirstChild.Value)

                        If CustomDataStore Is Nothing Then
                            CustomDataStore = New StringDictionary
                        End If
                        ' Existing entries, including any the caller set through CustomData, win
                        ' over certificate values. StringDictionary ignores case, so "Key" and
                        ' "key" count as duplicates.
                        If Not CustomDataStore.ContainsKey(Customer) Then
                            ' Only include the first for duplicates
                            CustomDataStore.Add(Customer, CustomerValue)
                        End If
                    Next
                End If

                Return coretree

            Catch ex As Exception
                ' Any unexpected failure in the date, identifier, runtime key or custom data steps
                ' ends here. The message and stack trace are logged and the certificate is
                ' reported as invalid.
                Log(StringTable.ajz(16273), ex, TraceLevel.Warning)
                Log(StringTable.ajz(16305) & ex.StackTrace, TraceLevel.Warning)
                StatusValue = ValidationStatus.InvalidCertificate
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Reads or writes the signature flag element of the certificate.
        ''' </summary>
        ''' <param name="Document"></param>
        ''' <param name="AppElement"></param>
        ''' <param name="enable">If true, the flag element is written; otherwise the existing flag is read.</param>
        ''' <param name="flag">The flag value to write.</param>
        ''' <returns>The state of the flag.</returns>
        Protected Friend Function ValidateSignatureElement(Document As XmlDocument, AppElement As XmlElement, enable As Boolean, flag As Boolean) _
            As Boolean
            ' Searches all descendants of AppElement. In read mode a missing element means False.
            ' In write mode a missing element is created with the encrypted flag and an existing
            ' one has its first child replaced. Any decoding or structure failure is logged, sets
            ' InvalidCertificate and returns False.
            Dim FlagNodeList As XmlNodeList = AppElement.GetElementsByTagName(StringTable.ajz(16297))
            Dim flagnode As XmlNode

            If FlagNodeList Is Nothing OrElse FlagNodeList.Count = 0 Then
                If Not enable Then
                    SignatureFlag = False
                    Return False
                End If

                flagnode = Document.CreateElement(StringTable.ajz(16297))
                flagnode.AppendChild(WriteHardLock(Document, flag))
                AppElement.AppendChild(flagnode)

                SignatureFlag = flag
                Return flag
            End If

            flagnode = FlagNodeList.Item(0)
            Try
                If Not enable Then
                    Dim contents As String = flagnode.FirstChild.Value
                    Dim decoded As Byte() = LicenseCrypto.DecryptBytes(Convert.FromBase64String(contents), LicenseCrypto.HashKeyBytes(AppPassword), Nothing)

                    ' Only the first decrypted byte carries the state. The remaining bytes are
                    ' random filler written by WriteHardLock.
                    If decoded(0) <> 0 Then
                        SignatureFlag = True
                        Return True
                    End If
                    SignatureFlag = False
                    Return False
                End If

                flagnode.ReplaceChild(WriteHardLock(Document, flag), flagnode.FirstChild)
                SignatureFlag = flag
                Return flag
            Catch ex As Exception
                Log(StringTable.ajz(16302), ex, TraceLevel.Warning)
                StatusValue = ValidationStatus.InvalidCertificate
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes out a flag element content with the specified state
        ''' </summary>
        ''' <param name="doc"></param>
        ''' <param name="Enable"></param>
        ''' <returns></returns>
        Private Function WriteHardLock(ByVal doc As XmlDocument, ByVal Enable As Boolean) As XmlNode
            ' Sixteen random bytes are used with the state in byte 0. CByte(True) gives 255 and
            ' CByte(False) gives 0. The random filler makes two writes of the same state produce
            ' different ciphertext, and ValidateSignatureElement decrypts with the same
            ' AppPassword-derived key.
            Dim encode(15) As Byte

            Dim coder As New Random

            coder.NextBytes(encode)
            encode(0) = CByte(Enable)  ' first byte determines enable state

            ' The encryption makes the content hard to hand-edit.
            Return doc.CreateTextNode(Convert.ToBase64String(LicenseCrypto.EncryptBytes(encode, LicenseCrypto.HashKeyBytes(AppPassword), Nothing)))

        End Function

        ''' <summary>
        ''' Returns the location of the XmlElement within the document that
        ''' contains the certificate.
        ''' </summary>
        ''' <param name="Document">The XmlDocument to analyze</param>
        ''' <returns>The XmlElement or Nothing if it cannot be located.</returns>
        Public Shared Function FindLicenseElement(Document As XmlDocument) As XmlElement
            If Document Is Nothing Then Return Nothing

            ' The primary tag is tried first, and its first occurrence is returned. Otherwise the
            ' method scans elements of the second tag for one whose named attribute has the
            ' required value. If neither is found, the result is Nothing.
            Dim NodeList As XmlNodeList = Document.GetElementsByTagName(StringTable.ajz(16320))
            If NodeList IsNot Nothing AndAlso NodeList.Count <> 0 Then
                Return TryCast(NodeList.Item(0), XmlElement)
            End If

            NodeList = Document.GetElementsByTagName(StringTable.ajz(16332))
            If NodeList Is Nothing OrElse NodeList.Count = 0 Then
                Return Nothing
            End If

            For Each node As XmlNode In NodeList
                Dim att As XmlAttribute = node.Attributes(StringTable.ajz(16373))
                If att IsNot Nothing AndAlso att.Value = StringTable.ajz(16378) Then
                    Return TryCast(node, XmlElement)
                End If
            Next

            Return Nothing

        End Function

#End Region

#Region "Diagnostic routines"

        Protected Sub Log(message As String, level As TraceLevel)
            ' Convenience overload with no exception attached.
            Log(message, Nothing, level)
        End Sub

        Protected Sub Log(message As String, ex As Exception, level As TraceLevel)
            Try
                ' The list is created on demand, so messages logged before any verification are
                ' still kept. VerifyLicenseDocument replaces the list with a new one at its start.
                If LogEntries Is Nothing Then
                    LogEntries = New List(Of DiagnosticLogEntry)
                End If

                If CInt(LogLevelSetting) >= CInt(level) Then
                    Dim sb As New StringBuilder
                    ' The incoming message serves as the lookup input for localization, and the
                    ' localized text is what gets recorded.
                    Dim locmessage As String = MachineLicenseException.GetLocalizedString(message)

                    message = locmessage
                    sb.Append(message)
                    sb.Append(StringTable.ajz(16356))
                    If ex IsNot Nothing Then
                        sb.Append(StringTable.ajz(16361) & ex.Message)
                        sb.Append(StringTable.ajz(16356))

                        ' Only one level of inner exception is recorded. Deeper causes are not
                        ' included.
                        If ex.InnerException IsNot Nothing Then
                            sb.Append(StringTable.ajz(16365) & ex.InnerException.Message)
                            sb.Append(StringTable.ajz(16356))
                        End If
                    End If

                    LogEntries.Add(New DiagnosticLogEntry(sb.ToString))
                End If
            Catch
            End Try
        End Sub
#End Region
    End Class
End Namespace
