Namespace Ralnorix.MachineLicense40
Public Class DLSTraceListener
    Inherits TraceListener
    ''' <summary>
    ''' Bounded buffer of captured entries in arrival order, oldest first; every store path below
    ''' enqueues here and then trims to LOGMAX.
    ''' </summary>
    Public Logentries As Queue(Of DiagnosticLogEntry)
    Private Const LOGMAX As Integer = 2048 'Max number of records before we start to throw stuff away

    ''' <summary>
    ''' Returns a new list holding the same entry objects in queue order, so callers can enumerate
    ''' it while later writes keep trimming the queue.
    ''' </summary>
    Public ReadOnly Property Logdata() As List(Of DiagnosticLogEntry)
        Get
            Dim results As New List(Of DiagnosticLogEntry)
            results.AddRange(Logentries)
            Return results
        End Get
    End Property

    Public Sub New()
        ' The default listener name is the creating thread's managed thread id as text.
        MyBase.New(Threading.Thread.CurrentThread.ManagedThreadId.ToString)
        Logentries = New Queue(Of DiagnosticLogEntry)
    End Sub

    Public Sub New(ByVal sourcename As String)
        MyBase.New(sourcename)
        Logentries = New Queue(Of DiagnosticLogEntry)

    End Sub

    ''' <summary>
    ''' Each string becomes a new entry stamped with time, thread and sequence number; Write and
    ''' WriteLine store the same way and add no line break.
    ''' </summary>
    Public Overrides Sub Write(ByVal message As String)
        Dim dle As New DiagnosticLogEntry(message)
        Logentries.Enqueue(dle)
        ' Trimming after every enqueue keeps at most LOGMAX entries: the 2049th entry drops the
        ' oldest, so Count returns to 2048.
        While Logentries.Count > LOGMAX
            Logentries.Dequeue()
        End While
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        Dim dle As New DiagnosticLogEntry(message)
        Logentries.Enqueue(dle)
        While Logentries.Count > LOGMAX
            Logentries.Dequeue()
        End While
    End Sub

    ''' <summary>
    ''' Only DiagnosticLogEntry objects are queued as they are; any other object goes to the base
    ''' TraceListener handling.
    ''' </summary>
    Public Overrides Sub Write(ByVal [o] As Object)
        Dim dle As DiagnosticLogEntry = TryCast(o, DiagnosticLogEntry)
        If dle IsNot Nothing Then
            Logentries.Enqueue(TryCast([o], DiagnosticLogEntry))
            While Logentries.Count > LOGMAX
                Logentries.Dequeue()
            End While
        Else
            MyBase.Write([o])
        End If
    End Sub

    ''' <summary>
    ''' A DiagnosticLogEntry payload is stored as the same object with its EventType overwritten by
    ''' this call's type, so tracing one entry twice leaves the last type on it; other data goes to
    ''' the base handling.
    ''' </summary>
    Public Overrides Sub TraceData(ByVal eventCache As System.Diagnostics.TraceEventCache, ByVal source As String, ByVal eventType As System.Diagnostics.TraceEventType, ByVal id As Integer, ByVal data As Object)
        Dim dle As DiagnosticLogEntry = TryCast(data, DiagnosticLogEntry)
        If dle IsNot Nothing Then
            Dim e As DiagnosticLogEntry = CType(data, DiagnosticLogEntry)
            e.EventType = eventType
            Logentries.Enqueue(e)
            While Logentries.Count > LOGMAX
                Logentries.Dequeue()
            End While
        Else
            MyBase.TraceData(eventCache, source, eventType, id, data)
        End If
    End Sub

    ''' <summary>
    ''' Replays a batch straight into each listener of ts: DLSTraceListener instances receive the
    ''' entry objects themselves, and other listeners receive one ToString line per entry. The
    ''' listeners are called directly, so the source's switch does not decide what is passed on.
    ''' </summary>
    Public Shared Sub AppendToTraceLogs(ByVal ts As TraceSource, ByVal log As List(Of DiagnosticLogEntry))
        For Each l As TraceListener In ts.Listeners
            Dim ltl As DLSTraceListener
            ltl = TryCast(l, DLSTraceListener)
            If ltl IsNot Nothing Then
                For Each entry As DiagnosticLogEntry In log
                    ltl.Write(entry)
                Next
            Else
                For Each entry As DiagnosticLogEntry In log
                    l.WriteLine(entry.ToString)
                Next
            End If
        Next
    End Sub
End Class

''' <summary>
''' Passes only events raised on the thread that constructed the filter, so a listener using it
''' records that one thread.
''' </summary>
Public Class DLSThreadFilter
    Inherits TraceFilter
    Public ThreadId As Integer
    Public Sub New()
        ThreadId = Threading.Thread.CurrentThread.ManagedThreadId
    End Sub
    Public Overrides Function ShouldTrace(ByVal cache As System.Diagnostics.TraceEventCache, ByVal source As String, ByVal eventType As System.Diagnostics.TraceEventType, ByVal id As Integer, ByVal formatOrMessage As String, ByVal args() As Object, ByVal data1 As Object, ByVal data() As Object) As Boolean
        ' Checks the calling thread at trace time, not the thread id held in the event cache.
        Return Threading.Thread.CurrentThread.ManagedThreadId = ThreadId
    End Function
End Class

End Namespace
