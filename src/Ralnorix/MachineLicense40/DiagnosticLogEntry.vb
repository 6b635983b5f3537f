Namespace Ralnorix.MachineLicense40
''' <exclude/>
Public Class DiagnosticLogEntry
    Public message As String

    Public messagetime As DateTime
    Public messagethread As Integer

    Public EventType As TraceEventType
    ''' <summary>
    ''' Process-wide sequence taken from msgid, which orders entries even when several share a
    ''' timestamp.
    ''' </summary>
    Public messagenumber As Long
    Public SourceException As Exception
    Public ObjectData As XElement = Nothing


    ''' <summary>
    ''' Shared by all entries and incremented with Interlocked, so concurrent constructors get
    ''' distinct numbers; the first entry gets 1.
    ''' </summary>
    Private Shared msgid As Long = 0



    ''' <summary>
    ''' Stamps local time, the creating thread and the next sequence number; EventType keeps its
    ''' default until TraceData sets it.
    ''' </summary>
    Public Sub New(ByVal newmessage As String)
        messagetime = Now
        messagethread = Threading.Thread.CurrentThread.ManagedThreadId
        Me.message = newmessage
        messagenumber = Threading.Interlocked.Increment(msgid)
        ObjectData = Nothing
    End Sub

    Public Sub New(ByVal newmessage As String, ByVal ex As Exception)
        ' Chains to the base constructor so every entry still gets its time, thread and number.
        MyClass.New(newmessage)
        SourceException = ex
    End Sub

    Public Sub New(ByVal newmessage As String, ByVal newobjectdata As XElement)
        MyClass.New(newmessage)
        ObjectData = newobjectdata
    End Sub

    ''' <summary>
    ''' Text form used by PullTextLogData and by non-DLS listeners; sections are split by bare
    ''' carriage returns, and only one inner exception level is shown.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = message
        If SourceException IsNot Nothing Then
            result &= vbCr & "Exception: " & SourceException.Message
            If SourceException.InnerException IsNot Nothing Then _
                result &= vbCr & "Inner Exception: " & SourceException.InnerException.Message
        End If
        If ObjectData IsNot Nothing Then
            result &= vbCr & "Object: " & ObjectData.ToString
        End If
        Return result
    End Function


    ''' <summary>
    ''' Recursive: each inner exception is nested inside its parent's Exception element, so the
    ''' whole chain appears, unlike ToString. A null exception returns Nothing, and XContainer.Add
    ''' ignores Nothing, so no element is added.
    ''' </summary>
    Private Function MakeXml(ByVal ex As Exception) As XElement
        Dim diagns As XNamespace = XNamespace.None

        If ex Is Nothing Then Return Nothing
        Dim exceptionelement As XElement
        Dim ec As XName = diagns.GetName("Exception")
        Dim em As XName = diagns.GetName("ExceptionMessage")
        exceptionelement = New XElement(ec)
        exceptionelement.Add(New XElement(em, ex.Message))
        exceptionelement.Add(If(ex.InnerException IsNot Nothing, MakeXml(ex.InnerException), Nothing))
        Return exceptionelement
    End Function

    ''' <summary>
    ''' Builds one LogEvent element whose Type attribute is always "Message"; the ObjectData wrapper
    ''' is added only when ObjectData is set.
    ''' </summary>
    Private Function MakeXml() As XElement
        Dim diagns As XNamespace = XNamespace.None

        Dim diagelement As XElement
        Dim logevent As XName = diagns.GetName("LogEvent")
        Dim etype As XName = diagns.GetName("Type")
        Dim eid As XName = diagns.GetName("LogEventId")
        Dim msg As XName = diagns.GetName("Message")
        Dim ltime As XName = diagns.GetName("LogTime")
        Dim thid As XName = diagns.GetName("ThreadId")
        Dim evty As XName = diagns.GetName("EventType")
        Dim objdata As XName = diagns.GetName("ObjectData")

        diagelement = New XElement(logevent, New XAttribute(etype, "Message"), New XElement(eid, Me.messagenumber), New XElement(msg, Me.message), _
                                    New XElement(ltime, Me.messagetime), New XElement(thid, Me.messagethread), _
                                    New XElement(evty, Me.EventType.ToString), If(ObjectData Is Nothing, Nothing, New XElement(objdata, ObjectData)))
        diagelement.Add(MakeXml(Me.SourceException))
        Return diagelement
    End Function

    ''' <summary>
    ''' Keeps entries with starttime &lt;= messagetime &lt;= endtime, inclusive at both ends, in
    ''' list order. If nothing matches, the result is an empty DiagnosticReport root. The
    ''' declaration matters only when the document is saved.
    ''' </summary>
    Public Shared Function PullLogData(ByVal starttime As DateTime, ByVal endtime As DateTime, ByVal log As List(Of DiagnosticLogEntry)) As XDocument
        Dim diagns As XNamespace = XNamespace.None
        Dim dr As XName = diagns.GetName("DiagnosticReport")
        Dim doc As XDocument = New XDocument( _
            New XDeclaration("1.0", "UTF-8", Nothing))
        doc.Add(New XElement(dr, From d As DiagnosticLogEntry In log Where d.messagetime <= endtime And d.messagetime >= starttime Select d.MakeXml))

        Return doc
    End Function

    ''' <summary>
    ''' Uses the same inclusive window as PullLogData and appends one ToString per entry followed by
    ''' CRLF; if nothing matches, it returns an empty string.
    ''' </summary>
    Public Shared Function PullTextLogData(ByVal starttime As DateTime, ByVal endtime As DateTime, ByVal log As List(Of DiagnosticLogEntry)) As String
        Dim sb As New System.Text.StringBuilder

        For Each entry In log
            With entry
                If .messagetime >= starttime Then
                    If .messagetime <= endtime Then
                        sb.Append(.ToString)
                        sb.Append(vbCrLf)
                    End If
                End If
            End With
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Off returns Nothing, which for an enum return type is the zero value of TraceEventType; each
    ''' other TraceLevel maps to the like-named event type.
    ''' </summary>
    Public Shared Function SeverityLevelToTraceEventType(ByVal SeverityLevel As Diagnostics.TraceLevel) As Diagnostics.TraceEventType
        Select Case SeverityLevel
            Case Diagnostics.TraceLevel.Off
                Return Nothing
            Case Diagnostics.TraceLevel.Info
                Return TraceEventType.Information
            Case Diagnostics.TraceLevel.Warning
                Return TraceEventType.Warning
            Case Diagnostics.TraceLevel.Verbose
                Return TraceEventType.Verbose
            Case Diagnostics.TraceLevel.Error

                Return TraceEventType.Error
        End Select
    End Function
End Class
End Namespace
