#Region "Option Statements"
Option Strict On
Option Explicit On
#End Region 'Option Statements 

Namespace Ralnorix.MachineLicense40
Partial Friend Class RsaLicenseCrypto

   ''' <summary>
   ''' Outputs an entry to the diagnostic log, if the handler is set up
   ''' </summary>
   ''' <param name="msg">Message to display</param>
   ''' <param name="exc">Exception to display (which could be nothing)</param>
   ''' <param name="tlevel">Severity level</param>
   Friend Shared Sub LogDiagnostic(ByVal msg As String, ByVal exc As System.Exception, ByVal tlevel As TraceLevel)

      Log.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(tlevel), 0, New DiagnosticLogEntry(msg, exc))
   End Sub


   Friend Shared Sub LogDiagnostic(ByVal msg As String, ByVal tlevel As TraceLevel)
      LogDiagnostic(msg, Nothing, tlevel)
   End Sub


#Region "Enumerations"
   ''' <summary>
   ''' Status returned from VerifyDocument
   ''' </summary>
   Public Enum VerifyDocResults
      ''' <summary>
      ''' Signature verification succeed
      ''' </summary>
      Success = 0
      ''' <summary>
      ''' No Signature found.
      ''' </summary>
      MissingSignature = 1
      ''' <summary>
      ''' Checked to find document invalid.
      ''' </summary>
      SignatureVerificationFailure = 2
   End Enum

#End Region 'Enumerations 


End Class 'Class RsaLicenseCrypto
End Namespace 'Namespace Ralnorix.MachineLicense40
