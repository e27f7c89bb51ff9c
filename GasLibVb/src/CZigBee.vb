Option Strict Off
Option Explicit On

''' <summary>
''' Runs two threads: one moves port text ending in CR LF into ZigBeeInbox, and one parses it into
''' responses. Commands are serialized by semaSendCommand and outgoing packets by semaWritePacket.
''' Received payloads collect in RecvBuffer for ReadBytes and ReadExisting.
''' </summary>
Public Class CZigBee
    Private Const ISDEBUG As Boolean = False
    Private Const ISWRITELOG As Boolean = False
    Private Const CRC16_STANDARD_POLYNOMIAL As UShort = &H8005
    Private Const CRC16_CHECKSUM_INITIALVALUE As UShort = 0
    Private Const DEFAULT_BAUDRATE As Integer = 115200
    Private Const DEFAULT_PANID As Integer = 58539
    Private DEFAULT_CHANNEL As Integer = 14
    Private Const TIMEOUT_ZIGBEE_ACK As Single = 2
    Private Const TIMEOUT_DEVICE_ACK_SHORT As Single = 1.5
    Private Const TIMEOUT_DEVICE_ACK_LONG As Single = 2
    Private Const MAX_PACKET_RETRIES As Integer = 0

    Private ComPort_Name As String
    Private ComPort_Baudrate As Integer
    Private AscEncoding As System.Text.Encoding
    Public WithEvents ComPort As System.IO.Ports.SerialPort
    Private thListen As System.Threading.Thread
    Private thProcessing As System.Threading.Thread
    Private DeviceSerialNo As String
    Private USBDeviceId As String
    Private OwnMACAddress As String
    Private ClientAddress As String
    Private IsConnected As Boolean
    Private HoldReception As Boolean
    Private OutPacketSeqNo As Integer
    Private LastResponseHeader As String
    Private LastResponseData As String
    Private HasNewData As Boolean
    Private RecvBuffer As String
    Private RecvLock As New Object
    Private ZigBeeInbox As String
    Private InboxLock As New Object
    Private IsInboxReading As Boolean
    Private IsClearBufferFlagged As Boolean = False
    Private TimeoutCounter As Integer
    Private StackCounter As Integer
    Private TimeOutZigbeeAck As Single = TIMEOUT_ZIGBEE_ACK
    Private TimeOutDeviceAck As Single = TIMEOUT_DEVICE_ACK_LONG
    Public IsRunning As Boolean
    Private IsProcessingPackets As Boolean = False
    Private LastRecvPacketId As Integer
    Private isMdacReceived As Boolean
    Private logFile As System.IO.StreamWriter
    Private semaSendCommand As New System.Threading.Semaphore(1, 1)
    ''' <summary>
    ''' Five slots; each MDAI message gets its own thread, at most five at once.
    ''' </summary>
    Private threadMdais(4) As System.Threading.Thread
    Private semaWritePacket As New System.Threading.Semaphore(1, 1)
    Private semaWriteCount As Integer = 0
    Private semaWritePort As New System.Threading.Semaphore(1, 1)
    Private threadSendAck As System.Threading.Thread

        ' ---------------------------------------------
        ' constructor/destructor
        ' ---------------------------------------------
    Public Sub New(ComPortName As String, DevSerialNo As String,
                    Optional ComBaudRate As Integer = DEFAULT_BAUDRATE)
        ComPort_Name = ComPortName
        ComPort_Baudrate = ComBaudRate
        IsRunning = False
        OutPacketSeqNo = 0
        StackCounter = 0
        IsInboxReading = False
        IsConnected = False
        LastRecvPacketId = -1 'no packet received
        DeviceSerialNo = DevSerialNo
        If DeviceSerialNo Is Nothing Then DeviceSerialNo = ""
        ' Code page 1252 is single-byte, so each character is one byte. Hex text is twice the
        ' character count, and the CRC covers the same bytes that StrToHex sends.
        AscEncoding = System.Text.Encoding.GetEncoding(1252)
    End Sub

    ''' <summary>
    ''' Takes effect at the next StartNetwork, from Initialize or ResetConnection.
    ''' </summary>
    Public Sub setChannel(channel As Integer)
        DEFAULT_CHANNEL = channel
    End Sub
    Public Sub Close()
        'close the zigbee ComPort.
        IsRunning = False
        If Not logFile Is Nothing Then
            Try
                logFile.Close()
            Catch ex As Exception
                'already closed
            End Try
        End If
        ' IsRunning is already false, so both loops exit on their next pass. The 100 ms sleep
        ' gives them time before they are aborted and the port is closed.
        System.Threading.Thread.Sleep(100)
        If Not thListen Is Nothing Then
            Try
                thListen.Abort()
                thListen = Nothing
            Catch ex As Exception
                'lost
            End Try
        End If
        If Not thProcessing Is Nothing Then
            Try
                thProcessing.Abort()
                thProcessing = Nothing
            Catch ex As Exception
                'lost
            End Try
        End If
        If Not ComPort Is Nothing Then
            Try
                ComPort.Close()
                ComPort = Nothing
            Catch ex As Exception
                'device removed
            End Try
        End If
    End Sub


    Public Function [Open]() As Integer
        'Starts a listening thread, sends commands over the port,
        'starts the network and waits until the network is live.
        If IsRunning Then
            ' Closing first keeps the old threads and port from running alongside the new ones.
            Call Close()
        End If
        Open = Initialize()
    End Function

    ' ---------------------------------------------
    ' listens to COM port and moves bytes to incoming ZigBee inbox buffer
    ' ---------------------------------------------
    Private Sub ListeningThread()
        Dim rawData As String, buffer As String
        Dim Ptr As Integer
        ' IsRunning stays false until the port is open and flushed; Initialize waits on this flag.
        IsRunning = False
        Try
            ' The port is created on this thread. If opening fails, the thread ends with IsRunning
            ' false.
            ComPort = New System.IO.Ports.SerialPort(ComPort_Name, ComPort_Baudrate, System.IO.Ports.Parity.None, 8)
            ComPort.Open()
            ComPort.RtsEnable = True
        Catch ex As Exception
            MsgBox("Error connecting to ZigBee at ComPort: " + ComPort_Name + vbCrLf + vbCrLf + ex.Message, vbCritical)
            GoTo ThreadExit
        End Try
        Try
            ' Discards whatever the dongle sent before this session.
            rawData = ComPort.ReadExisting
        Catch ex As Exception
            'initial flush of the stream
        End Try
        IsRunning = True
        RecvBuffer = ""
        buffer = ""
        HasNewData = False
        HoldReception = False
        TimeoutCounter = 0
        ZigBeeInbox = ""
        IsInboxReading = False
        Do
            ' GetData sets HoldReception while it takes RecvBuffer; reading pauses meanwhile and
            ' the bytes stay in the port's buffer.
            If Not HoldReception Then
                rawData = ""
                Try
                    rawData = ComPort.ReadExisting() 'get the last bytes from the ComPort
                Catch ex As Exception
                    Exit Do 'device could have been unplugged
                End Try
                If rawData.Length > 0 Then
                    buffer = buffer + rawData
                    TimeoutCounter = 0
                End If
                ' ReadInbox sets IsInboxReading while it takes the inbox; new bytes then stay in
                ' the local buffer until the next pass.
                If buffer.Length > 0 And Not IsInboxReading Then
                    IsInboxReading = True
                    'Get the last <CR><LF> in buffer
                    Ptr = InStrRev(buffer, vbCrLf)
                    If Ptr > 0 Then
                        ' InStrRev is 1-based, so Ptr-1 is the 0-based index of the CR. For "+AB"
                        ' CR LF "+C", Ptr is 4: "+AB" goes to the inbox and "+C" stays in the
                        ' buffer until its own CR LF arrives. Earlier CR LF pairs stay in the text
                        ' and are stripped in ProcessResponse.
                        rawData = buffer.Substring(0, Ptr - 1) 'from start to the last CRLF
                        buffer = buffer.Substring(Ptr + 1) 'from CR+LF onwards 
                        SyncLock InboxLock
                            ZigBeeInbox += rawData 'processed bytes
                        End SyncLock
                    Else
                        'no <CR><LF> found. try finding the last '+'
                        Ptr = InStrRev(buffer, "+")
                    End If
                    IsInboxReading = False
                End If
            End If
            If Not IsRunning Then Exit Do
            TimeoutCounter += 1
            System.Threading.Thread.Sleep(1)
        Loop
ThreadExit:
        IsRunning = False
        ' The thread ends itself through Abort; Close may also abort it from outside.
        System.Threading.Thread.CurrentThread.Abort()
    End Sub

    ' ---------------------------------------------
    ' Get all the bytes from zigbee inbox and clear the buffer
    ' ---------------------------------------------
    Private Function ReadInbox() As String
        ' Returns empty while the listener is writing to the inbox, and the caller tries again on
        ' its next pass.
        If IsInboxReading Then
            ReadInbox = ""
            Exit Function
        End If
        IsInboxReading = True
        If ZigBeeInbox Is Nothing Then ZigBeeInbox = ""
        SyncLock InboxLock
            ReadInbox = ZigBeeInbox 'grab content
            ZigBeeInbox = "" 'empty the inbox for next writes
        End SyncLock
        IsInboxReading = False
    End Function

    ' -------------------------------------------------------------------------------------------------------
    ' this thread keeps checking for zigbee inbox data and sends it to process -- user calls
    ' -------------------------------------------------------------------------------------------------------
    Private Sub ProcessingThread()
        Dim buffer As String
        Do
            If Not IsRunning Then Exit Do
            ' A batch may hold several messages; only text up to a CR LF ever reaches the inbox.
            buffer = ReadInbox()
            If buffer.Length > 0 Then
                IsProcessingPackets = True
                ProcessResponse(buffer)
                IsProcessingPackets = False
            End If
            System.Threading.Thread.Sleep(1)
        Loop
        IsRunning = False
        Try
            System.Threading.Thread.CurrentThread.Abort()
        Catch ex As Exception
            'it is ok -- maybe running under IDE
        End Try
    End Sub

    Public Function Initialize() As Integer 'long
        '----------------------------------------------
        ' opens the COM port
        '  starts a thread for listing all the characters from the ZigBee gateway
        '  sends a command for identification string
        '  waits until the ZigBee USB dongle responds with the identification code
        '----------------------------------------------
        If Not thListen Is Nothing Then
            If thListen.IsAlive Then Call Close()
        End If
        Try
            thListen = New System.Threading.Thread(AddressOf ListeningThread)
        Catch ex As Exception
            GoTo ExitWithError
        End Try
        Try
            thListen.Start()
        Catch ex As Exception
            GoTo ExitWithError
        End Try
        ' Waits a fixed second, then spins until the listener is running or has died.
        System.Threading.Thread.Sleep(1000) 'wait for the listed thread to start running

        Do
        Loop While thListen.IsAlive And Not IsRunning

        ' IsRunning is set only after the port opened, so false here means the open failed.
        If Not IsRunning Then
            MsgBox("Could not access Zigbee device at port: " + ComPort_Name, vbCritical)
            GoTo ExitWithError
        End If

        Try
            thProcessing = New System.Threading.Thread(AddressOf ProcessingThread)
        Catch ex As Exception
            GoTo ExitWithError
        End Try
        Try
            thProcessing.Start()
        Catch ex As Exception
            GoTo ExitWithError
        End Try

        'inital states
        USBDeviceId = ""
        ClientAddress = ""
        IsConnected = False
        OwnMACAddress = ""

        OutPacketSeqNo = 0 'serial number
        StackCounter = 0 'number of responses to find
        LastRecvPacketId = -1

        ' USBDeviceId is set only by a DVRC reply. Without one, the session is closed and -1 is
        ' returned.
        SendCommand("+DVRR", "DVRC")
        GetResponse()
        If USBDeviceId = "" Then 'not recognized
            MsgBox("Faild to communicate with the zigbee USB dongle." & vbCrLf + vbCrLf _
                   + "The attached device at port '" + ComPort_Name + _
                   "' is either not a UZBee device, or it has not been activated." & vbCrLf + vbCrLf _
                   + "If you are sure this it is zigbee USB dongle connected to port " + ComPort_Name + _
                   ", please remove the zigbee USB device and insert it back and then try connecting again.",
                   MsgBoxStyle.Critical,
                   "Cannot communicate using zigbee"
                   )

            GoTo ExitWithError
        End If

        'turn OFF password protection
        SendCommand("+DMCR", "")
        GetResponse()

        'now start network
        StartNetwork(DEFAULT_CHANNEL, DEFAULT_PANID)
        ' 1 means the dongle answered; whether the network came up is not checked.
        Initialize = 1
        Exit Function
' Every failure closes the threads and the port and returns -1.
ExitWithError:
        Call Close()
        Initialize = -1
    End Function

    ' ---------------------------------------------
    ' Wait Zigbee to connect to a new Zigbee device
    ' ---------------------------------------------
    Public Sub ResetConnection()
        ClientAddress = ""
        IsConnected = False
        ' The next packet goes out with sequence number 1.
        OutPacketSeqNo = 0
        StartNetwork(DEFAULT_CHANNEL, DEFAULT_PANID)
    End Sub

    ' ---------------------------------------------
    ' helper function for sending commands to the USB dongle
    ' ---------------------------------------------
    Private Function SendCommand(cmd As String, AckResponseTag As String, Optional ProcessCmd As Boolean = False) As Integer
        'one command is sent and the response is awaited until timeout.
        Dim RetVal As Integer
        Dim LastInLength As Integer
        ' This local hides the field of the same name that ListeningThread uses.
        Dim TimeoutCounter As Integer
        Dim AttemptNo As Integer
        Dim IsAcked As Boolean

        RetVal = 0 'Timeout

        If Not IsRunning Then Exit Function 'timeout
        If ComPort Is Nothing Then Exit Function 'timeout

        ' Serializes commands from callers, ack threads and MDAI handler threads. Every path after
        ' this point must reach LabelExit to release it.
        semaSendCommand.WaitOne()

        ' Cleared before sending, so an MDAC left over from an earlier packet is not taken as the
        ' answer to this one.
        If AckResponseTag = "MDAC" Then
            isMdacReceived = False
        End If
        'For now, timeouts are handled by the 1000 loops passing.

        LastInLength = ZigBeeInbox.Length
        TimeoutCounter = 0
        LastResponseHeader = ""
        AttemptNo = 0
        ' Resends until WaitUntilReceived finds the tag, with at most four sends. An empty tag
        ' means a single send with no wait for a reply.
        Do
            AttemptNo += 1
            LastResponseHeader = ""
            LastResponseData = ""
            Try
                Call WriteComPort(cmd + vbCrLf)
            Catch ex As Exception
                RetVal = -1
                GoTo LabelExit
            End Try

            ' Waits up to about 1000 passes of 1 ms, ending early once the inbox length changes or
            ' any response header is recorded.
            Do
                If LastInLength <> ZigBeeInbox.Length Then Exit Do
                If LastResponseHeader <> "" Then Exit Do
                TimeoutCounter += 1
                If TimeoutCounter > 1000 Then Exit Do
                System.Threading.Thread.Sleep(1)
            Loop
            IsAcked = AckResponseTag.Length = 0 OrElse WaitUntilReceived(AckResponseTag)
        Loop While Not IsAcked AndAlso AttemptNo < 4

        ' Returns 1 on success, -2 when four sends got no reply, -1 if the port write throws, and 0
        ' when not running or there is no port.
        If Not IsAcked Then
            RetVal = -2
        Else
            RetVal = 1
        End If

LabelExit:
        semaSendCommand.Release()

        SendCommand = RetVal
    End Function

    ' ---------------------------------------------
    ' helper function for processing messages from the USB dongle
    ' ---------------------------------------------
    Public Sub ProcessResponse(ResponseString As String)
        ' Called by the zigbee processing thread to handle the response.
        '    Every command can lead to many different responses, depending on the
        '    context. StackCount specifies the expected number of responses,
        '    as several commands generate a set of responses.

        '    Also, not all responses are direct answers to, but some are events
        '    generated by the radio. This is why they must all be process on
        '    a buffered response queue; and the command reacts correspondingly
        '    by consuming the buffer entry.

        '    Each message begins with a '+', then followed by a response code.
        '    Some messages end after the response code, while some contain
        '    payload data, separated by an '=' sign.

        'zigbee response messages and tokens
        '   to identify the unique id of the USB module, send 
        '   +DVRR<CRLF>, and get response '+DVRC=<id>'

        On Error Resume Next

        Dim OneString As String
        If ResponseString Is Nothing Then Exit Sub
        If ResponseString.Length = 0 Then Exit Sub

        'break apart the string buffer into individual messages
        Dim TempString As String()
        ' Splitting on "+" gives one piece per message. The piece before the first "+" is empty
        ' and skipped, and the "+" is put back below.
        TempString = Split(ResponseString, "+")


        Dim junkString As String
        Dim header As String
        Dim data As String
        Dim Ptr As Integer

        For i As Integer = 0 To TempString.Length - 1
            Do
                junkString = TempString(i).Replace(vbCr, "").Replace(vbLf, "")
                If junkString.Length = 0 Then Exit Do

                'no more messages except the first will have the '+' sign
                OneString = "+" + junkString

                DebugOut("Proc:", OneString)
                If OneString.IndexOf("+", 2) > 0 Then 'bad message. more than one '+' found
                    DebugOut("Invld Response: " & OneString)
                End If
                If OneString.Substring(0, 1) <> "+" Then
                    DebugOut("Invld Response: " & OneString)
                    Continue For
                End If

                Ptr = OneString.IndexOf("=")
                If Ptr > 0 Then
                    ' For "+DVRC=1234 56", Ptr is 5, header is "DVRC" and data is "1234 56".
                    header = OneString.Substring(1, Ptr - 1) 'get the header
                    data = OneString.Substring(Ptr + 1) 'get the data payload excluding the '=' sign

                    'now handle the one message. Another function that handles based on response-data table, 
                    'filtering of irrelevant messages
                    'handle non-interest or irrelevant messages
                    If data.IndexOf("=") >= 0 Then
                        Continue For
                    End If

                    HandleResponse(header, data)
                Else
                    DebugOut("Invld Response: " & OneString)
                End If
                Exit Do
            Loop

            ' Set by ClearBuffer; the rest of this batch is discarded.
            If IsClearBufferFlagged Then
                IsClearBufferFlagged = False
                Exit For 'clear all reponse
            End If

        Next
    End Sub

    Private Sub HandleResponse(header As String, data As String)
        On Error Resume Next

        header = header.ToUpper
        ' Every handled message counts StackCounter down, never below zero.
        StackCounter -= 1
        If StackCounter < 0 Then StackCounter = 0
        ' Set before the Select, so GetResponse and WaitUntilReceived also see headers that are
        ' otherwise ignored.
        LastResponseHeader = header
        LastResponseData = data

        Select Case header
                ' ---------------------- USB dongle 
            Case "DVRC" 'get serial no of the USB dongle
                StripDeviceID(data)
            Case "DGMC" 'get own DEV AES-128 encrypted mac address
                StripOwnAddress(data)
            Case "DMCC"
                StripOwnAddress(data)

                ' -------------------- automatic responses, not dependent on sent commands
            Case "PDAI"
                HandlePDAI(data)
            Case "MDAI"
                HandleMDAI(data)
            Case "MDAC"
                'an acknowledgement was sent by the recipient
                isMdacReceived = True
                Return
            Case "MSTC" 'ignore
                Return
            Case "MSRC" 'ignore
                Return
            Case Else
                Return
        End Select

        DebugOut("? " + header, data)

    End Sub

    ' ---------------------------------------------
    ' strips the device id after a "+DVRC" notification
    ' ---------------------------------------------
    Private Sub StripDeviceID(data As String)
        If data Is Nothing Then Exit Sub
        Dim Ptr As Integer = data.IndexOf(" ")
        If Ptr > 0 Then data = data.Substring(0, Ptr)
        USBDeviceId = data
    End Sub

    ' ---------------------------------------------
    ' strips the device mac address after a "+DGMC" or "+DMCC" notification
    ' use: data = DMCC<-myMACAddress>
    ' ---------------------------------------------
    Private Sub StripOwnAddress(data As String)
        If data Is Nothing Then Exit Sub
        OwnMACAddress = data
    End Sub

    ' ---------------------------------------------
    ' processes the point data received "+PDAI="
    ' this is called when a new data has arrived.
    ' ---------------------------------------------
    Private Sub HandlePDAI(data As String)
        On Error Resume Next


        'check data validity
        If ClientAddress.Length > 0 Then Exit Sub
        If data Is Nothing Then Exit Sub
        If data.Length < 48 Then Exit Sub

        'decompose
        Dim ProfileID As String = data.Substring(8, 4)
        Dim ClusterID As String = data.Substring(12, 16)
        Dim PanID As String = data.Substring(28, 16)
        ' The payload is what lies between the first 44 hex characters and the last 10.
        Dim PayLoad As String = data.Substring(44, data.Length - 44 - 4 - 4 - 2)
        Dim LQI As String = data.Substring(data.Length - 6 - 4, 2)

        'convert to ascii
        PayLoad = HexToStr(PayLoad)

        DebugOut("Payload=", PayLoad)

    End Sub

    Private Function WaitUntilReceived(strFind As String) As Boolean
        Dim LoopLimit As Integer 'long'maximum number Of Do loops Using the wait interval being used (not the normal timeout value)
        Dim LoopInterval As Double 'single'number of seconds to wait inside the Do loop
        Dim EndTime As Double 'short'value used to time out
        Dim intDelay As Integer 'short'value used to pass the loop interval to the Sleep function (in milliseconds)
        Dim Pass As Integer 'int16'counts time outs (loops) 

        'Note: Care should be taken when changing this loop. If edited to contain DoEvents, then
        ' the tiemout delay WILL be shorter (which could disable the timeout feature all together

        'overal timeout and loop wait interval are now calculated from existing
        'timeout variables. This may change in the future...

        LoopInterval = 0.001 'delay in seconds for each pass of the loop

        On Error Resume Next

        ' MDAI waits TimeOutDeviceAck seconds and every other tag waits TimeOutZigbeeAck. A
        ' timeout of zero means a single pass.
        If strFind = "MDAI" Then
            'For device acknowledgement (no need to set them every time because they don't get set by user)
            If TimeOutDeviceAck = 0 Then
                LoopLimit = 0
            Else
                If LoopInterval = 0 Then LoopInterval = 0.02
                LoopLimit = TimeOutDeviceAck / LoopInterval
            End If
        Else
            'for zigbee module acknowledgement
            If TimeOutZigbeeAck = 0 Then
                LoopLimit = 0
            Else
                If LoopInterval = 0 Then LoopInterval = 0.02
                LoopLimit = TimeOutZigbeeAck / LoopInterval
            End If
        End If


        'intDelay represents the LoopInterval in milliseconds so they can be compared
        EndTime = Microsoft.VisualBasic.Timer + LoopLimit * LoopInterval
        intDelay = LoopInterval * 1000 'convert to ms

        Pass = 0

        Do
            DebugOutLoops("WaitUntilReceived", _
                                 "Waiting for " & strFind & "...")

            ' The raw inbox is searched first, before the processing thread consumes it, so a tag
            ' can match while still unparsed.
            If Not ZigBeeInbox Is Nothing Then
                If ZigBeeInbox.Length > 0 Then
                    If ZigBeeInbox.IndexOf(strFind) >= 0 Then 'string found
                        WaitUntilReceived = True
                        Exit Do
                    End If
                End If
            End If

            ' For MDAC only the flag counts; other tags also match on the last parsed header.
            If strFind = "MDAC" Then
                If isMdacReceived Then
                    WaitUntilReceived = True
                    Exit Do
                End If
                Pass = Pass + 1 'count the time delays
                GoTo WFR_Continue

            'check recieve buffer
            'don't bother wih response, since ZigBeeInbox already contains it
            ElseIf LastResponseHeader = strFind Then
                WaitUntilReceived = True
                Exit Do
            End If

WFR_Continue:  'leave loop if timed out

            ' On timeout the function returns its default, False.
            If Microsoft.VisualBasic.Timer > EndTime Then
                Exit Do
            End If

            'Sleep (delay time in ms)
            System.Threading.Thread.Sleep(intDelay) 'suspend execution for the loop interval

        Loop

    End Function

    Private Sub ThreadHandleMdai(param As Object)
        Dim data As String = CStr(param)
        'data contains at least 2 messages, separated by "+" sign
        'Example:
        '+MDAI=0700010026013030C915A72701000000200C15A7270100000001200200120E696E2D02200100FFC5004EA9 + MDAC=150500022009
        'get the next MDAI message, that follows after the MDAI currently processed
        On Error Resume Next
        If ClientAddress = "" Then Exit Sub
        ' Messages shorter than 52 hex characters (13 * 4) are dropped without an acknowledgement.
        If data.Length < 13 * 4 Then Exit Sub

        'Split to header=data
        Dim ProfileID As String = data.Substring(8, 4)
        Dim ClusterID As String = data.Substring(2 * 8, 16)
        Dim PanID As String = data.Substring(4 * 8, 16)
        Dim DataType As String = data.Substring(6 * 8, 4)
        ' Offsets are in hex characters: profile at 8, cluster at 16, PAN at 32, data type at 48.
        ' Everything from 56 on is the payload, then a 1-byte id and a 2-byte CRC.
        Dim PayLoadCRCLQI As String = data.Substring(7 * 8)
        If PayLoadCRCLQI.Length <= 5 Then Exit Sub
        'Split payload, CRC and LQI
        Dim LQI As String = PayLoadCRCLQI.Substring(PayLoadCRCLQI.Length - 2 * 3, 2 * 1)
        Dim RecvCRC As String = PayLoadCRCLQI.Substring(PayLoadCRCLQI.Length - 2 * 2, 2 * 2)
        PayLoadCRCLQI = PayLoadCRCLQI.Substring(0, PayLoadCRCLQI.Length - 2 * 3)
        'convert Payload to ASCII
        Dim PayLoad As String = HexToStr(PayLoadCRCLQI)

        'check for duplicates
        Dim PrevRecvPacketId As Integer = LastRecvPacketId
        If PayLoad.Length > 0 Then
            Dim ThisRecvPacketId As Integer = -1
            ThisRecvPacketId = CInt("&H" & LQI)
            ' Only the last id is remembered, so a repeat is caught only when it follows directly.
            ' A repeat is acknowledged again but not appended to RecvBuffer.
            If LastRecvPacketId = ThisRecvPacketId Then
                DebugOut("Detected duplicate packet: " & ThisRecvPacketId, " payload:" & PayLoad.Length)
                GoTo AckMessage
            Else
                LastRecvPacketId = ThisRecvPacketId
            End If
        End If

        If PayLoad.Length > 0 Then
            DebugOut("Payload=", PayLoad.Replace(vbCr, "").Replace(vbLf, ""))
        End If

        'Check CRC
        Dim MyCRC As UInt16 'unsigned 16-bit
        Dim MyCRCString As String 'CRC as a string
        MyCRC = GetCRC16(PayLoad)
        ' IntToHex gives upper-case digits, so the received CRC text must also be upper case to
        ' match.
        MyCRCString = IntToHex(MyCRC, 4)

        ' The 16-character cluster field is compared with the locked client address. Payloads from
        ' any other address are not buffered, but they are still acknowledged when non-empty.
        If ClusterID = ClientAddress Then 'valid message
            If MyCRCString <> RecvCRC Then
                If PayLoad.Length > 0 Then
                    DebugOut("CRC ERR", RecvCRC & " != " & MyCRCString)
                End If
                ' On a CRC mismatch no acknowledgement is sent, so the sender gets no reply for
                ' this packet.
                LastRecvPacketId = PrevRecvPacketId
                Exit Sub 'leave the mesage because of CRC error. To be detected in descriptor record reading loop
            Else
                ' An empty payload, like the frames SendAck builds, is neither buffered nor
                ' acknowledged.
                If PayLoad.Length = 0 Then Exit Sub
                DebugOut("Data:", PayLoad.Replace(vbCr, "").Replace(vbLf, ""))
                System.Threading.Monitor.Enter(RecvLock)
                HasNewData = True
                RecvBuffer += PayLoad 'cue in the payload
                System.Threading.Monitor.Exit(RecvLock)
            End If
        End If

AckMessage:
        If PayLoad.Length > 0 Then
            ' The id byte is sent back in the acknowledgement together with the received CRC text.
            SendAck(Convert.ToByte(LQI, 16), RecvCRC)
        End If

        'things like DGFC monitor packets are non-interested data which should not be acknowledged.
        'Acknowledging anyway can crash the gasrecorder app if it should not expect this kind of data.
    End Sub

    Private Sub HandleMDAI(data As String)
        Dim TargetThreadId As Integer = -1
        ' Spins without sleeping until one of the five slots holds no thread or a finished one.
        ' This runs on the processing thread, so no further responses are handled while all five
        ' are busy.
        Do While TargetThreadId = -1
            Dim t1 As System.Threading.Thread

            For i As Integer = 0 To threadMdais.Length - 1
                t1 = threadMdais(i)
                If t1 Is Nothing Then
                    TargetThreadId = i
                    Exit For
                ElseIf Not t1.IsAlive Then
                    TargetThreadId = i
                    Exit For
                End If
            Next
        Loop

        If TargetThreadId >= 0 Then
            threadMdais(TargetThreadId) = New System.Threading.Thread(AddressOf ThreadHandleMdai)
            threadMdais(TargetThreadId).Start(data)
        End If
    End Sub

    ''' <summary>
    ''' Empties the inbox and makes ProcessResponse drop the rest of its current batch.
    ''' </summary>
    Private Sub ClearBuffer()
        ReadInbox()
        IsClearBufferFlagged = True
    End Sub

    Private Sub StartNetwork(channel As Integer, panid As Integer)
        On Error Resume Next
        Dim tmpstr As String
        'setup radio parameters
        'request stack setup
        tmpstr = "+MSTR=530000"
        SendCommand(tmpstr, "MSTC")
        GetResponse()

        'select network to join/form
        tmpstr = "+MSRR=" & _
            "01000000" & FlipHexOrder(IntToHex(panid, 4)) & _
            IntToHex(channel, 2) & "00000000000F0F"

        SendCommand(tmpstr, "")
        GetResponse()

        'set the channel
        tmpstr = "+MSTR=" & "00" & IntToHex(channel, 2)
        SendCommand(tmpstr, "MSTC")
        GetResponse()

        ' Without a serial number no client is locked; this MSTR clears the destination so any
        ' client may answer.
        If DeviceSerialNo.Length = 0 Then 'no serial number attachable. will broadcast and get a response from any client
            'To disable destination address (reset to FF FF)
            tmpstr = "+MSTR=5101"
            SendCommand(tmpstr, "MSTC")
            GetResponse()
        Else 'lock and await
            ClientAddress = GetMacFromSerial(DeviceSerialNo)

            TimeOutDeviceAck = TIMEOUT_DEVICE_ACK_SHORT
            If ClientAddress.Length > 0 Then
                ' Connected only when a client address could be derived and the port is running.
                ' No exchange with the client happens here.
                If IsRunning Then IsConnected = True
            End If
            TimeOutDeviceAck = TIMEOUT_DEVICE_ACK_LONG
        End If
    End Sub

    Private Function GetMacFromSerial(serialNo As String) As String
        If serialNo Is Nothing Then Return ""
        If serialNo.Length = 0 Then Return ""
        Dim sn As Integer
        Try
            If Not IsNumeric(serialNo) Then Return ""
        Catch ex As Exception
            Return ""
        End Try
        Try
            sn = CInt(serialNo)
        Catch ex As Exception
            Return ""
        End Try
        'convert sn to 4-byte hex string
        serialNo = FlipHexOrder(IntToHex(sn, 4))

        ' Serial "4660" (hex 1234) is reversed to "3412" and the fixed tail is appended, giving
        ' "341200001205CDAB". That is 16 hex characters, the width of the address field in
        ' incoming frames. An empty result leaves IsConnected false and makes ThreadHandleMdai
        ' ignore every message.
        GetMacFromSerial = serialNo & "00001205CDAB"
    End Function
    ' ----------------------------------------------------------------------------
    ' Acknowledgement code
    ' ----------------------------------------------------------------------------
    Private Function crc16_shiftbyte(currentchecksum As UInt16, data As Byte) As UInt16
        On Error Resume Next
        Dim i As Short
        Dim bitmask As Byte
        Dim oldbit15 As UInt16

        For i = 7 To 0 Step -1
            'i indicates the shifts to fetch the number.
            'i=0 is the LSB

            'shift checksum to the left
            'the MSB (bit 15) is lost, it is remembered if it was a 1 in bit15
            oldbit15 = currentchecksum And CUInt(2 ^ 15)
            ' The UInt16 shift drops the old bit 15, which is why it is saved first.
            currentchecksum = currentchecksum << (1) 'i think this will shift the MSB out

            'add the next bit in the LSB
            'the bit being shifted is using the bitmask. It is placed in the LSB of the new checksum
            bitmask = 1 << (i And 7)
            If (data And bitmask) Then currentchecksum = currentchecksum Or 1

            'if the old bit15 is 1, then XOR is applied
            If oldbit15 > 0 Then currentchecksum = currentchecksum Xor CRC16_STANDARD_POLYNOMIAL
        Next i

        crc16_shiftbyte = currentchecksum

    End Function

    Private Function GetCRC16(PayLoad As String) As UInt16
        'Returns 2 Bytes CRC 16 Using the Standard Zigbee Polynomial
        On Error Resume Next

        Dim i As Integer 'long  'to take care of underflow with byte
        Dim currentchecksum As UInt16  '16-bit UINT checksum is being calculated

        'Initialize the CRC value
        currentchecksum = crc16_shiftbyte(CRC16_CHECKSUM_INITIALVALUE, 0) 'reset by calling shiftbyte twice w data=0

        'The string is converted to a byte array
        Dim bytesPayLoad As Byte()
        bytesPayLoad = AscEncoding.GetBytes(PayLoad)

        'Read each byte of the payload
        For i = 0 To bytesPayLoad.Length - 1
            'Calculate the CRC without reflection or final XOR
            currentchecksum = crc16_shiftbyte(currentchecksum, bytesPayLoad(i))

        Next i

        GetCRC16 = currentchecksum
    End Function

    Public Function Write(ByRef PayLoad As String, Optional IsFromThread As Boolean = True) As Integer
        On Error Resume Next

        'loop write packets until buffer has been sent through
        If PayLoad Is Nothing Then Return 0
        If PayLoad.Length = 0 Then Return 0

        Dim PacketMaxLength As Integer = 80
        Dim FilledLength As Integer = 0
        Dim SendBuffer As String
        Dim RetVal As Integer

        ' Sends in chunks of 80 characters, the last one shorter, so 200 characters go as 80, 80
        ' and 40. Each chunk is resent once on failure, and a chunk that still fails stops the
        ' loop.
        Do
            ' Payloads under 80 characters go as one packet.
            If PayLoad.Length < PacketMaxLength Then
                RetVal = WritePacket(PayLoad, IsFromThread)
                FilledLength += PayLoad.Length
            Else 'packet payload
                If FilledLength + PacketMaxLength > PayLoad.Length Then 'reduce the last packer
                    PacketMaxLength = PayLoad.Length - FilledLength
                End If
                SendBuffer = PayLoad.Substring(FilledLength, PacketMaxLength)
                RetVal = WritePacket(SendBuffer, IsFromThread) 'write atleast once
                If RetVal < 1 Then 'resend buffer once more
                    RetVal = WritePacket(SendBuffer, IsFromThread)
                End If
                FilledLength += PacketMaxLength
            End If
            If RetVal < 1 Then 'error in sending
                Exit Do
            End If
            If FilledLength >= PayLoad.Length Then Exit Do
        Loop

        ' Returns the last packet's result: 1 when everything was sent, 0 otherwise.
        Write = RetVal
    End Function

    Private Function WritePacket(ByRef PayLoad As String, Optional IsFromThread As Boolean = True) As Integer
        If Not IsRunning Then Return 0
        If PayLoad Is Nothing Then Return 0
        If PayLoad.Length = 0 Then Return 0

        Dim NwkID As String
        Dim LenTrailer As String 'hex string 
        Dim FullPayLoad As String
        Dim crc16value As UInt16 'carries the crc value
        Dim crc16Str As String
        Dim HexPayLoad As String
        Dim RetVal As Integer
        Dim AttemptNo As Integer
        Dim InboxCheckCounter As Integer

        On Error Resume Next

        ' One packet at a time; both Write overloads pass through this lock.
        semaWritePacket.WaitOne()
        semaWriteCount += 1

        RetVal = 0

        InboxCheckCounter = 0
        ' Neither wait has a limit. Sending starts only once the inbox is empty and no batch is
        ' being processed. The counters only pace a debug note every 100 passes.
        Do While ZigBeeInbox IsNot Nothing AndAlso ZigBeeInbox.Length > 0
            System.Threading.Thread.Sleep(1)
            InboxCheckCounter = InboxCheckCounter + 1

            If InboxCheckCounter > 100 Then
                DebugOut("WritePacketLoop:ZigbeeInboxCheck")
                InboxCheckCounter = 0
            End If
        Loop

        InboxCheckCounter = 0
        Do While IsProcessingPackets
            System.Threading.Thread.Sleep(1)
            InboxCheckCounter = InboxCheckCounter + 1

            If InboxCheckCounter > 100 Then
                DebugOut("WritePacketLoop:ProcessThreadCheck")
                InboxCheckCounter = 0
            End If
        Loop

        crc16value = GetCRC16(PayLoad)

        OutPacketSeqNo += 1
        ' Sequence numbers run from 1 to 250, then wrap to 1.
        If OutPacketSeqNo > 250 Then OutPacketSeqNo = 1
        NwkID = FlipHexOrder(IntToHex(DEFAULT_PANID, 4))
        ' The length counts the payload bytes plus the trailing sequence byte and the 2-byte CRC,
        ' so "AB" gives "05".
        LenTrailer = IntToHex(PayLoad.Length + 3, 2) 'format to 2 bytes 
        HexPayLoad = StrToHex(PayLoad)
        crc16Str = IntToHex(crc16value, 4) 'formatth the crc value t 4 bytes

        ' With PAN id 58539 (E4AB), NwkID is "ABE4". The frame holds the length, fixed fields, own
        ' address, client address, PAN id and sequence, then the payload as hex, then the sequence
        ' and CRC again.
        FullPayLoad = "+MDAR=" + LenTrailer + "000100" + NwkID + "0303"
        FullPayLoad = FullPayLoad + OwnMACAddress + ClientAddress + NwkID + IntToHex(OutPacketSeqNo, 2) + HexPayLoad
        FullPayLoad = FullPayLoad + IntToHex(OutPacketSeqNo, 2) + crc16Str

        AttemptNo = 0
        Do
            RetVal = 1
            DebugOut("Out:", PayLoad.Replace(vbCrLf, ""))

            ' Success needs the dongle's MDAC and then an MDAI in the inbox within the device
            ' timeout. If either is missing, 0 is returned.
            If SendCommand(FullPayLoad, "MDAC") < 1 Then 'timeout
                RetVal = 0
                DebugOut("SendCmd", "MDAR send error")
                Exit Do
            End If

            ' wait for MDAI. If MDAI found, exit
            '(Zigbee modules would get MDAI from memory after previous sendings) 
            ' otherwise, continue if MDAI not found
            Dim MdaiFound As Boolean

            MdaiFound = WaitUntilReceived("MDAI")
            If Not MdaiFound Then
                AttemptNo += 1
                If AttemptNo <= 0 Then
                    DebugOut("MDAI not found... OutRetryNo:", AttemptNo.ToString)
                    System.Threading.Thread.Sleep(10)
                    Continue Do
                End If
                RetVal = 0
                Exit Do
            Else
                DebugOut("MDAI is found at retry: ", AttemptNo.ToString)
                Exit Do
            End If
        Loop

        semaWriteCount -= 1
        semaWritePacket.Release()
        WritePacket = RetVal
    End Function

    Public Function Write(ByRef Bytes As Byte(), Offset As Integer, Count As Integer) As Integer
        Dim Packet As String
        On Error Resume Next
        OutPacketSeqNo += 1 'serial number
        If OutPacketSeqNo > 250 Then OutPacketSeqNo = 1
        ' Decoded with the same single-byte encoding that is used for hex, CRC and ReadBytes.
        Packet = AscEncoding.GetString(Bytes, Offset, Count)
        Write = Write(Packet, False)
    End Function

    Private Sub WriteComPort(msg As String)
        ' If the port lock is not free within 30 ms, the message is dropped without an exception,
        ' so callers see no write error.
        If semaWritePort.WaitOne(30) Then
            Try
                ComPort.Write(msg)
            Finally
                semaWritePort.Release()
            End Try
        End If
    End Sub
    Private Sub SendAck(PackID As Integer, crc16Value As String)
        On Error Resume Next
        Dim NwkID As String
        Dim CmdStr As String

        ' this is a special acknowledgement packet, with payload = ""
        NwkID = FlipHexOrder(IntToHex(DEFAULT_PANID, 4))
        ' The ack frame has length 03 and no payload: the received id twice, then the received CRC
        ' text unchanged.
        CmdStr = "+MDAR=" + "03" + "000100" + NwkID + "0303" ' ZigBeeFixSegment
        CmdStr = CmdStr + OwnMACAddress + ClientAddress + NwkID + IntToHex(PackID, 2)

        'Zigbee 1.1 expects this code to part of the payload, in reversed order
        CmdStr += IntToHex(PackID, 2) + crc16Value

        ' Only one ack thread runs at a time; an ack requested while one is still sending is
        ' dropped.
        If Not threadSendAck Is Nothing Then
            If threadSendAck.IsAlive Then 'no need to do it so many times
                DebugOut("Send ack abort", "another process already sending the ack")
                Exit Sub
            End If
        End If
        threadSendAck = New System.Threading.Thread(AddressOf SendAckThread)
        threadSendAck.Start(CmdStr)

    End Sub

    Private Sub SendAckThread(cmd As Object)
        ' Goes through SendCommand, so it waits for any command in progress and resends up to four
        ' times while no MDAC arrives.
        SendCommand(CStr(cmd), "MDAC")
    End Sub

    Private Function GetResponse() As String
        If Not IsRunning Then Return ""
        Dim TimeoutCounter As Single 'long'counts timeouts
        On Error Resume Next
        TimeoutCounter = 0

        LastResponseHeader = ""
        LastResponseData = ""
        Do
            ' Any parsed header ends the wait, not only the one for the last command. It runs
            ' about 100 passes of 10 ms, roughly 1 s.
            If LastResponseHeader <> "" Then Return LastResponseData


            TimeoutCounter = TimeoutCounter + 1
            System.Threading.Thread.Sleep(10)

            DebugOutLoops("GetResponse", "Running...")
            If TimeoutCounter > 100 Then Exit Do
        Loop
        DebugOut("GetResponse", "No response found")
        Return ""
    End Function

    Public Function BytesToRead() As Integer
        On Error Resume Next
        If RecvBuffer Is Nothing Then Return 0
        BytesToRead = RecvBuffer.Length
    End Function

    Private Function GetData() As String
        On Error Resume Next
        'Wait until something is in the RecvBuffer

        If Not IsRunning Then Return ""

        Dim TimeoutCounter As Single 'long'counts timeouts
        TimeoutCounter = 0
        GetData = ""
        Do
            If HasNewData Then
                ' HoldReception stops the listener while RecvBuffer is taken and emptied.
                HoldReception = True

                If RecvBuffer.Length > 0 Then
                    System.Threading.Monitor.Enter(RecvLock)
                    GetData = RecvBuffer
                    RecvBuffer = ""
                    HasNewData = False
                    System.Threading.Monitor.Exit(RecvLock)
                    HoldReception = False
                    Exit Do
                End If
                HoldReception = False
            End If

            TimeoutCounter = TimeoutCounter + 1
            System.Threading.Thread.Sleep(5)

            DebugOutLoops("GetData", "Running...")
            ' About 60 passes of 5 ms, roughly 0.3 s; after that "" is returned.
            If TimeoutCounter > 60 Then Exit Do
        Loop
        Return GetData
    End Function

    Public Function ReadBytes(ByRef buffer As Byte(), Ptr As Integer) As Integer
        ' Buffer is variable, and is resized if the data to be inserted is longer
        On Error GoTo ReadBytes_ERRORHANDLER

        'determine numer of items to read
        Dim RetVal As Integer
        'cueIn the output into the buffer
        Dim ItemCount As Integer
        RetVal = BytesToRead()
        If RetVal > 0 Then
            Dim DataBuffer As Byte()
            DataBuffer = AscEncoding.GetBytes(GetData())
            ItemCount = DataBuffer.Length
            ' The buffer grows to fit: Ptr 10 with 5 new bytes turns a 12-byte buffer into 15
            ' bytes.
            If ItemCount + Ptr > buffer.Length Then
                ReDim Preserve buffer(ItemCount + Ptr - 1)
            End If
            For i As Integer = 0 To ItemCount - 1
                buffer(Ptr + i) = DataBuffer(i)
            Next
            ' Returns the number of bytes copied, 0 when nothing was waiting, and -1 on any error.
            RetVal = ItemCount
        End If
        Return RetVal

