' Sends and receives one command/response packet protocol over a choice of transports: RS232 or
' Bluetooth serial, ZigBee, WiFi, or a simulator. CurrentChannel decides which transport every
' send, read and status call is routed to. Open creates the transport for the chosen channel and,
' except for Bluetooth, starts ProcessingThread. That thread appends incoming bytes to a buffer
' and lets AddPacket cut out length-prefixed frames with a 16-bit additive checksum, storing valid
' ones in the PacketHistory ring. SendCommand frames a request, drains queued replies, sends it,
' then takes packets from the ring through GetNextPacket until one carries its command byte.
' Callers construct the object, call Open, exchange commands, and finish with Close.
Option Explicit On
Imports System.IO.Ports
Imports Thread = System.Threading.Thread
Imports Semaphore = System.Threading.Semaphore
Imports AutoGasLib

Public Class CComStream
    ''' <summary>
    ''' Number of slots in the PacketHistory ring that AddPacket and GetNextPacket wrap around.
    ''' </summary>
    Private Const GASPACKET_MAX As Integer = 20

    Private Const MIN_TIME_BTW_PACKETS_MS As Long = 100
    Private Const RS232_DEFAULT_BAUDRATE As Integer = 115200
    Private Const BLUETOOTH_DEFAULT_BAUDRATE As Integer = 9600
    Private Const REMOTE_CMD_TESTDATA As Byte = 1

    ''' <summary>
    ''' Raised on the processing thread from AddPacket; the array passed is the ring slot's own Data
    ''' buffer, which a later packet overwrites once the ring wraps around to that slot.
    ''' </summary>
    Public Event NewTestDataReceived(ByRef TestDataBytes() As Byte, DataLen As Integer)
    Public Event DataReceived()

    ''' <summary>
    ''' Minimum spacing in milliseconds that SendCommand keeps between the start of one command and
    ''' the next, measured from lastCmdTime.
    ''' </summary>
    Private DelayBtwPackets As Integer = 100

    Private RS232PortName As String
    Private RS232Baudrate As Integer = RS232_DEFAULT_BAUDRATE
    Private BluetoothPortName As String
    Private ZigBeePortName As String
    Private ZigBeeSerialNo As String
    Private WiFiPortNumber As String
    Private WiFiIPAddress As String
    Private DemoFile As String

    Private RS232 As CSerialComm
    Private Bluetooth As CSerialComm
    Private ZigPort As CZigBee
    Private WifiSocket As CWiFi
    Private Demo As Simulator

    Private CurrentChannel As Channels

    ''' <summary>
    ''' Only totalReceived and totalSent are updated by the shown code, in ReceiveBytes and Send;
    ''' both count bytes, including bytes of failed sends.
    ''' </summary>
    Public Structure COMM_STATS
        Public totalReceived As Integer
        Public totalSent As Integer
        Public sentPerSec As Integer
        Public recvPerSec As Integer
        Public sentTime, recvTime As Double
    End Structure

    Public Structure GASPACKET
        Public Id As Integer
        Public Cmd As GasCommand
        Public Data() As Byte
        Public DataLen As Integer
    End Structure

    Private Statistics As COMM_STATS
    Private ActivityRecv, ActivitySend As Boolean
    Public ActivityCurrLine As String

    Private PacketSeqNo As Integer = 0
    Private PacketPtr As Integer = 0
    Private PacketCount As Integer = 0
    ''' <summary>
    ''' A VB array bound is inclusive, so this holds GASPACKET_MAX + 1 elements, but only indices 0
    ''' to GASPACKET_MAX - 1 are used by the ring or given Data buffers in the constructor.
    ''' </summary>
    Public PacketHistory(GASPACKET_MAX) As GASPACKET
    Public testDev As String
    Public OBDSendBusy As Boolean
    Public OBDBufferLength As Integer = 64
    ''' <summary>
    ''' Upper bound in seconds for how long SendOBDCommand polls for an answer.
    ''' </summary>
    Private OBD2_TIMEOUT_REQREAD_SEC As Integer = 5
    Private ZigBeeChannel As Integer
    Private thProcessing As Thread
    ''' <summary>
    ''' Set by AddPacket on an impossible length and by SendCommand on a reply timeout; the
    ''' processing loop then discards any partially received bytes and clears it.
    ''' </summary>
    Private PacketBufferResetSig As Boolean = False

    Private logFile As System.IO.StreamWriter
    Private Const ISWRITELOG As Boolean = False

    ''' <summary>
    ''' Guards PacketPtr, PacketSeqNo and PacketCount, which AddPacket on the processing thread and
    ''' GetNextPacket on the caller's thread both change.
    ''' </summary>
    Private semaNextPacket As New Semaphore(1, 1)
    Private semaSend As New Semaphore(1, 1)
    Private semaReadBytes As New Semaphore(1, 1)
    ''' <summary>
    ''' Held for a whole SendCommand exchange, so one caller's request and reply wait are not
    ''' interleaved with another's; semaSend only covers the transport write itself.
    ''' </summary>
    Private sendSema As New Semaphore(1, 1)
    ''' <summary>
    ''' Time of the last command in DateTime ticks; zero makes the first spacing check in
    ''' SendCommand pass immediately.
    ''' </summary>
    Private lastCmdTime As Long = 0

    Private Sub ProcessingThread()
        'It's recommended to call it in a separate thread and make packet submission 
        'asynchronous to avoid blocking

        Dim Retry As Integer
        ' Accumulation buffer: ReceiveBytes appends at offset DataCount, and AddPacket moves
        ' leftover bytes back to index 0, so rawData(0) is always the length byte of the next
        ' frame.
        Dim rawData(1024) As Byte

        On Error Resume Next

        Dim DataCount As Integer = 0

        Dim lastSeenPacket As Double = 0

        PacketBufferResetSig = False
        ' Counts loop passes that returned no bytes; a successful read clears it.
        Dim GetBtrReady As Integer = 0
        ' Close clears thProcessing; Abort alone does not end a loop under On Error Resume Next.
        While thProcessing IsNot Nothing

            System.Threading.Thread.Sleep(1) 'Throttle the loop to avoid a sort of Cpu lock

            ' While the channel is idle or the transport reports no connection, the loop only logs
            ' and sleeps, keeping its partial buffer.
            If CurrentChannel = 0 Then
                DebugOut("ProcessingThread", "Unknown channel")

            ElseIf Not IsClientConnected() Then
                DebugOut("ProcessingThread", "Not connected")

            Else

                Retry = Retry + 1
                GetBtrReady = GetBtrReady + 1

                ' Partial data is dropped after more than 10 seconds without new bytes, or at once
                ' when another method raised PacketBufferResetSig; resetting lastSeenPacket stops
                ' the same gap from triggering again.
                If DataCount > 0 Or PacketBufferResetSig Then
                    If Timer - lastSeenPacket > 10 Or PacketBufferResetSig Then
                        'Time is calculated cyclically inside a day, so need this hack. Basically 10 sec
                        'don't have to 'throw away' data, just a guess that Ard restarted
                        Retry = 0
                        DataCount = 0
                        DebugOut("ProcessThread", "Reset")
                        lastSeenPacket = Timer()
                        PacketBufferResetSig = False
                    End If
                End If

                ' A failed read returns -1 from ReceiveBytes, which counts like no data here and
                ' leaves DataCount unchanged.
                Dim receivedBytes As Integer = ReceiveBytes(rawData, DataCount)
                If receivedBytes > 0 Then
                    lastSeenPacket = Timer()
                    DataCount = DataCount + receivedBytes
                    ' A frame is complete once the buffer holds at least as many bytes as its
                    ' length byte says, e.g. rawData(0) = 6 with DataCount = 6; a length byte of 0
                    ' also passes and is rejected inside AddPacket.
                    If rawData(0) <= DataCount Then
                        DataCount = AddPacket(rawData, DataCount)
                    End If

                    Retry = 0
                    GetBtrReady = 0

                End If

                ' After 1200 empty passes, each sleeping at least 1 ms, the loop calls Close,
                ' which clears thProcessing and so ends the While.
                If GetBtrReady > 1200 Then
                    Close()
                End If
            End If

        End While

        Thread.CurrentThread.Abort()
    End Sub

    ''' <summary>
    ''' Parses the frame at the start of Buffer, whose layout is length, command, data, then a
    ''' little-endian checksum of all preceding bytes, and returns how many bytes remain after
    ''' removing it.
    ''' </summary>
    Private Function AddPacket(ByRef Buffer() As Byte, Count As Integer) As Integer
        Dim index As Integer
        Dim PacketLen As Byte
        Dim sid As Byte
        Dim ChkSum As UInt16
        Dim ChkSumReceived As UInt16
        Dim strPacket As String

        On Error Resume Next

        PacketLen = Buffer(0)
        sid = Buffer(1)

        ' A frame needs at least the length, command and two checksum bytes; shorter lengths make
        ' the reading loop drop its buffer on its next pass.
        If PacketLen < 4 Then
            DebugOut("Incorrect Packet size")
            PacketBufferResetSig = True
        Else
            ' Payload size, e.g. PacketLen 6 gives 2 data bytes.
            Dim cmdLen As Byte = PacketLen - 4

            ' The checksum sits in the last two bytes of the frame, low byte first.
            ChkSumReceived = Buffer(PacketLen - 2)
            ChkSumReceived = ChkSumReceived Or (CType(Buffer(PacketLen - 1), UInt16) << 8)

            ' The slot at PacketPtr is filled before the checksum is verified; a failed frame
            ' leaves PacketPtr unchanged, so the next frame overwrites that slot.
            PacketHistory(PacketPtr).Cmd = CType(sid, GasCommand)
            PacketHistory(PacketPtr).Id = PacketSeqNo
            PacketHistory(PacketPtr).DataLen = CType(cmdLen, Integer)
            ChkSum = 0

            ' Sums bytes 0 to PacketLen - 3; at most 253 bytes of at most 255 each gives 64515, so
            ' the UInt16 sum cannot overflow. Payload bytes from index 2 are copied into the slot
            ' at the same time.
            For index = 0 To PacketLen - 3
                ChkSum = ChkSum + Buffer(index)
                If index > 1 Then
                    PacketHistory(PacketPtr).Data(index - 2) = Buffer(index)
                End If
            Next

            If ChkSum <> ChkSumReceived Then
                DebugOut("Checksum Failed")
            Else

                ' Code page 1252 maps every byte value to a character, so the whole frame can be
                ' logged as text.
                strPacket = System.Text.Encoding.GetEncoding(1252).GetString(Buffer, 0, PacketLen).Replace(Chr(0), " ")

                DebugOut("PkData: (cmd:" & PacketHistory(PacketPtr).Cmd.ToString & ", len:" & PacketLen.ToString & ")", strPacket)

                With PacketHistory(PacketPtr)
                    If .Cmd = GasCommand.REMOTE_CMD_TESTDATA Then
                        RaiseEvent NewTestDataReceived(.Data, .DataLen)
                    End If
                End With

                ' Under the same semaphore as GetNextPacket, which reads both counters.
                semaNextPacket.WaitOne()
                PacketSeqNo += 1
                PacketPtr += 1
                PacketCount += 1

                ' Wraps the write position, e.g. after slot 19 the next frame goes to slot 0.
                If PacketPtr >= GASPACKET_MAX Then
                    PacketPtr = 0
                End If
                semaNextPacket.Release()
            End If
        End If

        'Shift out processed packet:
        For index = PacketLen To Count - 1
            Buffer(index - PacketLen) = Buffer(index)
        Next

        ' The frame is removed by its declared length whether or not its checksum matched; e.g.
        ' Count 10 with a 6-byte frame shifts 4 bytes to the front and returns 4.
        Return Count - PacketLen
    End Function

    ''' <summary>
    ''' This adjusts the delay between consequent packets. Can be adjusted dynamically.
    ''' </summary>
    ''' <param name="delay">The new delay specified in milliseconds.</param>
    Public Sub SetDelayBtwPackets(delay As Integer)
        ' Values below 10 are replaced by the 100 ms default, so 5 becomes 100 while 10 is kept.
        If (delay < 10) Then
            delay = MIN_TIME_BTW_PACKETS_MS
        End If
        DelayBtwPackets = delay
    End Sub

    ''' <summary>
    ''' This sets the delay between consequent packets back to the default value (MIN_TIME_BTW_PACKETS_MS)
    ''' </summary>
    Public Sub SetDelayBtwPacketsDefault()
        DelayBtwPackets = MIN_TIME_BTW_PACKETS_MS
    End Sub

    ''' <summary>
    ''' Will retrieve the next available packet's index. Will return -1 when no packets are available
    ''' </summary>
    Public Function GetNextPacket() As Integer
        'Will retrieve the next available packet's index. Will return -1 when no packets are available

        On Error Resume Next

        ' The oldest unread packet sits PacketCount slots behind the write position.
        If PacketCount <= 0 Then
            Return -1
        End If

        semaNextPacket.WaitOne()
        PacketCount -= 1
        ' With PacketPtr 5 and PacketCount 2, the count becomes 1 and the index is (5 - 1 - 1 +
        ' 20) Mod 20 = 3; the next call returns 4.
        GetNextPacket = ((PacketPtr - PacketCount - 1) + GASPACKET_MAX) Mod GASPACKET_MAX
        semaNextPacket.Release()

    End Function

    ''' <summary>
    ''' gets the number of available packets
    ''' </summary>
    ''' <returns>number of available packets</returns>
    Public Function GetAvailablePackets() As Integer
        'Will get the available packets
        Return PacketCount
    End Function

    ''' <summary>
    ''' Stores the transport settings and builds a transport object for each configured port,
    ''' swallowing construction errors, but opens nothing; the object starts idle until Open.
    ''' </summary>
    Public Sub New(RS232_ComPort As String, RS232_Baud As Integer, Bluetooth_ComPort As String, ZigBee_ComPort As String, WiFi_Port As String, WiFi_IPAddress As String, ZigBee_SerialNo As String, zigch As Integer)

        Dim Index As Integer

        On Error Resume Next

        ' Each used slot gets a 256-byte payload buffer, enough for the at most 251 payload bytes
        ' a one-byte length allows.
        For Index = 0 To GASPACKET_MAX - 1
            With PacketHistory(Index)
                .DataLen = 0
                .Cmd = 0
                .Id = 0
                ReDim .Data(256 - 1)
            End With
        Next

        With Statistics
            .recvPerSec = 0
            .sentPerSec = 0
            .totalReceived = 0
            .totalSent = 0
            .sentTime = Timer
            .recvTime = Timer
        End With

        PacketCount = 0
        PacketPtr = 0
        PacketSeqNo = 0

        RS232PortName = RS232_ComPort
        RS232Baudrate = RS232_Baud
        BluetoothPortName = Bluetooth_ComPort
        ZigBeePortName = ZigBee_ComPort
        ZigBeeSerialNo = ZigBee_SerialNo
        WiFiPortNumber = WiFi_Port
        WiFiIPAddress = WiFi_IPAddress

        ActivityRecv = False
        ActivitySend = False
        ActivityCurrLine = ""

        ' In simulator mode the RS232, ZigBee and WiFi ports are ignored, and DemoFile becomes
        ' non-Nothing so the simulator is created below; otherwise DemoFile stays Nothing.
        If Config.IsSimulator() Then
            RS232PortName = Nothing
            ZigBeePortName = Nothing
            WiFiPortNumber = Nothing
            DemoFile = ""
        End If

        CurrentChannel = Channels.CHANNEL_IDLE

        If RS232PortName IsNot Nothing Then
            InitRS232()
        End If

        If BluetoothPortName IsNot Nothing Then
            InitBluetooth()
        End If

        If DemoFile IsNot Nothing Then
            InitSimulator()
        End If

        If WiFiPortNumber IsNot Nothing Then
            InitWifi()
        End If

        If ZigBeePortName IsNot Nothing Then
            InitZigbee()
        End If

        ' Stored after InitZigbee; it is only applied when Open selects the ZigBee channel.
        ZigBeeChannel = zigch

    End Sub

    Private Sub InitRS232()
        ' Replacing an existing transport runs the full Close, which also stops the processing
        ' thread and sets the channel to idle. A failing constructor leaves the field Nothing,
        ' which Open reports as -1.
        If RS232 IsNot Nothing Then Close()
        Try
            RS232 = New CSerialComm(RS232PortName, RS232Baudrate, Parity.Even, True)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub InitRS2322()
        If RS232 IsNot Nothing Then Close()
        Try
            RS232 = New CSerialComm(RS232PortName, RS232Baudrate, Parity.Even, True)
        Catch ex As Exception
        End Try
    End Sub


    Private Sub InitSimulator()
        If Demo IsNot Nothing Then Close()
        Try
            Demo = New Simulator(DemoFile)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub InitBluetooth()
        If Bluetooth IsNot Nothing Then Close()
        Try
            Bluetooth = New CSerialComm(BluetoothPortName, BLUETOOTH_DEFAULT_BAUDRATE, Parity.None, False)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub InitWifi()
        If WifiSocket IsNot Nothing Then Close()
        Try

            WifiSocket = New CWiFi(WiFiPortNumber, WiFiIPAddress)

        Catch ex As Exception
        End Try

    End Sub

    Private Sub InitZigbee()
        If ZigPort IsNot Nothing Then Close()
        Try
            ZigPort = New CZigBee(ZigBeePortName, ZigBeeSerialNo, RS232_DEFAULT_BAUDRATE)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns 1 on success and -1 on failure; Close runs first, so every transport is rebuilt and
    ''' only the selected one is opened.
    ''' </summary>
    Public Function Open(Channel As Channels) As Integer

        Close()

        CurrentChannel = Channel

        Select Case Channel
            Case Channels.CHANNEL_RS232
                InitRS232()
                If RS232 Is Nothing Then
                    Return -1
                End If

                If RS232.Open() < 1 Then
                    CurrentChannel = Channels.CHANNEL_IDLE
                    Return -1
                End If

                ' The device name follows the configured RS232 baud rate: 115200 gives "Gas
                ' Analyser", any other rate "Smoke Meter".
                If RS232Baudrate = RS232_DEFAULT_BAUDRATE Then
                    testDev = "Gas Analyser"
                Else
                    testDev = "Smoke Meter"
                End If

            Case Channels.CHANNEL_BLUETOOTH
                InitBluetooth()
                If Bluetooth Is Nothing Then
                    CurrentChannel = Channels.CHANNEL_IDLE
                    Return -1
                End If

                If Bluetooth.Open() < 1 Then
                    CurrentChannel = Channels.CHANNEL_IDLE
                    Return -1
                End If

                If RS232Baudrate = RS232_DEFAULT_BAUDRATE Then
                    testDev = "Gas Analyser"
                Else
                    testDev = "Smoke Meter"
                End If

                ' Bluetooth returns here without starting the processing thread; SendOBDCommand
                ' reads this transport directly.
                Return 1
            Case Channels.CHANNEL_ZIGBEE
                InitZigbee()
                If ZigPort Is Nothing Then
                    CurrentChannel = Channels.CHANNEL_IDLE
                    Return -1
                End If

                ZigPort.setChannel(ZigBeeChannel)

                If ZigPort.Open() < 1 Then
                    CurrentChannel = Channels.CHANNEL_IDLE
                    Return -1
                End If

            Case Channels.CHANNEL_WIFI
                InitWifi()
                If WifiSocket Is Nothing Then
                    CurrentChannel = Channels.CHANNEL_IDLE
                    Return -1
                End If

                If WifiSocket.Open() < 1 Then
                    CurrentChannel = Channels.CHANNEL_IDLE
                    Return -1
                End If

                testDev = WifiSocket.ConnectedDevice

            Case Channels.CHANNEL_SIM
                InitSimulator()
                Demo.Open()
                testDev = "Gas Analyser"
        End Select

        Try
            thProcessing = New Thread(AddressOf ProcessingThread)
            ' A background thread does not keep the process alive after the foreground threads
            ' end.
            thProcessing.IsBackground = True
        Catch ex As Exception
            Close()
            Return -1
        End Try

        Try
            thProcessing.Start()
        Catch ex As Exception
            Close()
            Return -1
        End Try

        CurrentChannel = Channel

        Return 1
    End Function

    Public Sub Close()

        ' With the channel idle, Send returns -1, ReceiveBytes reads 0 bytes and the status
        ' queries return False while the transports are torn down.
        CurrentChannel = Channels.CHANNEL_IDLE

        System.Threading.Thread.Sleep(100)

        If thProcessing IsNot Nothing Then
            Try
                thProcessing.Abort()
                thProcessing = Nothing
            Catch ex As Exception
            End Try
        End If

        ' Each transport closes in its own Try, so one failing Close does not stop the rest; a
        ' field whose Close throws is not set to Nothing.
        If RS232 IsNot Nothing Then
            Try
                RS232.Close()
                RS232 = Nothing
            Catch ex As Exception
            End Try
        End If

        If Bluetooth IsNot Nothing Then
            Try
                Bluetooth.Close()
                Bluetooth = Nothing
            Catch ex As Exception
            End Try
        End If

        If ZigPort IsNot Nothing Then
            Try
                ZigPort.Close()
                ZigPort = Nothing
            Catch ex As Exception
            End Try
        End If

        If WifiSocket IsNot Nothing Then
            Try
                WifiSocket.Close()
                WifiSocket = Nothing
            Catch ex As Exception
            End Try
        End If

        If Demo IsNot Nothing Then
            Try
                Demo.Close()
                Demo = Nothing
            Catch ex As Exception
            End Try

        End If

        ActivityRecv = False
        ActivitySend = False

    End Sub

    ''' <summary>
    ''' Returns the transport's result, or -1 when the channel has no matching case or its transport
    ''' call raises an error, which On Error Resume Next skips.
    ''' </summary>
    Private Function Send(ByRef bytes() As Byte, Count As Integer) As Integer

        On Error Resume Next

        semaSend.WaitOne()

        Statistics.totalSent += Count
        Send = -1

        Select Case CurrentChannel
            Case Channels.CHANNEL_RS232
                ActivitySend = True
                Send = RS232.Send(bytes, Count)
            Case Channels.CHANNEL_BLUETOOTH
                ActivitySend = True
                Send = Bluetooth.Send(bytes, Count)
            Case Channels.CHANNEL_ZIGBEE
                If ZigPort IsNot Nothing Then
                    ActivitySend = True
                    Send = ZigPort.Write(bytes, 0, Count)

                    If Send < 1 Then
                        Send = Send
                    End If

                End If
            Case Channels.CHANNEL_WIFI
                If WifiSocket IsNot Nothing Then
                    ActivitySend = True
                    Send = WifiSocket.Write(bytes, 0, Count)

                    If Send < 1 Then
                        Send = Send
                    End If

                End If

            Case Channels.CHANNEL_SIM
                If Demo IsNot Nothing Then
                    ActivitySend = True
                    Send = Demo.Send(bytes, 0, Count, False)
                End If

        End Select

        semaSend.Release()

    End Function

    ''' <summary>
    ''' Reads into buffer starting at offset Ptr and returns the byte count, 0 when idle, or -1 on
    ''' any error; the semaphore is released on both paths through L1.
    ''' </summary>
    Private Function ReceiveBytes(ByRef buffer() As Byte, Ptr As Integer) As Integer

        On Error GoTo ERR
        semaReadBytes.WaitOne()

        Dim ret As Integer = 0
        Select Case CurrentChannel
            Case Channels.CHANNEL_RS232
                ret = RS232.ReadBytes(buffer, Ptr)
            Case Channels.CHANNEL_BLUETOOTH
                ret = Bluetooth.ReadBytes(buffer, Ptr)
            Case Channels.CHANNEL_ZIGBEE

                ret = ZigPort.ReadBytes(buffer, Ptr)

            Case Channels.CHANNEL_WIFI
                ret = WifiSocket.ReadBytes(buffer, Ptr)

            Case Channels.CHANNEL_SIM
                ret = Demo.ReadBytes(buffer, Ptr)

        End Select

        Statistics.totalReceived += ret

        GoTo L1
ERR:
        ret = -1
L1:
        semaReadBytes.Release()
        Return ret
    End Function

    ''' <summary>
    ''' Returns 0 for idle, 1 for a channel without a case, and -1 when the transport call raises.
    ''' </summary>
    Private Function GetBytesToRead() As Integer

        On Error GoTo ERR

        Select Case CurrentChannel
            Case Channels.CHANNEL_RS232
                Return RS232.GetBytesToRead

            Case Channels.CHANNEL_BLUETOOTH
                Return Bluetooth.GetBytesToRead

            Case Channels.CHANNEL_ZIGBEE
                Return ZigPort.BytesToRead

            Case Channels.CHANNEL_WIFI
                Return WifiSocket.BytesToRead

            Case Channels.CHANNEL_SIM
                Return Demo.GetBytesToRead

            Case Channels.CHANNEL_IDLE
                Return 0

            Case Else
                Return 1

        End Select

