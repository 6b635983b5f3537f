' Stand-in of the licence server, which can't be had here. It listens on 127.0.0.1 at the port given
' on its command line, any path, and answers the SOAP 1.1 operations that ActivationCaller sends by
' refusing: Activate, Activate2 and Update get a well-formed response with no signed document and
' the result InvalidCode; every other operation gets a SOAP fault. It signs nothing.
Imports System.Net
Imports System.Text

Module LicenseServer

    Private Const ServiceNamespace As String = "http://licenseserver.example/"

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8731)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("licence server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim action As String = If(context.Request.Headers("SOAPAction"), "").Trim(""""c)
        Dim operation As String = action.Substring(action.LastIndexOf("/"c) + 1)
        Using reader As New IO.StreamReader(context.Request.InputStream)
            reader.ReadToEnd()
        End Using
        Console.WriteLine("refused " & operation)

        Dim body As String
        Select Case operation
            Case "Activate"
                context.Response.StatusCode = 200
                body = "<ActivateResponse xmlns=""" & ServiceNamespace & """><ActivationResult>InvalidCode</ActivationResult></ActivateResponse>"
            Case "Activate2", "Update"
                context.Response.StatusCode = 200
                body = "<" & operation & "Response xmlns=""" & ServiceNamespace & """><ActivationResult>InvalidCode</ActivationResult><PluginResult>0</PluginResult></" & operation & "Response>"
            Case Else
                context.Response.StatusCode = 500
                body = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>The licence server stand-in refuses " & operation & ".</faultstring></soap:Fault>"
        End Select

        Dim envelope As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & body & "</soap:Body></soap:Envelope>")
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = envelope.Length
        context.Response.OutputStream.Write(envelope, 0, envelope.Length)
        context.Response.Close()
    End Sub

End Module