ReadBytes_ERRORHANDLER:
        Return -1
    End Function
    Public Function ReadExisting() As String
        Return (GetData())
    End Function

    ' ---------------------------------------------
    ' returns the zigbee dev address
    ' ---------------------------------------------
    Public Function GetOwnAddress() As String
        GetOwnAddress = OwnMACAddress
    End Function

    ' ---------------------------------------------
    ' returns the dest dev address
    ' ---------------------------------------------
    Public Function GetClientAddress() As String
        GetClientAddress = ClientAddress
    End Function

    ' ---------------------------------------------
    ' returns whether the client is connected
    ' ---------------------------------------------
    Public Function IsClientConnected() As Boolean
        IsClientConnected = IsConnected
    End Function

    ' ---------------------------------------------
    ' debug printout for loops (disabled)
    ' ---------------------------------------------
    Private Sub DebugOutLoops(header As String, Optional msg As String = "")
    End Sub

    ' ---------------------------------------------
    ' debug printout (disabled)
    ' ---------------------------------------------
    Private Sub DebugOut(ByVal header As String, Optional msg As String = "")
    End Sub

    ' ---------------------------------------------
    ' string functions
    ' ---------------------------------------------

    Private Function IntToHex(value As Integer, Optional minLen As Integer = 2) As String
        'minimum 2 bytes, max 9 bytes in result of hexadecimal (0xAB for example)
        If minLen < 0 Then minLen = 2
        If minLen > 9 Then minLen = 8

        'No 0x prefix
        Try
            ' Pads with zeros to minLen upper-case digits: 5 gives "05", and 58539 with minLen 4
            ' gives "E4AB". Longer values are not cut.
            IntToHex = Format(value, "X" & CStr(minLen))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function StrToHex(str As String) As String
        On Error Resume Next
        Dim bytArray As Byte()
        StrToHex = ""
        bytArray = AscEncoding.GetBytes(str)
        For i As Integer = 0 To bytArray.Length - 1
            StrToHex = StrToHex & Format(bytArray(i), "X2")
        Next i
    End Function

    Private Function HexToStr(hexString As String) As String
        On Error Resume Next
        'Add blank at the end if no data
        If hexString.Length < 2 Then Return ""

        Dim strLen As Integer
        Dim newByteArray As Byte()
        'Convert the hex string To byte array first
        strLen = hexString.Length \ 2 - 1  'to count from zero
        If strLen < -1 Then Return ""
        ReDim newByteArray(strLen)
        For i As Integer = 0 To newByteArray.Length - 1
            newByteArray(i) = Convert.ToByte(hexString.Substring(i * 2, 2), 16)
        Next

        If AscEncoding Is Nothing Then
            AscEncoding = System.Text.Encoding.GetEncoding(1252)
        End If
        HexToStr = AscEncoding.GetString(newByteArray)

    End Function

    Private Function FlipHexOrder(data As String) As String
        'Flip pairs: e.g., "ABCD" = "CDAB"
        On Error Resume Next
        FlipHexOrder = ""
        Dim i As Integer
        ' Reverses byte pairs from the end: "E4AB" gives "ABE4" and "000E" gives "0E00". The input
        ' must have even length.
        i = data.Length - 2
        For x As Integer = 0 To data.Length - 1 Step 2
            FlipHexOrder += data.Substring(i - x, 2)
        Next

    End Function

    Private Sub ComPort_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComPort.Disposed
        DebugOut("Port Disposed")
        IsConnected = False
    End Sub

    Private Sub ComPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles ComPort.ErrorReceived
        DebugOut("Port Error Received")
    End Sub

    Private Sub ComPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles ComPort.PinChanged
        DebugOut("Port PinChanged")
        ' Any pin change marks the client disconnected.
        IsConnected = False
    End Sub

End Class
