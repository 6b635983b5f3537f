' Wraps a remote license server's SOAP operations as typed methods on a SoapHttpClientProtocol
' subclass. Each method builds an argument array in the order the operation declares, sends it
' through the inherited Invoke and unpacks the returned Object array. Invoke puts the operation's
' return value at index 0 and any ByRef values after it in declaration order, so every method
' reads results(0) for the return value and results(1) and results(2) for the out values. The
' constructor assigns no endpoint, so callers must set the inherited Url before the first call.
' Only GetServerDate catches failures; every other method lets transport and SOAP exceptions reach
' its caller.
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace Ralnorix.MachineLicense40

  <WebServiceBinding(Name:="ActivatorSoap", [Namespace]:="http://licenseserver.example/")> _
  Public Class ActivationCaller
    Inherits SoapHttpClientProtocol

    Public Sub New()
    End Sub

    <SoapDocumentMethodAttribute("http://licenseserver.example/Activate", RequestNamespace:="http://licenseserver.example/", ResponseNamespace:="http://licenseserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function Activate(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
      ' The current ActivationResult goes out with the request as well as coming back, because
      ' ByRef parameters of a SOAP proxy are in/out. The XmlElement attributes make the byte
      ' arrays travel as base64 text.
      Dim results() As Object = Me.Invoke("Activate", New Object() {AppName, datastream, symmetrickey, ActivationResult})
      ' The server's value arrives as the enum's integral value, and CInt then CType map it onto
      ' SigningResults without checking that it names a defined member.
      ActivationResult = CType(CInt(results(1)), SigningResults)
      Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethodAttribute("http://licenseserver.example/Update", RequestNamespace:="http://licenseserver.example/", ResponseNamespace:="http://licenseserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function Update(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
      Dim results() As Object = Me.Invoke("Update", New Object() {AppName, datastream, symmetrickey, ActivationResult, PluginResult, ExtraInstallData})
      ActivationResult = CType(CInt(results(1)), SigningResults)
      ' PluginResult is the second ByRef parameter, so it lands at index 2, after ActivationResult
      ' at index 1.
      PluginResult = CInt(results(2))
      Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethodAttribute("http://licenseserver.example/Activate2", RequestNamespace:="http://licenseserver.example/", ResponseNamespace:="http://licenseserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function Activate2(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
      ' Same wire shape and unpacking as Update; only the SOAP action invoked differs.
      Dim results() As Object = Me.Invoke("Activate2", New Object() {AppName, datastream, symmetrickey, ActivationResult, PluginResult, ExtraInstallData})
      ActivationResult = CType(CInt(results(1)), SigningResults)
      PluginResult = CInt(results(2))
      Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethodAttribute("http://licenseserver.example/ClientPluginCall", RequestNamespace:="http://licenseserver.example/", ResponseNamespace:="http://licenseserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function ClientPluginCall(ByVal objectname As String, ByVal AppName As String, ByVal datastream As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
      ' Unlike the other calls, datastream travels here as a plain string rather than base64
      ' bytes; only the return value is binary.
      Dim results() As Object = Me.Invoke("ClientPluginCall", New Object() {objectname, AppName, datastream})
      Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethodAttribute("http://licenseserver.example/GetServerDate", RequestNamespace:="http://licenseserver.example/", ResponseNamespace:="http://licenseserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function GetServerDate(ByRef valid As Boolean) As Date
      Try
        ' New Object(-1) {} is an empty argument array, because the operation takes no parameters.
        Dim results() As Object = Me.Invoke("GetServerDate", New Object(-1) {})
        valid = True
        Return CType(results(0), Date)
      Catch ex As Exception
        valid = False
        ' Nothing for a Date is the default DateTime, midnight on 1 January of year 1, so callers
        ' must test valid rather than the returned date.
        Return Nothing
      End Try
    End Function
    <SoapDocumentMethodAttribute("http://licenseserver.example/LatestUpdate", RequestNamespace:="http://licenseserver.example/", ResponseNamespace:="http://licenseserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function LatestUpdate(ByVal UniqueInstallGUID As String) As Date
      ' With no Try here, an unreachable server raises an exception, unlike GetServerDate.
      Dim results() As Object = Me.Invoke("LatestUpdate", New Object() {UniqueInstallGUID})
      Return CType(results(0), Date)
    End Function
  End Class
End Namespace
