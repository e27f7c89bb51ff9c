''' <summary>
''' Presents a TCP connection to a device as a byte stream with Write, ReadBytes and ReadExisting.
''' Each payload is wrapped in a frame of a length byte, the data, a sequence byte and a 16-bit
''' byte-sum checksum sent low byte first. Initialize starts a listening thread that connects,
''' registers with the device and then appends each received chunk, as uppercase hex text, to
''' WifiInbox; once that thread sets IsRunning, a processing thread cuts the hex into whole frames
''' by their length byte. Four-byte frames are acknowledgements that release the outgoing sequence
''' number, while longer frames are acknowledged back, de-duplicated by sequence number and appended
''' as text to RecvBuffer, which GetData drains. Unacknowledged writes are resent from WiFiOutbox
''' about once a second, and inboxLock, recvLock and three semaphores guard the state shared between
''' these threads.
''' </summary>
Public Class CWiFi

    Const ISDEBUG As Boolean = False
    Const ISWRITELOG As Boolean = False

#Region " Constants "

    Const TIMEOUT_WIFI_REG_ACK As Single = 0.1F
    Const TIMEOUT_WIFI_ACK As Single = 0.2F
    ''' <summary>
    ''' Upper bound on resends of an unacknowledged WiFiOutbox; each public Write resets tries and
    ''' ProcessingThread counts it up.
    ''' </summary>
    Const MAX_PACKET_RETRIES As Integer = 5
#End Region

    Private TCPPort_Num As String
    Private IP_Address As String

#Region " Initialization "
    Dim AscEncoding As Text.Encoding
    Public WithEvents ComPort As Net.Sockets.Socket
    Dim server As Net.IPEndPoint
    Dim client As Net.Sockets.TcpClient
    Dim stream As Net.Sockets.NetworkStream
    Dim thListen As Threading.Thread

    Dim thProcessing As Threading.Thread
    Dim settings As AutoGasLib.GasSettings