ERR:
        Return -1

    End Function

    ''' <summary>
    ''' Only the WiFi transport can report a disconnect by the server; every other channel returns
    ''' False.
    ''' </summary>
    Public Function IsDisconnectedByServer() As Boolean

        On Error GoTo ERR

        If CurrentChannel = Channels.CHANNEL_WIFI Then
            Return WifiSocket.IsDisconnectedByServer()
        End If

ERR:

        Return False

    End Function

    Public Function IsClientConnected() As Boolean

        On Error GoTo ERR

        Select Case CurrentChannel

            Case Channels.CHANNEL_RS232
                Return RS232.IsClientConnected()

            Case Channels.CHANNEL_BLUETOOTH
                Return Bluetooth.IsClientConnected()

            Case Channels.CHANNEL_ZIGBEE
                Return ZigPort.IsClientConnected()

            Case Channels.CHANNEL_WIFI
                Return WifiSocket.IsClientConnected()

            Case Channels.CHANNEL_SIM
                Return Demo.IsClientConnected

        End Select
ERR:

        Return False

    End Function
    ''' <summary>
    ''' Only RS232 and Bluetooth expose a carrier state; other channels return False.
    ''' </summary>
    Public Function IsCarrierConnected() As Boolean

        On Error GoTo ERR

        Select Case CurrentChannel

            Case Channels.CHANNEL_RS232
                Return RS232.IsCarrierConnected()

            Case Channels.CHANNEL_BLUETOOTH
                Return Bluetooth.IsCarrierConnected()

        End Select
ERR:

        Return False

    End Function

    Public Function IsRunning() As Boolean

        On Error GoTo ERR

        Select Case CurrentChannel

            Case Channels.CHANNEL_RS232
                Return RS232.IsRunning()

            Case Channels.CHANNEL_BLUETOOTH
                Return Bluetooth.IsRunning()

            Case Channels.CHANNEL_ZIGBEE
                Return ZigPort.IsRunning

            Case Channels.CHANNEL_WIFI
                Return WifiSocket.IsRunning

            Case Channels.CHANNEL_SIM
                Return Demo.IsRunning

        End Select

ERR:
        Return False

    End Function

    Public Function ResetConnection() As Integer
        DebugOut("ReEstablishing Connection.")
        ' The argument is read before Open calls Close, so the current channel is reopened even
        ' though Close sets it to idle.
        Return Open(CurrentChannel)
    End Function

    Public Function GetCurrentChannel() As Channels
        Return CurrentChannel
    End Function

    Public Property SendActivity As Boolean
        Set(value As Boolean)
            ActivitySend = value
        End Set
        Get
            Return ActivitySend
        End Get
    End Property

    Public Property RecvActivity As Boolean
        Set(value As Boolean)
            ActivityRecv = value
        End Set
        Get
            Return ActivityRecv
        End Get
    End Property


    ''' <summary>
    ''' Returns the ring index of the reply with the same command byte, -2 if no packet arrived for
    ''' 1 second, and otherwise the index left by the draining loop, or -1 if none.
    ''' </summary>
    Public Function SendCommand(Command As Byte, ByRef Data() As Byte, DataLength As Byte) As Integer

        Dim bytes(256 - 1) As Byte
        Dim ind, retries, Ptr As Integer
        Dim ChkSum As UInt16
        Dim timeout, TimeCmdDelay As Double
        Dim CmdResSeen As GasCommand

        On Error Resume Next

        'Some wait time for the Arduino cpu to process commands
        Do
            Dim deltaTick As Long
            ' Example: DelayBtwPackets 100 and a command 30 ms ago sleep 70 ms, after which the
            ' loop sees at least 100 ms and exits.
            deltaTick = (DateTime.Now.Ticks - lastCmdTime) / TimeSpan.TicksPerMillisecond
            If deltaTick > 0 And deltaTick < DelayBtwPackets Then
                Thread.Sleep(DelayBtwPackets - deltaTick)
            Else
                Exit Do
            End If
        Loop

        sendSema.WaitOne()

        Ptr = -1

        ' Data is ByRef, so a missing or short array is replaced in the caller and the copy loop
        ' below stays in range.
        If Not DataLength = 0 Then
            If Data Is Nothing Then
                ReDim Data(0 To DataLength - 1)
            ElseIf Data.Length < DataLength Then
                ReDim Preserve Data(0 To DataLength - 1)
            End If
        End If

        ' Caps the payload so the total length, DataLength + 4, still fits in the one-byte length
        ' field (251 + 4 = 255).
        If DataLength > 256 - 5 Then
            DataLength = 256 - 5
        End If

        ' Discards queued packets that repeat this command; the loop ends after consuming the
        ' first packet with another command, which is dropped as well.
        Do
            retries = GetNextPacket()
            If retries >= 0 Then
                If PacketHistory(retries).Cmd = Command Then
                    Ptr = retries
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        CmdResSeen = CType(Command, GasCommand)

        ' Example frame for command 1 with data 10 and 20: 6, 1, 10, 20, then checksum 6 + 1 + 10
        ' + 20 = 37 as 37, 0.
        bytes(0) = CType((DataLength + 4), Byte)
        bytes(1) = Command

        'Calculate checksum
        ChkSum = CUShort(bytes(0)) + bytes(1)

        For ind = 0 To DataLength - 1
            bytes(2 + ind) = Data(ind)
            ChkSum = ChkSum + Data(ind)
        Next

        ind = DataLength + 2
        bytes(ind) = CType((ChkSum And &HFF), Byte)
        bytes(ind + 1) = CType(((ChkSum And &HFF00) >> 8), Byte)

        If CurrentChannel = Channels.CHANNEL_ZIGBEE Then
            ' ZigBee waits an extra 20 ms, the value of GASPACKET_MAX, before sending.
            System.Threading.Thread.Sleep(GASPACKET_MAX)
        End If

        System.Threading.Thread.Sleep(1)
        ' Recorded before sending, so the next command's spacing is measured from this send
        ' attempt.
        lastCmdTime = DateTime.Now.Ticks

        DebugOut("Issue Cmd:", CmdResSeen.ToString)
        retries = Send(bytes, DataLength + 4)

        If retries < 1 Then
            DebugOut("Send Packet Error", "Cleanup now")
        Else

            If CurrentChannel = Channels.CHANNEL_ZIGBEE Then
                System.Threading.Thread.Sleep(50)
            ElseIf CurrentChannel = Channels.CHANNEL_BLUETOOTH Then
                System.Threading.Thread.Sleep(10)
            End If

            TimeCmdDelay = 1
            ' The 1-second limit restarts whenever any packet arrives, so a steady stream of other
            ' commands' packets keeps the wait going.
            timeout = Timer + TimeCmdDelay

            Do
                retries = GetNextPacket()
                If retries >= 0 Then
                    timeout = Timer + TimeCmdDelay
                    If PacketHistory(retries).Cmd = Command Then
                        Ptr = retries
                        Exit Do
                    Else
                        If PacketHistory(retries).DataLen > 1 Then
                            Dim txtStream As String
                            ' Logs non-matching packets as text, leaving out the first and last
                            ' payload bytes.
                            txtStream = System.Text.Encoding.ASCII.GetString(PacketHistory(retries).Data, 1, PacketHistory(retries).DataLen - 2)
                            txtStream = txtStream.Replace(Chr(0), " ").Replace(Chr(13), " ").Replace(Chr(10), " ")
                            txtStream = PacketHistory(retries).Cmd.ToString & vbTab & txtStream
                            DebugOut("Got Response", txtStream)
                        End If
                    End If
                Else
                    If Timer > timeout Then
                        DebugOut("SendCommand", "Timeout reached (Cmd:" & Command.ToString & ")")
                        ' On timeout the reading loop is told to drop its partial buffer; the 100
                        ' ms pause gives it time to do so before the lock is released.
                        PacketBufferResetSig = True
                        Thread.Sleep(100)
                        Ptr = -2
                        Exit Do
                    End If
                End If

                System.Threading.Thread.Sleep(1)

            Loop

        End If

        If CurrentChannel = Channels.CHANNEL_ZIGBEE Then
            Thread.Sleep(5)
        End If

        sendSema.Release()
        Return Ptr

    End Function

    ''' <summary>
    ''' Works only when Bluetooth is the connected channel with its carrier up; it returns the first
    ''' non-empty reply within OBD2_TIMEOUT_REQREAD_SEC seconds, or "" when nothing came.
    ''' </summary>
    Public Function SendOBDCommand(Command As String) As String

        Dim OBDOutput As String = ""

        If Not IsClientConnected() Then
            DebugOut("OBD Connection", "Not connected")
        ElseIf Bluetooth Is Nothing OrElse Not IsCarrierConnected() Then
            DebugOut("OBD Connection", "OBD adapter has disconnected")
        ElseIf OBDSendBusy Then
            DebugOut("OBD Connection", "OBD BT Busy")
        Else
            OBDSendBusy = True

            If Bluetooth.Send(Command) < 1 Then
                DebugOut("Send OBD Packet Error", "Cleanup now")
            Else

                Dim timeout As Double
                timeout = Timer + OBD2_TIMEOUT_REQREAD_SEC

                While (Timer < timeout)

                    OBDOutput = Bluetooth.ReceiveOBD()

                    If OBDOutput.Length > 0 Then
                        ' The literal "Timeout" reply is returned to the caller unchanged.
                        If OBDOutput = "Timeout" Then
                            DebugOut("OBD Connection - Timed Out", "")
                            Exit While
                        End If

                        ' Replies of OBDBufferLength characters or more are logged as skipped, but
                        ' the string itself is still returned.
                        If OBDOutput.Length >= OBDBufferLength Then
                            DebugOut("OBD Connection - Response length exceeded. Skipped.", "")
                            Exit While
                        End If

                        DebugOut("OBD Connection - Received Data:", OBDOutput)
                        Exit While
                    End If
                End While

            End If
        End If

        OBDSendBusy = False

        Return OBDOutput

    End Function

    Public Function GetSimulator() As Simulator
        Return Demo
    End Function

    ''' <summary>
    ''' Reads and writes the baud rate only on the RS232 channel; other channels read 0 and ignore
    ''' writes.
    ''' </summary>
    Public Property Baudrate As Integer
        Get
            If CurrentChannel = Channels.CHANNEL_RS232 Then
                Return RS232.Baudrate
            End If
            Return 0
        End Get
        Set(value As Integer)
            If CurrentChannel = Channels.CHANNEL_RS232 Then
                RS232.Baudrate = value
            End If
        End Set
    End Property

    Private Sub DebugOut(header As String, Optional msg As String = "")

        On Error Resume Next

        Static timeDelta As Double = Timer()

        Dim timeNow As Double = Timer()
        Dim spaceChar As String = " "
        If header Is Nothing Then header = ""

        msg = msg.Replace(vbLf, spaceChar).Replace(vbCr, spaceChar).Replace(vbNullChar, spaceChar)

        ' Builds one tab-separated line with a wall-clock time; it is written only when ISWRITELOG
        ' is True and logFile is set.
        msg = "CCommStream [" & DateTime.Now.ToString("hh:mm:ss.fff") & "]" & vbTab & header & vbTab & msg

        If ISWRITELOG Then

            If logFile IsNot Nothing Then

                logFile.WriteLine(msg)
                logFile.Flush()

            End If

        End If

        timeDelta = Timer()

    End Sub

    ''' <summary>
    ''' Builds a new instance from the stored settings; it shares no ports, thread or packets with
    ''' this one and starts idle.
    ''' </summary>
    Public Function Clone() As Object
        Dim cloneObj As New CComStream(RS232PortName, RS232Baudrate, BluetoothPortName, ZigBeePortName, WiFiPortNumber, WiFiIPAddress, ZigBeeSerialNo, ZigBeeChannel)
        Return cloneObj
    End Function

End Class
