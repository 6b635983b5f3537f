Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security
Imports System.Security.Permissions
Imports System.Net



Namespace Ralnorix.MachineLicense40


    ' Holds the time reported by a single time server together with
    ' the local time at which the answer was received.


    <System.Security.SecuritySafeCritical> _
    Partial Friend Class TimeResponse

        Private pTime As Date
        Private pEntry As String
        Private pParseTime As Date
        Private pHopCount As Integer
        Private Shared DateRegex As Regex = New Regex(StringTable.GetString(16128))

        Public Sub New(ByVal Entry As String, ByVal Time As Date)
            pTime = Time
            pEntry = Entry
            pParseTime = GetParseTime()
        End Sub

        Public ReadOnly Property ServerTime As Date
            Get
                Return pParseTime
            End Get
        End Property

        Public ReadOnly Property HopCount As Integer
            Get
                Return pHopCount
            End Get
        End Property

        Public Function GetOffset() As TimeSpan
            ' Local receipt time minus server time, so a positive offset means the local clock is
            ' ahead, e.g. local 10:00:05 against server 10:00:00 gives +5 s.
            Return TimeSpan.FromTicks(pTime.Ticks).Subtract(TimeSpan.FromTicks(pParseTime.Ticks))
        End Function


        Public Overrides Function ToString() As String
            Return pParseTime.ToString()
        End Function

        ''' <summary>
        ''' Reads the server's answer with DateRegex: its first group is the date (yy-MM-dd), its
        ''' second the time (HH:mm:ss), and its third, where there is one, the hop count. An answer
        ''' that does not match gives MinValue and a hop count that GetFirstServer skips.
        ''' </summary>
        Private Function GetParseTime() As Date
            Dim m As Match = DateRegex.Match(pEntry)
            pHopCount = Integer.MaxValue
            If Not m.Success OrElse m.Groups.Count < 3 Then Return Date.MinValue

            Dim parsed As Date
            If Not Date.TryParseExact(m.Groups(1).Value & " " & m.Groups(2).Value, "yy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture,
                                      Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, parsed) Then
                Return Date.MinValue
            End If
            pHopCount = If(m.Groups.Count > 3 AndAlso m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
            Return parsed.ToLocalTime
        End Function
    End Class

    Friend Class NetworkTimeClient

        ' The list of known time servers.

        Private Shared Servers As String()

        ' The port that the date service is on. Can be changed as required.
        Private Shared portnum As Integer

        ' We fill these from the servers at startup

        Private Shared Adds As Net.IPEndPoint()

        ' Initialize the time servers, and randomize the order of the 
        ' host names so the same server doesn't get hit repeatedly.

        Shared Sub New()
            ' New String(13) holds 14 entries, indices 0 to 13, so the list must stay at exactly
            ' 14 names.
            Servers = New String(13) {StringTable.GetString(16198), StringTable.GetString(16242), StringTable.GetString(16254), StringTable.GetString(16232), StringTable.GetString(16026), StringTable.GetString(16004), StringTable.GetString(16053), StringTable.GetString(16039), StringTable.GetString(16082), StringTable.GetString(16094), StringTable.GetString(16073), StringTable.GetString(16116), StringTable.GetString(16101), StringTable.GetString(15894)}

            portnum = 13

            Dim len As Integer = Servers.Length - 1
            ReDim Adds(len)

            ' Set up the array of parsed internet end points.
            For i As Integer = 0 To len
                ' IPAddress.Parse accepts only literal addresses, so a host name here makes the
                ' type initializer fail and every later use of this class throws.
                Adds(i) = New Net.IPEndPoint(Net.IPAddress.Parse(Servers(i)), portnum)
            Next

            ' Shuffle the array
            Dim Randomizer As New Random
            Dim HoldEP As Net.IPEndPoint
            Dim newix As Integer
            For i As Integer = 0 To len
                newix = Randomizer.Next(0, len)
                HoldEP = Adds(i)
                ' Swap
                Adds(i) = Adds(newix)
                Adds(newix) = HoldEP
            Next

        End Sub

        Public Function GetTime(ByVal TimeoutMs As Integer) As Date
            Return GetTime(TimeoutMs, 0)
        End Function

        ' TimeoutMs is the time we will allow for each server to respond

        Public Function GetTime(ByVal TimeoutMs As Integer, ByVal ServerNum As Integer) As Date

            Dim qp As TimeResponse
            Try
                ' Only the first 5 servers of the shuffled list are tried. An empty result makes
                ' (0) throw, which becomes the ApplicationException below.
                qp = GetFirstServer(TimeoutMs, True, 5)(0)
            Catch e As Exception
                Throw New ApplicationException(StringTable.GetString(15873))
            End Try

            Return qp.ServerTime


        End Function


        Private Function GetFirstServer(ByVal Timeout As Integer, Optional ByVal Minimum As Boolean = True, Optional ByVal MaxServers As Integer = 0) As ArrayList

            Dim qp As TimeResponse
            Dim holdList As New ArrayList
            Dim len As Integer = Adds.Length - 1

            ' Limit the number of servers that are tried.
            If MaxServers > 0 AndAlso MaxServers <= len Then
                ' MaxServers is a count, so 5 limits the loop to indices 0 to 4.
                len = MaxServers - 1
            End If

            For i = 0 To len

                qp = GetServer(Timeout, Adds(i))
                If Not qp Is Nothing Then
                    If Minimum Then
                        ' Answers with HopCount above 1 are skipped and the next server is tried.
                        If qp.HopCount <= 1 Then
                            holdList.Add(qp)
                        Else
                            Continue For
                        End If
                        ' Return the first result we get.
                        Return holdList
                    Else
                        holdList.Add(qp)
                    End If
                    Continue For
                End If
            Next

            Return holdList

        End Function

        ' Return the time for an individual server. Returns Nothing on failure.

        Private Function GetServer(ByVal Timeout As Integer, ByVal ep As Net.IPEndPoint) As TimeResponse
            Dim adt As Date
            ' The reader to format the date
            Dim reader As New System.Text.ASCIIEncoding

            Dim rd As NetworkStream
            Dim buff As New StringBuilder
            Dim st As New TimeoutTcpClient
            ' A daytime answer is a single short line; longer replies are not accepted.
            Const MaxResponseLength As Integer = 1024

            Try
                ' This must be set before Connect, which waits this long for the connection.
                st._connectTimeout = Timeout
                st.Connect(ep)
            Catch e As Exception
                Return Nothing
            End Try

            ' This applies to each single read, so a slow server ends the loop through the
            ' exception handler.
            st.ReceiveTimeout = Timeout

            rd = st.GetStream()
            If rd.CanRead Then
                Try
                    Dim c As Char
                    Do
                        ' ReadByte returns -1 at end of stream. Chr rejects it and throws, which
                        ' also ends the loop.
                        c = Chr(rd.ReadByte)
                        buff.Append(c)
                    Loop While c <> "*"c AndAlso buff.Length < MaxResponseLength
                    If c = "*"c Then
                        ' The local time is only recorded when the '*' terminator arrives. A reply
                        ' cut short leaves adt at Date.MinValue and is discarded below.
                        adt = Now
                    End If
                Catch ex As Exception
                    ' We don't mind failures because most of NIST's machines appears to be down quite often.
                End Try
            End If

            ' This is reached even after a read failure because the handler above swallows it.
            rd.Close()
            st.Close()


            If buff.Length = 0 OrElse adt = Date.MinValue Then
                Return Nothing
            End If

            Return New TimeResponse(buff.ToString(), adt)


        End Function
    End Class

    <SecuritySafeCritical()> Friend Class TimeoutTcpClient
        Inherits TcpClient


        ' For asynchronous connect
        Private asyncHead As IAsyncResult

        Friend _connectTimeout As Integer = 150

        <SecuritySafeCritical()> Public Overloads Sub Connect(ByVal ep As Net.IPEndPoint)
            Try
                ' Port 13 matches portnum in NetworkTimeClient. A failed Assert is ignored, and
                ' the connect still proceeds.
                Dim PermitConnect As New SocketPermission(NetworkAccess.Connect, TransportType.Tcp, StringTable.GetString(15931), 13)
                PermitConnect.Assert()
            Catch e As Exception
                ' Ignored - a "best effort" call
            End Try

            ' instead of a synchronous call, use an asynchronous call so we
            ' can set a timeout on the connect. 
            asyncHead = Client.BeginConnect(ep, AddressOf ConnectCallback, Nothing)

            ' We're blocking after all, so connect is done on return. We 
            ' use a timeout in case the date server is down.
            asyncHead.AsyncWaitHandle.WaitOne(_connectTimeout, False)

            If Not Client.Connected Then Throw New ApplicationException(StringTable.GetString(15907))
        End Sub

        Private Sub ConnectCallback(ByVal ar As IAsyncResult)
            ' Complete the connect. Exceptions are handled by the higher layer.
            Try
                ' EndConnect completes the asynchronous connect. Its errors are dropped because
                ' Connect tests Client.Connected instead.
                Client.EndConnect(ar)
            Catch e As Exception

            End Try
        End Sub
    End Class


End Namespace