#End Region

    Public ConnectedDevice As String
    Dim IsConnected As Boolean
    Dim HoldReception As Boolean
    ''' <summary>
    ''' Sequence byte of the outgoing data frame, kept in 1..255 once sending starts; 0 means
    ''' nothing sent since the last reset, and an acknowledgement must echo it exactly for
    ''' isDACKReceived to be set.
    ''' </summary>
    Dim OutPacketSeqNo As Integer
    Dim InPacketSeqNo As Integer
    Dim InAckSeqNo As Integer
    Dim LastResponseHeader As String
    Dim LastResponseData As String
    ''' <summary>
    ''' Timer value (seconds since midnight) when the last frame needing acknowledgement went out; 0
    ''' means nothing is awaiting an ack.
    ''' </summary>
    Dim t_LastSentData As Double
    Dim HasNewData As Boolean
    ''' <summary>
    ''' Decoded payload text waiting for GetData; ThreadHandleMdai appends and GetData clears, both
    ''' under recvLock.
    ''' </summary>
    Dim RecvBuffer As String
    ''' <summary>
    ''' Received bytes as uppercase hex text, two characters per byte; the listening thread appends
    ''' and ReadInbox takes it whole, both under inboxLock.
    ''' </summary>
    Dim WifiInbox As String
    Dim inboxLock As New Object
    Dim recvLock As New Object
    ''' <summary>
    ''' Set while one side holds inboxLock, so ReadInbox can return at once instead of blocking the
    ''' processing thread.
    ''' </summary>
    Dim IsInboxReading As Boolean
    ''' <summary>
    ''' Every frame built since the last acknowledgement, as hex text; this whole string is what a
    ''' retry resends.
    ''' </summary>
    Dim WiFiOutbox As String

    Private tries As Integer
    Private PacketLength As Integer
    Private DataLength As String
    Dim IsClearBufferFlagged As Boolean = False
    Private TimeoutCounter As Integer

    Private StackCounter As Integer
    Dim TimeOutWifiAck As Single = TIMEOUT_WIFI_ACK
    Dim TimeOutWifiRegAck As Single = TIMEOUT_WIFI_REG_ACK
    Dim IsProcessingPackets As Boolean = False
    Dim threadAborted As Boolean = False

    ''' <summary>
    ''' Sequence byte of the last data frame seen by ThreadHandleMdai; -1 after a reset so the first
    ''' frame is never taken as a duplicate.
    ''' </summary>
    Dim LastRecvPacketId As Integer

    Dim isRACKReceived As Boolean
    Dim isDACKReceived As Boolean = False
    'server registration
    Dim Reg_Accepted As Boolean

    Dim DisconnectedbyServer As Boolean

    Public IsRunning As Boolean

    Dim logFile As System.IO.StreamWriter

    ''' <summary>
    ''' semaSendCommand serialises SendCommand, semaWritePacket serialises frame building and
    ''' numbering, and semaWritePort serialises raw socket writes.
    ''' </summary>
    Dim semaSendCommand As New Threading.Semaphore(1, 1)
    ''' <summary>
    ''' Five slots for payload handler threads; HandleData reuses any slot whose thread is absent or
    ''' finished.
    ''' </summary>
    Dim threadDatas(4) As Threading.Thread
    Dim semaWritePacket As New Threading.Semaphore(1, 1)
    Dim semaWriteCount As Integer = 0
    Dim semaWritePort As New Threading.Semaphore(1, 1)
    Dim threadSendAck As Threading.Thread

    ''' <summary>
    ''' Only stores the endpoint text and resets state; no socket exists until Open or Initialize.
    ''' Code page 1252 is single-byte, so each payload character becomes exactly one byte, which the
    ''' frame length byte relies on.
    ''' </summary>
    Public Sub New(ByVal PortName As String, ByVal IPaddr As String)
        TCPPort_Num = PortName
        IP_Address = IPaddr
        IsRunning = False
        OutPacketSeqNo = 0
        StackCounter = 0
        IsInboxReading = False
        IsConnected = False
        DisconnectedbyServer = False
        Reg_Accepted = False
        LastRecvPacketId = -1
        WiFiOutbox = ""
        AscEncoding = Text.Encoding.GetEncoding(1252)
    End Sub

    ''' <summary>
    ''' Clears IsRunning first so both worker loops fall out, then after a 100 ms grace aborts any
    ''' thread still referenced, closes stream and client and drops the references. Each step
    ''' swallows its own exception, so a half-built connection can still be closed.
    ''' </summary>
    Public Sub Close()
        IsRunning = False
        If logFile IsNot Nothing Then
            Try
                logFile.Close()
            Catch ex As Exception
            End Try
        End If

        Threading.Thread.Sleep(100)

        If thListen IsNot Nothing Then
            Try
                thListen.Abort()
                thListen = Nothing
                ' Initialize's wait loop leaves on this flag once the listener reference has been
                ' cleared.
                threadAborted = True
            Catch ex As Exception
            End Try
        End If

        If thProcessing IsNot Nothing Then
            Try
                thProcessing.Abort()
                thProcessing = Nothing
            Catch ex As Exception
            End Try
        End If


        If stream IsNot Nothing Then
            Try
                stream.Close()
                stream = Nothing
            Catch ex As Exception
            End Try
        End If

        If server IsNot Nothing Then
            server = Nothing
        End If

        If client IsNot Nothing Then
            Try
                client.Close()
                client = Nothing
            Catch ex As Exception
            End Try
        End If

    End Sub
    ''' <summary>
    ''' A running link is closed before Initialize, and its result (1 connected, -1 failed) is
    ''' returned unchanged.
    ''' </summary>
    Public Function Open() As Integer
        Dim ret As Integer

        Dim tempCh(256) As Byte
        Dim nRead As Integer
        If IsRunning Then
            Close()
        End If
        ret = Initialize()

        Return ret
    End Function

#Region " Listening Thread "
    ''' <summary>
    ''' Owns the socket for its whole life: resolves the endpoint, connects, registers or drains,
    ''' then loops reading, and closes stream and client only on the way out. IsRunning becomes true
    ''' only at InitReady, which is the signal Initialize waits for.
    ''' </summary>
    Private Sub ListeningThread()
        Dim ServerPortNo As Integer
        Dim response As String
        Dim rxData() As Byte = New Byte(256) {}
        Dim bytesRead As Integer
        Dim IPAddressArray As Net.IPAddress

        IsRunning = False

        Dim countIPaddCreate As Integer = 0 'handles ipAddress created fail
        Dim countIPaddReg As Integer = 0 'handles registration response fail

        Dim isBreakLoop As Boolean = False

        ' Up to five passes; the loop ends as soon as both address and port parse, otherwise after
        ' the fifth try.
        Do Until isBreakLoop = True Or countIPaddCreate = 5
            Try
                countIPaddCreate += 1
                If Net.IPAddress.TryParse(IP_Address, IPAddressArray) = True And Integer.TryParse(TCPPort_Num, ServerPortNo) = True Then
                    isBreakLoop = True
                Else
                    isBreakLoop = False
                End If

                client = New Net.Sockets.TcpClient
                server = New Net.IPEndPoint(IPAddressArray, ServerPortNo)

            Catch ex As Exception
                If countIPaddCreate = 5 Then
                    AutoGasLib.Misc.MsgBox("An error occurred while creating a new wifi connection via socket: " & TCPPort_Num & _
                        vbCrLf & "Value should be valid." & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                    GoTo EndListeningThread
                End If
            End Try
            Threading.Thread.Sleep(100)
        Loop

xConnect:
        Dim countIP As Integer = 0
        ' ConnectAsync is not awaited; each pass waits one second before client.Connected is
        ' tested again, so the link has up to seven passes to come up.
        Do Until client.Connected = True Or countIP = 7
            Try
                countIP += 1
                client.ConnectAsync(IP_Address, ServerPortNo)

            Catch ex As ArgumentNullException
                AutoGasLib.Misc.MsgBox("The IP address field cannot be empty." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Catch ex As System.Net.Sockets.SocketException
                If countIP = 7 AndAlso countIP = 7 Then
                    GoTo EndListeningThread
                End If

            Catch ex As Exception
                If countIP = 7 Then
                    AutoGasLib.Misc.MsgBox("Could not connect to the device. Please check the network connection and retry connecting.", MsgBoxStyle.Critical)
                    GoTo EndListeningThread
                End If

            End Try
            Threading.Thread.Sleep(1000)
        Loop

GetStream:
        Try
            stream = client.GetStream()
        Catch ex As InvalidOperationException
            AutoGasLib.Misc.MsgBox("The TCP client is not connected to a remote host.", MsgBoxStyle.Critical)
        End Try

        ' On a reconnect after an accepted registration the device is not asked again; one pending
        ' read is discarded so stale bytes are not parsed as frames.
        If Reg_Accepted = True Then
            Try
                'empty the stream
                If stream.DataAvailable Then
                    bytesRead = stream.Read(rxData, 0, rxData.Length)
                    response = AscEncoding.GetString(rxData, 0, bytesRead) ' convert bytes to string
                End If
            Catch ex As Exception
                'nothing
            End Try
            GoTo InitReady
        Else
            ' RegisterNetwork returns False only when the request cannot be written or no reply
            ' arrives within 0.1 s. Each such failure reconnects, and the third one gives up.
            Do While countIPaddReg < 3
                countIPaddReg += 1
                If RegisterNetwork() = True Then GoTo InitReady 'server confirms registered successfully / errors
                Threading.Thread.Sleep(1000)
                If countIPaddReg = 3 Then
                    AutoGasLib.Misc.MsgBox("Error: Registration error. Please check the network connection.", MsgBoxStyle.Exclamation)
                    GoTo EndListeningThread
                End If
                ' countIPaddReg is declared before xConnect, so it keeps counting across these
                ' jumps.
                GoTo xConnect
            Loop
        End If


InitReady:

        ' Setting IsRunning here releases Initialize, which then starts the processing thread.
        IsRunning = True
        RecvBuffer = ""
        HasNewData = False
        HoldReception = False
        TimeoutCounter = 0
        WifiInbox = ""
        IsInboxReading = False

        Do While True
            If HoldReception = False Then
                response = ""
                Try
                    ' Blocks until the peer sends something; zero bytes means the peer closed the
                    ' connection, and any exception also ends reception.
                    bytesRead = stream.ReadAsync(rxData, 0, rxData.Length).Result
                    If bytesRead = 0 Then Exit Do
                    response = AscEncoding.GetString(rxData, 0, bytesRead)
                    ' Each byte becomes two hex characters, so frame boundaries can later be found
                    ' by counting characters.
                    response = StrToHex(response) 'convert to hex value

                Catch ex As Exception
                    Exit Do
                End Try
                ' The chunk is appended under the inbox lock, so it waits while ReadInbox takes
                ' the inbox.
                If response.Length > 0 Then
                    SyncLock inboxLock
                        IsInboxReading = True
                        TimeoutCounter = 0
                        WifiInbox &= response
                        IsInboxReading = False
                    End SyncLock
                End If
            End If
            If IsRunning = False Then Exit Do
            TimeoutCounter += 1
            Threading.Thread.Sleep(1)
        Loop

' Reached by normal exit and by every fatal setup error; IsRunning false also stops
' ProcessingThread and makes Initialize report failure.
EndListeningThread:
        IsRunning = False
        Try
            If stream IsNot Nothing Then stream.Close()
            If client IsNot Nothing Then client.Close()
        Catch ex As Exception
        End Try
        Threading.Thread.CurrentThread.Abort()

    End Sub
#End Region

    ''' <summary>
    ''' Hands over and empties everything received so far. If the listener is mid-append, the flag
    ''' makes this return an empty string rather than wait, and the data is picked up on the next
    ''' pass.
    ''' </summary>
    Private Function ReadInbox() As String
        If IsInboxReading = True Then Return ""
        SyncLock inboxLock
            IsInboxReading = True
            If WifiInbox Is Nothing Then WifiInbox = ""
            Dim tmpStr As String = WifiInbox
            WifiInbox = ""
            IsInboxReading = False
            Return tmpStr
        End SyncLock
    End Function

#Region " Process Thread "

    ''' <summary>
    ''' Runs while IsRunning: drains the inbox into Resp, parses whole frames, then drives the
    ''' acknowledge-and-retry cycle for the last write.
    ''' </summary>
    Private Sub ProcessingThread()

        Dim ValidLen As Integer
        Dim ValidResponse As String
        Dim Resp As String
        Do While True
            If IsRunning = False Then Exit Do

            Resp &= ReadInbox()

            Do While Resp.Length > 0
                If Resp.Length < 2 Then Exit Do
                ' The first byte is the whole frame length in bytes. Example: Resp = "04010500"
                ' gives 4 * 2 = 8 characters, exactly one ack frame, and Resp becomes empty.
                ValidLen = CInt("&H" & Resp.Substring(0, 2)) * 2
                ' Only whole packets are taken. A tail shorter than its length byte stays in Resp
                ' and the next ReadInbox is appended to it on the following pass.
                If ValidLen <= 0 Then Resp = ""
                ' A zero length byte has already emptied Resp, discarding text that cannot be
                ' framed.
                If ValidLen <= 0 OrElse ValidLen > Resp.Length Then Exit Do
                ValidResponse = Resp.Substring(0, ValidLen)
                Resp = Resp.Substring(ValidLen)
                IsProcessingPackets = True
                ProcessResponse(ValidResponse)
                IsProcessingPackets = False
                Threading.Thread.Sleep(1)
            Loop

            Threading.Thread.Sleep(1)

            ' Acknowledgement handling runs after parsing, so an ack in this batch is acted on in
            ' the same pass.
            If t_LastSentData > 0 Then
                ' Acked: the next write uses the following sequence number, wrapping 255 to 1, and
                ' the outbox is emptied so retries never resend acknowledged frames.
                If isDACKReceived = True Then
                    OutPacketSeqNo += 1
                    If OutPacketSeqNo > 255 Then OutPacketSeqNo = 1
                    WiFiOutbox = ""
                    t_LastSentData = 0
                    isDACKReceived = False

                ElseIf Timer > (t_LastSentData + 1) Then
                    If tries < MAX_PACKET_RETRIES Then
                        WritePacket(WiFiOutbox, True)
                        tries += 1

                    End If
                End If
            End If

        Loop
        IsRunning = False

        Try
            Threading.Thread.CurrentThread.Abort()
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Starts the listener and blocks the caller until the listener reaches its read loop
    ''' (IsRunning) or dies. Returns 1 with the processing thread started, or -1 after Close.
    ''' </summary>
    Public Function Initialize() As Integer

        Dim ret As Integer


        If thListen IsNot Nothing Then
            If thListen.IsAlive Then Close()
        End If

        Try
            thListen = New System.Threading.Thread(AddressOf ListeningThread)

        Catch ex As Exception
            GoTo Failed
        End Try

        Try
            thListen.Start()
        Catch ex As Exception
            GoTo Failed
        End Try

        Threading.Thread.Sleep(1000)

        ' Continue Do jumps to the Loop Until test, so this spins while the listener is alive and
        ' not yet running, and leaves as soon as either changes.
        Do
            If thListen IsNot Nothing Then
                If thListen.IsAlive Then Continue Do
                Exit Do
            End If
            If threadAborted Then
                Exit Do
            End If
        Loop Until IsRunning

        If IsRunning Then
            Try
                thProcessing = New System.Threading.Thread(AddressOf ProcessingThread)
            Catch ex As Exception
                GoTo Failed
            End Try

            Try
                thProcessing.Start()
            Catch ex As Exception
                GoTo Failed
            End Try


            ' Sequence state starts fresh for each session; IsConnected follows whether
            ' registration was accepted in this or an earlier session.
            IsConnected = False
            OutPacketSeqNo = 0
            StackCounter = 0
            LastRecvPacketId = -1

            If Reg_Accepted = True AndAlso IsRunning = True Then IsConnected = True

            Return 1
        End If

Failed:
        Close()
        Return -1

    End Function

    ''' <summary>
    ''' Initialize closes the previous listener if it is still alive before starting a new one.
    ''' </summary>
    Public Sub ResetConnection()
        IsConnected = False
        OutPacketSeqNo = 0
        Initialize()
    End Sub


    ''' <summary>
    ''' Sends a ready-made frame given as hex text. Returns 1 once it is handed to the socket, 0
    ''' when not running or without a client, and -1 on a write exception; only exceptions other
    ''' than ObjectDisposedException mark the connection as lost.
    ''' </summary>
    Private Function SendCommand(ByVal cmd As String, ByVal AckResponseTag As String, Optional ByVal ProcessCmd As Boolean = False) As Integer
        Dim ret As Integer = 0
        Dim dataLen As Integer
        If IsRunning = False Then Return 0
        If client Is Nothing Then Return 0

        semaSendCommand.WaitOne()

        LastResponseHeader = "" 'clean the global response var

        Dim i As Integer
        Dim outBytes() As Byte
        ' Two hex characters per byte; an odd trailing character is ignored.
        ReDim outBytes(cmd.Length \ 2 - 1)
        For i = 0 To cmd.Length \ 2 - 1
            outBytes(i) = Convert.ToByte(cmd.Substring(i * 2, 2), 16)
        Next
        dataLen += 1
        Try
            WriteNetStream(outBytes)
        Catch ex As ObjectDisposedException
            ret = -1
            GoTo ReleaseSema
        Catch ex As Exception
            ret = -1
            DisconnectedbyServer = True
            IsConnected = False
            GoTo ReleaseSema
        End Try

        ' Only data frames pass "ACK"; stamping the time opens the one-second retry window
        ' ProcessingThread watches. Acks sent by this class pass an empty tag and are never
        ' retried.
        If AckResponseTag.Length > 0 Then
            If AckResponseTag = "ACK" Then
                t_LastSentData = Timer
            End If
        End If

        ret = 1
ReleaseSema:
        semaSendCommand.Release()

        Return ret

    End Function

    ''' <summary>
    ''' Checks one whole frame and dispatches it. The last two bytes are the checksum, sent low byte
    ''' first and swapped back before comparing with GetCRC16 of the rest; a mismatch drops the
    ''' frame. A length of 4 marks an acknowledgement, and anything else is data, which is
    ''' acknowledged first and then passed to HandleData.
    ''' </summary>
    Public Sub ProcessResponse(ByVal ResponseString As String)
        'skip processing packets if the stream is empty
        Dim wifiCRC As String
        On Error Resume Next
        If ResponseString Is Nothing Then Exit Sub
        If ResponseString.Length = 0 Then Exit Sub

        Dim tmpRespString As String = ResponseString
        If tmpRespString.Length > 0 Then
            If ISDEBUG Then DebugOut("Proc:", tmpRespString)

            ' Eight hex characters is four bytes, the size of an acknowledgement.
            If tmpRespString.Length > 7 Then        'at least a Len+Command+CRC
                Dim PayLoad As String
                Dim i As Integer
                Dim crc As UInt16
                i = 0
                PacketLength = CInt("&H" & tmpRespString.Substring(i, 2))

                'remove crc
                Dim s As String
                s = tmpRespString.Substring(0)
                Dim crchigh As String = s.Substring(s.Length - 4, 2)
                Dim crclow As String = s.Substring(s.Length - 2)
                wifiCRC &= crclow
                wifiCRC &= crchigh
                s = s.Substring(0, s.Length - 4)
                ' Example: "04010500" gives s = "0401", sum 5, crcStr "0005", and the received
                ' pair "05","00" reorders to "0005", so it matches.
                crc = GetCRC16(s)  'get calculated crc value
                Dim crcStr As String = IntToHex(crc, 4)

                If crcStr <> wifiCRC Then
                    If ISDEBUG Then DebugOut("CRC ERR", wifiCRC & " != " & crcStr)
                    Exit Sub
                End If

                'check if the payload contains data or just ack
                If PacketLength = 4 Then
                    PayLoad = tmpRespString.Substring(i + 2)
                    ' The ack's second byte echoes the sequence number it confirms; it counts only
                    ' when it equals the current OutPacketSeqNo.
                    InAckSeqNo = CInt("&H" & tmpRespString.Substring(i + 2, 2))
                    isDACKReceived = isDataACKReceived(OutPacketSeqNo, InAckSeqNo)
                Else
                    PayLoad = tmpRespString.Substring(i)
                    ' A data frame's sequence byte sits just before the two checksum bytes.
                    InPacketSeqNo = CInt("&H" & tmpRespString.Substring(tmpRespString.Length - 6, 2))
                    SendAck(InPacketSeqNo)

                    HandleData(PayLoad)
                End If
            Else
                If ISDEBUG Then DebugOut("Invalid Response: " & tmpRespString, "")
            End If
        End If
        If IsClearBufferFlagged Then
            IsClearBufferFlagged = False
        End If
    End Sub

#Region " Wifi Server Registration to Client's WiFi IC "

    ''' <summary>
    ''' The reply must be six bytes, and its last two bytes, low byte first, must equal the 16-bit
    ''' sum of the length and bytes 1 to 3. Example: "06414AAE3F01" sums 6 + 0x41 + 0x4A + 0xAE =
    ''' 319 = 0x013F, and "3F","01" reorders to "013F", so it returns 1.
    ''' </summary>
    Public Function CheckRegistrationResponse(ByVal packet_len As Integer, ByVal data As String) As Integer
        '*************Function: check payload, slave and master address, CRC of the
        '*************registration response from the server******************************

        '*********Checks length
        If packet_len <> 6 Then
            Return -1
        End If

        '*********Checks addresses
        Dim i, j, k As Integer
        i = CInt("&H" & data.Substring(2, 2))
        j = CInt("&H" & data.Substring(4, 2))
        k = CInt("&H" & data.Substring(6, 2))

        Dim tempStr As String 'package as --> length + command + data address + master address
        tempStr = Format(CUShort(packet_len + i + j + k), "X4")

        '*********Checks CRC
        Dim crchigh As String = data.Substring(8, 2)
        Dim crclow As String = data.Substring(10, 2)

        Dim wifiCRC As String
        wifiCRC &= crclow
        wifiCRC &= crchigh

        If String.Equals(wifiCRC, tempStr) = False Then
            Return -1
        End If

        Return 1

    End Function

#End Region


    ''' <summary>
    ''' Takes two bytes of the registration reply, swaps them to high byte first and maps the result
    ''' to a device name; for example "4AAE" becomes "AE4A" and yields "Gas Analyser". Any other
    ''' value shows an error and returns an empty string.
    ''' </summary>
    Private Function StripWiFiID(ByVal data As String) As String
        If data Is Nothing Then Return ""
        Dim tempData As String = data.Substring(2, 2)
        tempData &= data.Substring(0, 2)
        tempData = tempData.ToUpper
        If tempData = "AE4A" Then
            Return "Gas Analyser"
        ElseIf tempData = "BE4B" Then
            Return "Smoke Meter"
        End If

        AutoGasLib.Misc.MsgBox("Invalid device ID", MsgBoxStyle.Critical)
        Return ""
    End Function

    ''' <summary>
    ''' Used when the registration reply is a denial; closes the link and clears IsConnected.
    ''' </summary>
    Private Sub PromptForActionReq(ByVal ConnectedDevice As String)

        AutoGasLib.Misc.MsgBox("Could not connect to " + ConnectedDevice + "due to registration request being denied by the server.", MsgBoxStyle.Exclamation)
        Close()
        IsConnected = False

    End Sub

    Private Function isDataACKReceived(ByVal OutSeqNo As Integer, ByVal InSeqNo As Integer) As Boolean
        If InSeqNo = OutSeqNo Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Polls every millisecond until the ack flag (for "ACK") or a matching response header is
    ''' seen, or until one second after t_LastSentData; the result tells which happened.
    ''' </summary>
    Private Function HasReceived(ByVal strFind As String) As Boolean
        Dim interval As Double = 0.001
        On Error Resume Next
        Dim maxLoops As Integer
        If TimeOutWifiAck <> 0 Then
            If interval = 0 Then interval = 0.02
            maxLoops = CInt(TimeOutWifiAck / interval)
        End If
        Dim tEnd As Double = t_LastSentData + 1
        Dim sleepMs As Integer = CInt(interval * 1000)
        HasReceived = False
        Do
            If ISDEBUG Then DebugOutLoops("WaitUntilReceived", "Waiting for " & strFind & "...")
            If strFind = "ACK" Then
                If isDACKReceived Then
                    If ISDEBUG Then DebugOut("isDACKReceived = " & CStr(isDACKReceived), "")
                    HasReceived = True
                    Exit Do
                End If
            ElseIf LastResponseHeader = strFind Then
                HasReceived = True
                Exit Do
            End If
            If Timer > tEnd Then Exit Do
            Threading.Thread.Sleep(sleepMs)
        Loop
    End Function

    ''' <summary>
    ''' Extracts the payload of a data frame: the checksum (last four characters) is cut, then the
    ''' length and sequence bytes. Example: "0541014700" leaves "054101" and payload hex "41", one
    ''' character. A frame whose sequence byte equals the previous one is taken as a resend and not
    ''' appended, though LastRecvPacketId is still updated.
    ''' </summary>
    Private Sub ThreadHandleMdai(ByVal param As Object)
        Dim isDuplicate As Boolean
        Dim data As String = CStr(param)
        On Error Resume Next
        If data.Length < 8 Then Exit Sub
        Dim packet As String
        Dim payload As String
        Dim packetIdHex As String = data.Substring(data.Length - 6, 2)
        packet = data.Substring(0)
        If packet.Length > 8 Then
            packet = packet.Substring(0, packet.Length - 4)
            payload = packet.Substring(2, packet.Length - 4)
            payload = HexToStr(payload)
            If payload.Length > 0 Then
                Dim packetId As Integer = -1
                packetId = CInt("&H" & packetIdHex)
                If LastRecvPacketId = packetId Then
                    If ISDEBUG Then DebugOut("Detected duplicate packet: " & CStr(packetId), " payload:" & CStr(payload.Length))
                    isDuplicate = True
                End If
                LastRecvPacketId = packetId
            End If
            If payload.Length > 0 Then
                If ISDEBUG Then DebugOut("Payload=", payload.Replace(vbCr, "").Replace(vbLf, ""))
            End If
            If payload.Length = 0 Then Exit Sub
            If ISDEBUG Then DebugOut("Data:", payload.Replace(vbCr, "").Replace(vbLf, ""))
            If Not isDuplicate Then
                ' RecvBuffer is shared with GetData, so the flag and the append are set under
                ' recvLock.
                Threading.Monitor.Enter(recvLock)
                HasNewData = True
                RecvBuffer &= payload
                Threading.Monitor.Exit(recvLock)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits on this thread until the handler has finished, so no further packets are parsed
    ''' meanwhile and payloads are appended in the order they arrived.
    ''' </summary>
    Private Sub HandleData(ByVal data As String)
        ' Spins until a slot holds no live thread, then starts the handler there.
        Dim freeIndex As Integer = -1
        Do While freeIndex = -1
            Dim th As Threading.Thread
            For i As Integer = 0 To threadDatas.Length - 1
                th = threadDatas(i)
                If th Is Nothing OrElse Not th.IsAlive Then
                    freeIndex = i
                    Exit For
                End If
            Next
        Loop
        If freeIndex >= 0 And freeIndex < threadDatas.Length Then
            threadDatas(freeIndex) = New Threading.Thread(AddressOf ThreadHandleMdai)
            threadDatas(freeIndex).Start(data)
            threadDatas(freeIndex).Join()
        End If
    End Sub

    ''' <summary>
    ''' Discards whatever raw received hex waits in the inbox; ProcessResponse clears the flag after
    ''' its next frame.
    ''' </summary>
    Private Sub ClearBuffer()
        ReadInbox()
        IsClearBufferFlagged = True
    End Sub

    ''' <summary>
    ''' Sends the fixed registration frame and reads the reply. Returns True whenever any reply
    ''' bytes arrive, whether the device accepted, denied or answered with something unknown, so
    ''' ListeningThread stops retrying; returns False only when the write fails or nothing comes
    ''' within 0.1 s.
    ''' </summary>
    Private Function RegisterNetwork() As Boolean
        Dim cmd As String
        Dim hexResp As String
        Dim i As Integer
        Dim respStr As String
        Dim startTime As Single
        Dim respLen As Integer
        Dim crcStr As String
        Dim regData As String
        Dim outBytes() As Byte
        ' Room for a six-byte reply, the only length CheckRegistrationResponse accepts.
        Dim rxData(5) As Byte

        regData = "0652ABE4"
        ' The checksum covers the fixed bytes and is appended low byte first, like every other
        ' frame.
        crcStr = IntToHex(GetCRC16(regData), 4)
        crcStr = FlipHexOrder(crcStr)
        cmd = "0652ABE4" & crcStr
        ReDim outBytes(cmd.Length \ 2 - 1)
        For i = 0 To cmd.Length \ 2 - 1
            outBytes(i) = Convert.ToByte(cmd.Substring(i * 2, 2), 16)
        Next

        Try
            WriteNetStream(outBytes)
        Catch ex As InvalidOperationException
            AutoGasLib.Misc.MsgBox("Failure in accessing the socket: " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return False
        Catch ex As Exception
            AutoGasLib.Misc.MsgBox("Failure in writing to socket: " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try

        i = 0
        startTime = CSng(Timer)
        Do
            If stream.DataAvailable Then
                Try
                    i = stream.Read(rxData, 0, rxData.Length)
                    If i > 0 Then Exit Do
                Catch
                End Try
            End If
        Loop Until Timer > startTime + 0.1

        If i <= 0 Then
            Return False
        Else
            ' The whole six-byte array is decoded, so positions not filled by the read stay zero
            ' bytes.
            respStr = AscEncoding.GetString(rxData)
            hexResp = StrToHex(respStr)
            respLen = CInt("&H" & hexResp.Substring(0, 2))
            ' The second byte selects the outcome: "41" accepted, "44" denied, anything else an
            ' error.
            If hexResp.Substring(2, 2) = "41" Then
                Reg_Accepted = True
                If CheckRegistrationResponse(respLen, hexResp) <> -1 Then
                    ConnectedDevice = StripWiFiID(hexResp.Substring(4, 4))
                    ' While registering at startup IsRunning is still False, so Initialize sets
                    ' IsConnected later from Reg_Accepted.
                    If IsRunning Then
                        IsConnected = True
                    End If
                Else
                    Reg_Accepted = False
                    AutoGasLib.Misc.MsgBox("Error: Incorrect server registration data received", MsgBoxStyle.Exclamation)
                    Close()
                    IsConnected = False
                End If
            ElseIf hexResp.Substring(2, 2) = "44" Then
                Reg_Accepted = False
                ConnectedDevice = StripWiFiID(hexResp.Substring(4, 4))
                PromptForActionReq(ConnectedDevice)
            Else
                AutoGasLib.Misc.MsgBox("Error: An unknown server registration response received", MsgBoxStyle.Exclamation)
                Close()
                IsConnected = False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' The byte values are summed into 16 bits rather than run through a polynomial. Example:
    ''' "054101" sums 0x05 + 0x41 + 0x01 = 0x47.
    ''' </summary>
    Private Function GetCRC16(ByVal PayLoad As String) As UShort
        On Error Resume Next
        Dim i As Integer
        GetCRC16 = 0
        For i = 0 To PayLoad.Length - 2 Step 2
            GetCRC16 = CUShort(GetCRC16 + CInt("&H" & PayLoad.Substring(i, 2)))
        Next
    End Function

    ''' <summary>
    ''' Public entry for a payload; resetting tries gives this frame a full set of resends. Returns
    ''' 1 when sent and 0 otherwise.
    ''' </summary>
    Public Function Write(ByRef PayLoad As String, Optional ByVal IsFromThread As Boolean = True) As Integer
        On Error Resume Next
        If PayLoad Is Nothing Then Return 0
        If PayLoad.Length = 0 Then Return 0
        tries = 0
        Write = WritePacket(PayLoad, False)
    End Function

    ''' <summary>
    ''' Builds a data frame, appends it to WiFiOutbox and sends it; with IsResending the argument is
    ''' already outbox hex and is sent as is. Example: payload "A" with sequence 1 gives length 05,
    ''' body "054101", sum 0x0047 sent as "4700", frame "0541014700".
    ''' </summary>
    Private Function WritePacket(ByRef PayLoad As String, ByVal IsResending As Boolean) As Integer
        If Not IsRunning Then Return 0
        If PayLoad Is Nothing Then Return 0
        If PayLoad.Length = 0 Then Return 0
        On Error Resume Next
        semaWritePacket.WaitOne()
        Dim lenHex As String
        Dim packet As String
        Dim crc As UShort
        Dim body As String
        Dim crcStr As String
        semaWriteCount += 1
        WritePacket = 0
        If IsResending Then
            packet = PayLoad
        Else
            ' The first packet after a reset gets sequence 1. A packet written while an earlier
            ' one waits for its acknowledgement takes the next number.
            If OutPacketSeqNo = 0 Then
                OutPacketSeqNo += 1
            ElseIf OutPacketSeqNo > 255 Then
                OutPacketSeqNo = 1
            ElseIf t_LastSentData > 0 Then
                OutPacketSeqNo = OutPacketSeqNo Mod 255 + 1
            End If
            ' The length byte counts itself, the payload, the sequence byte and two checksum
            ' bytes; two hex digits are only a minimum width, so it fits one byte just for
            ' payloads up to 251 characters.
            lenHex = IntToHex(PayLoad.Length + 4, 2)
            body = StrToHex(PayLoad)
            body = lenHex & body & IntToHex(OutPacketSeqNo, 2)
            crc = GetCRC16(body)
            crcStr = IntToHex(crc, 4)
            crcStr = FlipHexOrder(crcStr)
            packet = body & crcStr
            WiFiOutbox &= packet
        End If
        WritePacket = 1
        If ISDEBUG Then DebugOut("Out:", PayLoad.Replace(vbCrLf, ""))
        If SendCommand(packet, "ACK", False) < 1 Then
            WritePacket = 0
            If ISDEBUG Then DebugOut("SendCmd", "Data send error")
        End If
        semaWriteCount -= 1
        semaWritePacket.Release()
    End Function

    ''' <summary>
    ''' Decodes the byte range through code page 1252, one character per byte, then sends it as an
    ''' ordinary payload.
    ''' </summary>
    Public Function Write(ByRef Bytes() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As Integer
        On Error Resume Next
        Dim data As String = AscEncoding.GetString(Bytes, Offset, Count)
        Return Write(data, False)
    End Function

    ''' <summary>
    ''' Waits at most 30 ms for the port; if another write still holds it, this message is not
    ''' written and no exception is raised.
    ''' </summary>
    Private Sub WriteNetStream(ByVal msg() As Byte)
        If semaWritePort.WaitOne(30) Then
            Try
                stream.Write(msg, 0, msg.Length)
            Finally
                semaWritePort.Release()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the four-byte ack: sequence 1 gives "0401", sum 0x0005, frame "04010500". It is sent
    ''' on its own thread so the processing thread does not wait on the socket; if the previous ack
    ''' thread is still running, this ack is skipped.
    ''' </summary>
    Private Sub SendAck(ByVal PacketSeqNo As Integer)
        On Error Resume Next
        Dim seqHex As String = IntToHex(PacketSeqNo, 2)
        Dim crcStr As String
        Dim cmd As String = "04" & seqHex
        crcStr = IntToHex(GetCRC16(cmd), 4)
        crcStr = FlipHexOrder(crcStr)
        cmd &= crcStr
        If threadSendAck IsNot Nothing Then
            If threadSendAck.IsAlive Then
                If ISDEBUG Then DebugOut("Send ack abort", "another process already sending the ack")
                Exit Sub
            End If
        End If
        threadSendAck = New Threading.Thread(AddressOf SendAckThread)
        threadSendAck.Start(cmd)
    End Sub

    Private Sub SendAckThread(ByVal cmd As Object)
        SendCommand(CStr(cmd), "", False)
    End Sub

    ''' <summary>
    ''' Waits up to about one second, in 10 ms steps, for LastResponseHeader to become non-empty,
    ''' then returns LastResponseData; both are cleared first so an older response is not returned.
    ''' </summary>
    Private Function GetResponse() As String
        If Not IsRunning Then Return ""
        On Error Resume Next
        Dim counter As Single = 0
        LastResponseHeader = ""
        LastResponseData = ""
        Do
            If LastResponseHeader <> "" Then Return LastResponseData
            counter += 1
            Threading.Thread.Sleep(10)
            If ISDEBUG Then DebugOutLoops("GetResponse", "Running...")
        Loop Until counter > 100
        If ISDEBUG Then DebugOut("GetResponse", "No response found")
        Return ""
    End Function

    Public Function BytesToRead() As Integer
        On Error Resume Next
        If RecvBuffer Is Nothing Then Return 0
        Return RecvBuffer.Length
    End Function

    ''' <summary>
    ''' Polls every 5 ms for about 300 ms; on new data it takes and clears the whole RecvBuffer
    ''' under recvLock, otherwise it returns an empty string.
    ''' </summary>
    Private Function GetData() As String
        On Error Resume Next
        If Not IsRunning Then Return ""
        Dim counter As Single = 0
        GetData = ""
        Do
            If HasNewData Then
                HoldReception = True
                Threading.Monitor.Enter(recvLock)
                If RecvBuffer.Length > 0 Then
                    GetData = RecvBuffer
                    RecvBuffer = ""
                    HasNewData = False
                    HoldReception = False
                    Threading.Monitor.Exit(recvLock)
                    Exit Do
                End If
                Threading.Monitor.Exit(recvLock)
                HoldReception = False
            End If
            counter += 1
            Threading.Thread.Sleep(5)
            If ISDEBUG Then DebugOutLoops("GetData", "Running...")
        Loop Until counter > 60
    End Function

    ''' <summary>
    ''' Copies all received payload into buffer starting at Ptr, growing the array if it is too
    ''' short, and returns the count; 0 when nothing is buffered and -1 on any error.
    ''' </summary>
    Public Function ReadBytes(ByRef buffer() As Byte, ByVal Ptr As Integer) As Integer
        On Error GoTo ErrHandler
        ReadBytes = BytesToRead()
        If ReadBytes > 0 Then
            Dim count As Integer
            Dim data() As Byte = AscEncoding.GetBytes(GetData())
            count = data.Length
            If count + Ptr > buffer.Length Then
                ReDim Preserve buffer(count + Ptr - 1)
            End If
            For i As Integer = 0 To count - 1
                buffer(Ptr + i) = data(i)
            Next
            ReadBytes = count
        End If
        Exit Function
ErrHandler:
        Return -1
    End Function

    Public Function ReadExisting() As String
        Return GetData()
    End Function

    Public Function IsDisconnectedByServer() As Boolean
        Return DisconnectedbyServer
    End Function

    ''' <summary>
    ''' True only while a client exists, the listener is in its read loop and IsConnected was set by
    ''' an accepted registration.
    ''' </summary>
    Public Function IsClientConnected() As Boolean
        If client Is Nothing Then
            Return False
        ElseIf Not IsRunning Then
            Return False
        Else
            Return IsConnected
        End If
    End Function

    Private Sub DebugOutLoops(ByVal header As String, Optional ByVal msg As String = "")
    End Sub

    Private Sub DebugOut(ByVal header As String, Optional ByVal msg As String = "")
    End Sub

    ''' <summary>
    ''' Uppercase hex with at least minLen digits; a negative minLen becomes 2 and one above 9
    ''' becomes 8. Wider values keep all their digits.
    ''' </summary>
    Private Function IntToHex(ByVal value As Integer, Optional ByVal minLen As Integer = 2) As String
        If minLen < 0 Then minLen = 2
        If minLen > 9 Then minLen = 8
        Try
            Return Format(value, "X" & CStr(minLen))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each code page 1252 byte becomes two uppercase hex digits; for example "A" gives "41".
    ''' </summary>
    Private Function StrToHex(ByVal str As String) As String
        On Error Resume Next
        Dim bytes() As Byte
        StrToHex = ""
        bytes = AscEncoding.GetBytes(str)
        For i As Integer = 0 To bytes.Length - 1
            StrToHex &= Format(bytes(i), "X2")
        Next
    End Function

    ''' <summary>
    ''' Inverse of StrToHex; an odd trailing digit is ignored.
    ''' </summary>
    Private Function HexToStr(ByVal hexString As String) As String
        On Error Resume Next
        If hexString.Length < 2 Then Return ""
        Dim bytes() As Byte
        Dim i As Integer = hexString.Length \ 2 - 1
        If i < -1 Then Return ""
        ReDim bytes(i)
        For i = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(hexString.Substring(i * 2, 2), 16)
        Next
        If AscEncoding Is Nothing Then AscEncoding = Text.Encoding.GetEncoding(1252)
        Return AscEncoding.GetString(bytes)
    End Function

    ''' <summary>
    ''' Reverses the byte order of a hex string, so "0047" becomes "4700"; used to put checksums low
    ''' byte first.
    ''' </summary>
    Private Function FlipHexOrder(ByVal data As String) As String
        On Error Resume Next
        Dim i, lastPos As Integer
        FlipHexOrder = ""
        lastPos = data.Length - 2
        For i = 0 To data.Length - 1 Step 2
            FlipHexOrder &= data.Substring(lastPos - i, 2)
        Next
    End Function

End Class
