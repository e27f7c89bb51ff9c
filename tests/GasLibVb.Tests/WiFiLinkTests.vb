Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' CWiFi against a listener on this machine that answers as the analyser's WiFi module: it accepts
''' the registration, then plays its part of the packet exchange. The tests run apart from the
''' others, since CWiFi starts its connect again when the thread pool has not completed it within a
''' second.
''' </summary>
<Collection("WiFi link")>
Public Class WiFiLinkTests

    ''' <summary>
    ''' Opens CWiFi to a new listener whose device side runs <paramref name="device"/> once the
    ''' registration is accepted, while <paramref name="host"/> runs on the CWiFi. Returns what the
    ''' device side returns.
    ''' </summary>
    Private Shared Function RunWithDevice(Of T)(device As Func(Of NetworkStream, T), host As Action(Of CWiFi)) As T
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim hostDone As New ManualResetEventSlim
        Dim result As T
        ' A thread of its own, so the device answers the registration within its 0.1 s at once,
        ' however busy the thread pool is.
        Dim side As New Thread(Sub()
                                   Using client As TcpClient = listener.AcceptTcpClient()
                                       Dim s As NetworkStream = client.GetStream()
                                       s.ReadTimeout = 5000
                                       Dim registration(5) As Byte
                                       s.Read(registration, 0, registration.Length)
                                       ' Accepted ("41") from the gas analyser (4A AE); the byte sum 0x13F follows, low byte first.
                                       s.Write(New Byte() {&H6, &H41, &H4A, &HAE, &H3F, &H1}, 0, 6)
                                       result = device(s)
                                       ' The link stays up until the host side is done with it.
                                       hostDone.Wait(10000)
                                   End Using
                               End Sub)
        side.IsBackground = True
        side.Start()
        Dim wifi As New CWiFi(CType(listener.LocalEndpoint, IPEndPoint).Port.ToString(), "127.0.0.1")
        Try
            Assert.Equal(1, wifi.Open())
            host(wifi)
            hostDone.Set()
            Assert.True(side.Join(10000), "the device side did not finish")
            Return result
        Finally
            wifi.Close()
            listener.Stop()
        End Try
    End Function

    ''' <summary>
    ''' What the host sent in one read, as hex; empty when nothing came within 2.5 s.
    ''' </summary>
    Private Shared Function ReadHex(s As NetworkStream) As String
        Dim buffer(255) As Byte
        Dim n As Integer = 0
        s.ReadTimeout = 2500
        Try
            n = s.Read(buffer, 0, buffer.Length)
        Catch ex As IO.IOException
        End Try
        Return BitConverter.ToString(buffer, 0, n).Replace("-", "")
    End Function

    <Fact>
    Public Sub PacketSplitOverTwoReadsArrivesWhole()
        Dim received As String = ""
        RunWithDevice(Function(s)
                          ' "AB" with sequence 1: length 6, the text, 01, then the sum 0x8A low byte first.
                          Thread.Sleep(1500)
                          s.Write(New Byte() {&H6, &H41, &H42}, 0, 3)
                          Thread.Sleep(300)
                          s.Write(New Byte() {&H1, &H8A, &H0}, 0, 3)
                          Return True
                      End Function,
                      Sub(wifi)
                          Assert.True(GasMeterTests.WaitFor(Function() wifi.BytesToRead() > 0, 5), "no data")
                          Dim buffer(0) As Byte
                          Dim count As Integer = wifi.ReadBytes(buffer, 0)
                          received = Text.Encoding.ASCII.GetString(buffer, 0, count)
                      End Sub)
        Assert.Equal("AB", received)
    End Sub

    ''' <summary>
    ''' The first packet is acknowledged, the second is not, so the second must be sent again.
    ''' </summary>
    <Fact>
    Public Sub PacketAfterAnAcknowledgedOneIsResentUntilItsOwnAcknowledgement()
        Dim sends As Integer = RunWithDevice(Function(s)
                                                 Dim seen As String = ""
                                                 ' "B" with sequence 2, as often as it was sent.
                                                 Dim sendsOfB As Func(Of Integer) = Function() (seen.Length - seen.Replace("0542024900", "").Length) \ 10
                                                 Dim until As DateTime = DateTime.Now.AddSeconds(4)
                                                 Do While DateTime.Now < until
                                                     Dim read As String = ReadHex(s)
                                                     If read = "" Then Exit Do
                                                     seen &= read
                                                     ' "A" with sequence 1 is acknowledged: 04, the sequence, the sum 0x05.
                                                     If seen = "0541014700" Then s.Write(New Byte() {&H4, &H1, &H5, &H0}, 0, 4)
                                                     If sendsOfB() >= 2 Then Exit Do
                                                 Loop
                                                 Return sendsOfB()
                                             End Function,
                                             Sub(wifi)
                                                 wifi.Write("A")
                                                 Thread.Sleep(500)
                                                 wifi.Write("B")
                                             End Sub)
        Assert.True(sends >= 2, "the second packet was taken as acknowledged and never sent again")
    End Sub

    ''' <summary>
    ''' Two packets written before the first is acknowledged carry sequence numbers of their own, so
    ''' the device does not take the second as a repeat of the first.
    ''' </summary>
    <Fact>
    Public Sub PacketsWrittenBeforeAnAcknowledgementTakeTheirOwnSequenceNumbers()
        Dim seen As String = RunWithDevice(Function(s)
                                               Dim received As String = ""
                                               ' "A" then "B": 05, the letter, the sequence, the sum low byte first.
                                               Do While received.Length < 20
                                                   Dim read As String = ReadHex(s)
                                                   If read = "" Then Exit Do
                                                   received &= read
                                               Loop
                                               Return received
                                           End Function,
                                           Sub(wifi)
                                               wifi.Write("A")
                                               wifi.Write("B")
                                           End Sub)
        Assert.Equal("05410147000542024900", seen.Substring(0, Math.Min(20, seen.Length)))
    End Sub

End Class

<CollectionDefinition("WiFi link", DisableParallelization:=True)>
Public Class WiFiLinkCollection
End Class
