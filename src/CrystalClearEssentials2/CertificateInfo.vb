Imports Ralnorix.MachineLicense40

Namespace CrystalClearEssentials2
Public Class CertificateInfo


#Region "Copy and Paste Region, that works with MachineLicense UserInterface Dialog, Form Sidebar"

    ''' <summary>
    ''' Builds a text description of the certificate details
    ''' </summary>
    Public Shared Function GetCertificateInfo(ByVal IsHighSecurity As Boolean, ByVal vl As ValidationStatus, ByVal cl As ClientLicense) As String
        ' Every branch below appends a first line, so each later line begins with NewLineBreak and
        ' the text never ends with a break.
        Dim MachineLicenseDescription As New Text.StringBuilder
        ' Provide some license information.
        If cl.Licensed Then
            If cl.DeferredLicense Then
                If IsHighSecurity Then
                    MachineLicenseDescription.Append("Deferred Certificate @HighSecure")
                Else
                    MachineLicenseDescription.Append("Licensed Certificate")
                End If
            Else
                MachineLicenseDescription.Append("Not licensed")
            End If
        Else
            If cl.DemoVersion Then
                MachineLicenseDescription.Append("Demo Certificate")
                MachineLicenseDescription.Append(cAspectBase.NewLineBreak)
                ' No unit is added here, so 12 demo days gives "Remaining Days:12".
                MachineLicenseDescription.Append("Remaining Days:" & cl.DemoDaysRemaining.ToString & "")
                If cl.DeferredLicense Then
                    MachineLicenseDescription.Append(cAspectBase.NewLineBreak)
                    MachineLicenseDescription.Append("Deferred")
                End If
            Else
                MachineLicenseDescription.Append("Valid Certificate")
                ' KeyDisabled is checked only on the non-demo branch of an unlicensed client.
                If cl.KeyDisabled Then
                    MachineLicenseDescription.Append(cAspectBase.NewLineBreak)
                    MachineLicenseDescription.Append("disabled")
                End If
            End If
        End If

        ' Display subscription days remaining if there is an expiry date.
        If cl.SubscriptionDaysRemaining >= 0 Then
            ' A negative count adds nothing. Zero shows the expired line, and 30 gives "Remaining
            ' Days:30 days".
            MachineLicenseDescription.Append(cAspectBase.NewLineBreak)
            If cl.SubscriptionDaysRemaining = 0 Then
                MachineLicenseDescription.Append("maintanence expired")
            Else
                MachineLicenseDescription.Append("Remaining Days:" & cl.SubscriptionDaysRemaining & " " & "days")
            End If
        End If

        ' Show the validation result unless validation succeeded.
        Select Case vl
            ' Empty on purpose: Success and TempSuccess add nothing, and every other status adds a
            ' "Result:" line.
            Case ValidationStatus.Success, ValidationStatus.TempSuccess
            Case Else
                MachineLicenseDescription.Append(cAspectBase.NewLineBreak)
                MachineLicenseDescription.Append("Result: " & cl.GetResultDescription(vl))
        End Select

        Return MachineLicenseDescription.ToString
    End Function

#End Region

End Class
End Namespace
