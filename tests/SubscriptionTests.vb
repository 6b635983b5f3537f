Imports CrystalClearEssentials2
Imports Ralnorix.MachineLicense40

''' <summary>
''' The subscription dialog through Plugin.CheckSubscriptionStatus, and the certificate text
''' it shows.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SubscriptionTests

    Private Shared Function Info(ByVal f As Form) As String
        ' InfoLabel holds the certificate text that GetCertificateInfo builds.
        Return f.Controls("InfoLabel").Text
    End Function

    ''' <summary>Opens the dialog, enters each code in turn and returns the texts it showed.</summary>
    Private Shared Function Run(ByRef licensed As Boolean, ByVal ParamArray codes As String()) As List(Of String)
        Dim texts As New List(Of String)
        ' One code is entered per click on SerialButton, so n codes give n + 1 texts: the first is
        ' the text shown on opening, and one is added after each code.
        Dim pending As New Queue(Of String)(codes)
        ' Starts as True, so a False afterwards is what CheckSubscriptionStatus returned.
        Dim result As Boolean = True
        Dialogs.Handle(Sub() result = Plugin.CheckSubscriptionStatus(),
                       Sub(f)
                           If TypeOf f Is Subscription Then
                               texts.Add(Info(f))
                               While pending.Count > 0
                                   ' The click opens frmSerialNumber; the watcher hands that form
                                   ' to the branch below, which enters the next code from the
                                   ' queue and presses OK.
                                   CType(f.Controls("SerialButton"), Button).PerformClick()
                                   texts.Add(Info(f))
                               End While
                               f.Close()
                           ElseIf TypeOf f Is frmSerialNumber Then
                               f.Controls.Find("txtSerialNumber", True)(0).Text = pending.Dequeue()
                               CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                           Else
                               texts.Add("unexpected " & String.Join(" ", Dialogs.AllText(f)))
                               f.Close()
                           End If
                       End Sub)
        licensed = result
        Return texts
    End Function

    <Test>
    Public Sub DialogVerifiesAndRefusesTypedAndEmptyCodes()
        Dim licensed As Boolean
        Dim texts = Run(licensed, "ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2-3", "")
        Assert.That(licensed, [Is].False)
        Assert.That(texts.Count, [Is].EqualTo(3))
        ' A status other than Success adds a "Result:" line after a vbCrLf; here it is the
        ' invalid-certificate text.
        Assert.That(texts(0), [Is].EqualTo("Valid Certificate" & vbCrLf & "Result: The certificate is not valid."))
        Assert.That(texts(1), [Does].StartWith("The installation code is not valid."))
        Assert.That(texts(2), [Does].StartWith("The installation code is not valid."))
    End Sub

    ''' <summary>
    ''' A ClientLicense in a given state: the state the library reaches after a verification,
    ''' which no certificate here can give, is set on its fields.
    ''' </summary>
    Private Shared Function InState(ByVal licensed As Boolean, ByVal demo As Boolean, ByVal deferred As Boolean, ByVal disabled As Boolean, ByVal subscriptionDays As Integer) As ClientLicense
        ' The fields are set by reflection, and the demo days are always 12, which the demo cases
        ' expect.
        Dim cl As New ClientLicense
        For Each pair In {("_licensed", CObj(licensed)), ("_demoVersion", CObj(demo)), ("_deferredLicense", CObj(deferred)),
                          ("_keyDisabled", CObj(disabled)), ("_subscriptionDaysRemaining", CObj(subscriptionDays)), ("_demoDaysRemaining", CObj(12))}
            GetType(ClientLicense).GetField(pair.Item1, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(cl, pair.Item2)
        Next
        Return cl
    End Function

    <TestCase(False, False, False, False, False, -1, "Valid Certificate")>
    <TestCase(False, False, False, False, True, -1, "Valid Certificate|disabled")>
    <TestCase(False, True, False, False, False, -1, "Demo Certificate|Remaining Days:12")>
    <TestCase(False, True, True, False, False, -1, "Demo Certificate|Remaining Days:12|Deferred")>
    <TestCase(True, False, False, False, False, -1, "Not licensed")>
    <TestCase(True, False, True, False, False, -1, "Licensed Certificate")>
    <TestCase(True, False, True, True, False, -1, "Deferred Certificate @HighSecure")>
    <TestCase(True, False, True, False, False, 0, "Licensed Certificate|maintanence expired")>
    <TestCase(True, False, True, False, False, 30, "Licensed Certificate|Remaining Days:30 days")>
    Public Sub CertificateInfoDescribesEachState(ByVal licensed As Boolean, ByVal demo As Boolean, ByVal deferred As Boolean, ByVal highSecurity As Boolean, ByVal disabled As Boolean, ByVal days As Integer, ByVal expected As String)
        Dim cl = InState(licensed, demo, deferred, disabled, days)
        Assert.That(CertificateInfo.GetCertificateInfo(highSecurity, ValidationStatus.Success, cl), [Is].EqualTo(expected.Replace("|", cAspectBase.NewLineBreak)))
    End Sub

    <Test>
    Public Sub CertificateInfoAddsTheResultOnlyForOtherStatuses()
        Dim cl = InState(False, False, False, False, -1)
        ' TempSuccess, like Success, adds no Result line, while DemoExpired adds its description.
        Assert.That(CertificateInfo.GetCertificateInfo(False, ValidationStatus.TempSuccess, cl), [Is].EqualTo("Valid Certificate"))
        Assert.That(CertificateInfo.GetCertificateInfo(False, ValidationStatus.DemoExpired, cl), [Is].EqualTo("Valid Certificate" & vbCrLf & "Result: The demo has expired."))
    End Sub

End Class
