Imports System.ComponentModel
Imports System.IO
Imports Ralnorix.MachineLicense40

''' <summary>
''' The licensing library, called as its callers call it. The add-in's own licence
''' settings make the ClientLicense; the licence server is the stand-in on 127.0.0.1:8731.
''' </summary>
Public Class LibraryTests

    Friend Shared Function AddInLicense() As ClientLicense
        ' The settings come from the add-in's own embedded resource, so these tests use the same
        ' application name and server list as the add-in; each call builds a new ClientLicense.
        Dim settings = GetType(CrystalClearEssentials2.Plugin).Assembly.GetManifestResourceStream("CrystalClearEssentials2.LicenseSettings.resources")
        Return New ClientLicense(New System.Resources.Extensions.DeserializingResourceReader(settings))
    End Function

    <Test>
    Public Sub SettingsFromTheResourceAndBadValues()
        Dim cl = AddInLicense()
        Assert.That(cl.ApplicationName, [Is].EqualTo("CrystalClearEssentials2"))
        Assert.That(cl.LicenseServers, [Is].EqualTo({"http://127.0.0.1:8731/Activator.asmx"}))
        ' An empty first argument is refused as soon as the object is built.
        Assert.Throws(Of ArgumentException)(Function() New ClientLicense("", "pw", "key"))
        ' The setters check their values, and each of these out-of-range values is refused with an
        ' exception.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() cl.DemoExpiration = 400)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() cl.SubscriptionExpiration = -2)
        Assert.Throws(Of ArgumentException)(Sub() cl.DefaultMatchAlgorithm = 3)
        ' A dictionary whose second value is a three-byte array; the constructor fails on it and
        ' reports FileResourceError in a MachineLicenseException, not the error of the value
        ' itself.
        Dim broken As New Collections.Hashtable From {{"S20713", "App"}, {"S20709", New Byte() {1, 2, 3}}}
        Dim ex = Assert.Throws(Of MachineLicenseException)(Function() New ClientLicense(New DictionaryReader(broken)))
        Assert.That(ex.ExceptionType, [Is].EqualTo(MachineLicenseException.MachineLicenseExceptionTypes.FileResourceError))
    End Sub

    ''' <summary>Settings in a plain dictionary, as a caller's own resource reader hands them in.</summary>
    Private Class DictionaryReader
        Implements Resources.IResourceReader
        ''' <summary>
        ''' The dictionary is handed through as it stands, and Close and Dispose have nothing to
        ''' release.
        ''' </summary>
        Private ReadOnly values As IDictionary
        Public Sub New(ByVal values As IDictionary)
            Me.values = values
        End Sub
        Public Function GetEnumerator() As IDictionaryEnumerator Implements Resources.IResourceReader.GetEnumerator
            Return values.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return values.GetEnumerator()
        End Function
        Public Sub Close() Implements Resources.IResourceReader.Close
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Empty, five groups, an underscore separator, a letter I, lower case, a letter as the last
    ''' group, and finally a code of the expected shape that is still refused: shape alone does not
    ''' make a code valid.
    ''' </summary>
    <TestCase("")>
    <TestCase("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2")>
    <TestCase("ABCDE_FGHJK-LMNPQ-RSTUV-WXYZ2-3")>
    <TestCase("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZI-3")>
    <TestCase("abcde-fghjk-lmnpq-rstuv-wxyz2-3")>
    <TestCase("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2-A")>
    <TestCase("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2-3")>
    Public Sub CodesThatAreNotValidAreRefused(ByVal code As String)
        Dim cl = AddInLicense()
        Assert.That(cl.VerifyInstallationCode(code), [Is].False)
        ' InstallLicense gives the same refusal as the local check and reports it as InvalidCode.
        Assert.That(cl.InstallLicense(code, InstallationModes.SyncActivationRequired), [Is].EqualTo(InstallErrorResults.InvalidCode))
    End Sub

    <Test>
    Public Sub TheServerRefusesActivationAndFaultsTheRest()
        Dim caller As New ActivationCaller With {.Url = "http://127.0.0.1:8731/Activator.asmx"}
        ' The result starts as Success, so reading InvalidCode afterwards proves that the call
        ' wrote it.
        Dim result As SigningResults = SigningResults.Success
        Assert.That(caller.Activate("CrystalClearEssentials2", {1, 2}, {3}, result), [Is].Null)
        Assert.That(result, [Is].EqualTo(SigningResults.InvalidCode))
        Assert.Catch(Of System.Web.Services.Protocols.SoapException)(Sub() caller.LatestUpdate(Guid.NewGuid.ToString))
        ' With no certificate the library does not call the server at all.
        Dim cl = AddInLicense()
        Assert.That(cl.UpdateLicense(False), [Is].EqualTo(InstallErrorResults.InvalidCertificate))
        ' Date.MinValue is what comes back when no update has ever been recorded.
        Assert.That(cl.LastUpdateDate(), [Is].EqualTo(Date.MinValue))
    End Sub

    <Test>
    Public Sub RuntimeKeysNeedAVerifiedLicence()
        Dim cl = AddInLicense()
        ' With no verified licence there is no runtime key, and every key, whether empty or not,
        ' is refused.
        Assert.That(cl.VerifyLicense(False), [Is].EqualTo(ValidationStatus.InvalidCertificate))
        Assert.That(cl.RuntimeKey, [Is].Null.Or.Empty)
        Assert.That(cl.VerifyRuntimeKey(""), [Is].False)
        Assert.That(cl.VerifyRuntimeKey("no key at all"), [Is].False)
    End Sub

    <Test>
    Public Sub ResultTextsAndExceptionMessages()
        Dim cl = AddInLicense()
        Assert.That(cl.GetResultDescription(InstallErrorResults.InvalidCode), [Is].EqualTo("The installation code is not valid."))
        Assert.That(cl.GetResultDescription(ValidationStatus.DemoExpired), [Is].EqualTo("The demo has expired."))
        ' An unknown plug-in result number gets the plug-in text, with the number itself at the
        ' end.
        Assert.That(cl.GetResultDescription(CType(10007, InstallErrorResults)), [Does].StartWith("The licence server's plug-in refused the request.").And.EndWith("10007"))
        ' A known message id such as "NoServers" is turned into its text, while any other string
        ' is kept as the message.
        Assert.That(New MachineLicenseException("NoServers").Message, [Is].EqualTo("No licence server is set."))
        Assert.That(New MachineLicenseException("not a key").Message, [Is].EqualTo("not a key"))
    End Sub

    <Test, Apartment(Threading.ApartmentState.STA)>
    Public Sub CodeEntryControlTakesACodeAndReportsIt()
        Using form As New Form, control As New CodeEntryControl
            form.Controls.Add(control)
            ' Showing the form creates the control's handles before any code is set.
            form.Show()
            ' A code set right after creation, and a second one right after it, are both taken.
            control.InstallCode = "ZZZZZ-FGHJK-LMNPQ-RSTUV-WXYZ2-3"
            Assert.That(control.InstallCode, [Is].EqualTo("ZZZZZ-FGHJK-LMNPQ-RSTUV-WXYZ2-3"))
            control.InstallCode = "ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2-3"
            Assert.That(control.InstallCode, [Is].EqualTo("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2-3"))
            ' Box text changed outside the keystroke path: the event sees the completed code.
            control.ClearText()
            Dim seen As String = Nothing
            AddHandler control.LicenseCodeEntered, Sub(sender, e) seen = control.InstallCode
            For Each box In {"1ABCD", "2ABCD", "3ABCD", "4ABCD", "5ABCD", "6"}
                ' The boxes are named txtEntry1 to txtEntry6, and each text starts with its box's
                ' digit; the event fires once the last box is filled and the code is complete.
                control.Controls("txtEntry" & box(0)).Text = box
            Next
            Assert.That(seen, [Is].EqualTo("1ABCD-2ABCD-3ABCD-4ABCD-5ABCD-6"))
            ' Setting a License clears the code to Nothing, and a following ClearText leaves it as
            ' Nothing.
            control.License = AddInLicense()
            Assert.That(control.InstallCode, [Is].Null)
            control.ClearText()
            Assert.That(control.InstallCode, [Is].Null)
        End Using
    End Sub

    <Test>
    Public Sub DictionariesSurviveBothSerializers()
        ' Two strings, an object of a type from this test assembly, and a Nothing value; both
        ' round trips must keep all four keys, including the one whose value is Nothing.
        Dim d As New Collections.Hashtable From {{"name", "alice"}, {"seats", "3"}, {"seat", New Seat With {.Number = 7}}, {"none", Nothing}}
        Dim fromXml = DictionarySerializer.Deserialize(DictionarySerializer.Serialize(d))
        Dim fromBinary = DictionarySerializer.BDeserialize(DictionarySerializer.BSerialize(d))
        For Each copy In {fromXml, fromBinary}
            Assert.That(copy.Count, [Is].EqualTo(4))
            Assert.That(copy("name"), [Is].EqualTo("alice"))
            Assert.That(copy("seats"), [Is].EqualTo("3"))
            Assert.That(CType(copy("seat"), Seat).Number, [Is].EqualTo(7))
            Assert.That(copy.Contains("none") AndAlso copy("none") Is Nothing)
        Next
    End Sub

    ''' <summary>A value of a type that lives in the caller's assembly.</summary>
    Public Class Seat
        Public Number As Integer
    End Class

    <Test>
    Public Sub TheListenerKeepsEntriesAndPullsThemByTime()
        ' The listener keeps entries from TraceData and from WriteLine alike, so the log has two
        ' entries, the first keeping its Warning type.
        Dim listener As New DLSTraceListener("test")
        Dim source As New TraceSource("job19", SourceLevels.All)
        source.Listeners.Add(listener)
        source.TraceData(TraceEventType.Warning, 0, New DiagnosticLogEntry("first"))
        listener.WriteLine("second")
        Dim log = listener.Logdata
        Assert.That(log.Count, [Is].EqualTo(2))
        Assert.That(log(0).EventType, [Is].EqualTo(TraceEventType.Warning))
        Dim now = Date.Now
        ' A window of a minute either side of now holds both entries; a window starting a minute
        ' ahead holds neither.
        Assert.That(DiagnosticLogEntry.PullLogData(now.AddMinutes(-1), now.AddMinutes(1), log).Root.Elements.Count, [Is].EqualTo(2))
        Assert.That(DiagnosticLogEntry.PullLogData(now.AddMinutes(1), now.AddMinutes(2), log).Root.Elements.Count, [Is].EqualTo(0))
        Assert.That(DiagnosticLogEntry.PullTextLogData(now.AddMinutes(-1), now.AddMinutes(1), log), [Does].Contain("first").And.Contain("second"))
    End Sub

    <TestCase("", "E3B0C44298FC1C149AFBF4C8996FB92427AE41E4649B934CA495991B7852B855")>
    <TestCase("abc", "BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD")>
    <TestCase("abcdbcdecdefdefgefghfghighijhijkijkljklmklmnlmnomnopnopq", "248D6A61D20638B8E5C026930C3E6039A33CE45964FF2167F6ECEDD419DB06C1")>
    Public Sub Sha256MatchesKnownDigests(ByVal text As String, ByVal digest As String)
        ' The input is ASCII bytes; BitConverter gives dashed upper-case hex, and the dashes are
        ' stripped to match the expected digests, the well-known SHA-256 values for these inputs.
        Dim hash = New si256managed().ComputeHash(System.Text.Encoding.ASCII.GetBytes(text))
        Assert.That(BitConverter.ToString(hash).Replace("-", ""), [Is].EqualTo(digest))
    End Sub

    <LicenseProvider(GetType(DlsProvider))>
    Public Class KeyedComponent
        Implements IDlsLicensedComponent
        ''' <summary>
        ''' Shared, so every instance gives and accepts the key that was last set.
        ''' </summary>
        Public Shared Key As String
        Public Function VerifyLicenseKey(ByVal LicenseKey As String) As Boolean Implements IDlsLicensedComponent.VerifyLicenseKey
            Return LicenseKey = Key
        End Function
        Public Function GetLicenseKey(ByVal UsageMode As LicenseUsageMode) As String Implements IDlsLicensedComponent.GetLicenseKey
            Return Key
        End Function
    End Class

    <Test>
    Public Sub DlsProviderLicensesAComponentByItsKey()
        KeyedComponent.Key = "component-key"
        ' The provider takes the component's key and has the component check it, so the licence
        ' carries "component-key"; with an empty key, validation throws LicenseException.
        Dim license = LicenseManager.Validate(GetType(KeyedComponent), New KeyedComponent)
        Assert.That(license.LicenseKey, [Is].EqualTo("component-key"))
        KeyedComponent.Key = ""
        Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(KeyedComponent), New KeyedComponent))
    End Sub

End Class
