' Partial class that adds the meter's command layer: firmware and database uploads, a gas bench
' poll, and device information queries. Every request passes through SendCommand, which lets only
' one caller at a time use the link, sends through CommObj and returns the reply packet taken from
' CommObj.PacketHistory. Callers check the reply in the same way: IsValidResponse must pass and
' Data(0) must be 1 before the payload after it is read. Decoded values are stored in shared state
' (GasData, GasBenchStatus, GasDeviceInfo, TestStation, SmokeData). The two uploads set BusyFlag
' for their whole run and clear it on every exit.
Imports AutoGasLib
Partial Public Class CGasMeter


#Region "Defs"



#End Region

#Region "Public Members"
#End Region

#Region "Private Members"
#End Region


#Region "Firmware Upload Functionality"


    ''' <summary>
    ''' Sends an announce packet first: id 0, byte 1, the XOR byte, then the image length as a
    ''' decimal string written from index 3. Its length on the wire is the value CopyStrBytes
    ''' returns plus one. If the device accepts, the image goes out in numbered 60-byte chunks, each
    ''' of which must be acknowledged. abortSignal is passed ByRef, so another thread can set it
    ''' during the transfer. lpBytesSent reports progress to the caller.
    ''' </summary>
    Public Function ReqUploadFirmware(ByRef fmBytes() As Byte, ByVal xorbyte As Byte, ByRef abortSignal As Boolean, ByRef lpBytesSent As Integer) As GasCode
        Dim retCode As GasCode
        Dim msgID As Byte = 0 ' 1...254
        Dim cmd As Byte = 1
        Dim dataLen As Integer
        Dim succ As Boolean
        Dim PacketResp As CComStream.GASPACKET
        Dim dataBuf() As Byte = New Byte(255) {}
        Dim offset As Integer
        Dim fmSize As Integer
        Dim i As Integer
        Dim lenOfPayload As Integer = 60
        Dim retries As Integer
        Dim j As Integer

        ' With Resume Next, any runtime exception below is skipped and execution continues at the
        ' next statement, so problems show up only through retCode.
        On Error Resume Next

        Dim baudchanged As Boolean = False
        Dim oldbaud As Integer = Me.CommObj.Baudrate

        BusyFlag = True

        dataBuf(0) = msgID '0
        dataBuf(1) = cmd '1
        dataBuf(2) = xorbyte

        lpBytesSent = 0
        dataLen = CopyStrBytes(dataBuf, 3, fmBytes.Length.ToString)
        'change baud if needed
        If Me.CommObj.GetCurrentChannel = Channels.SERIAL_RAW Then
            ' The rate is raised only on a raw serial link that is not already at 115200.
            ' baudchanged records the switch so that exito can restore oldbaud. The result of the
            ' switch is overwritten by the next SendCommand.
            If oldbaud <> 115200 Then
                baudchanged = True
                retCode = ReqChangeBaudrate(115200)
            End If
        End If

        ' This inter-packet delay applies to the whole transfer. It is reset at exito, which every
        ' exit path reaches.
        Me.CommObj.SetDelayBtwPackets(50)
        Dim ii As Integer = 0
        ' Busy codes are retried at once, with no count limit, since SendCommand already waits up
        ' to 500 ms for the link. GAS_NOP is retried with 1.5 s pauses: ii reaches 10 on the tenth
        ' failure, so there are ten attempts in total. Any other code ends the loop.
        Do
            retCode = SendCommand(GasCommand.CMD_FIRMWARE_UPLOAD, dataBuf, dataLen + 1, PacketResp)
            If retCode = GasCode.GAS_NOP Then
                Dim baud As Integer = Me.CommObj.Baudrate
            End If
            If retCode = GasCode.CONNECTION_BUSY Then
                Continue Do
            End If
            If retCode = GasCode.GAS_NOP Then
                ii += 1
                If ii < 10 Then
                    Threading.Thread.Sleep(1500)
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        ' The announce counts as accepted only on GAS_OK with a valid reply whose first byte is 1.
        ' A refusal (first byte not 1) is returned as GAS_NOP.
        If retCode = GasCode.GAS_OK Then
            If IsValidResponse(PacketResp) Then
                If PacketResp.DataLen > 0 AndAlso Not PacketResp.Data Is Nothing Then
                    If (PacketResp.Data(0) = 1) Then
                        ' supportted
                    Else
                        ' not supported
                        retCode = GasCode.GAS_NOP
                        GoTo exito
                    End If
                Else
                    GoTo exito
                End If
            Else
                GoTo exito
            End If
        Else
            GoTo exito
        End If

        offset = 0
        lpBytesSent = 0
        fmSize = fmBytes.Length()

transferNextPacket:
        ' Each pass builds and sends one chunk. After an acknowledgement, control jumps back to
        ' the label above and starts a new pass.
        While True

            'increment sequence id
            If msgID = 254 Then
                msgID = 1
            ElseIf msgID = 0 Then
                msgID = 1
            ElseIf msgID < 255 Then
                msgID = msgID + 1
            End If
            If msgID = 0 Or msgID = 255 Then
                msgID = 1
            End If
            ' Once abort is requested, the next chunk carries id 255. When the device acknowledges
            ' that id, the method returns GAS_NOP.
            If abortSignal Then
                msgID = 255
            End If


            dataBuf(0) = msgID

            ' Only the last chunk is shorter. Example: a 130-byte image is sent as 60, 60 and 10
            ' bytes, and lpBytesSent goes 60, 120, 130. For an empty image a chunk of just the id
            ' is sent, and its acknowledgement returns GAS_OK.
            dataLen = lenOfPayload

            If offset + dataLen > fmSize Then
                dataLen = fmSize - offset
            End If

            ' The payload starts at index 1, after the id. Each image byte is XORed with xorbyte,
            ' the same value sent in the announce.
            For i = 0 To dataLen - 1
                dataBuf(1 + i) = CByte(fmBytes(offset + i) Xor xorbyte)
            Next

            offset = offset + dataLen
            ' Progress is advanced before the acknowledgement arrives, so the chunk still in
            ' flight is already counted.
            lpBytesSent = offset

            ' Each chunk gets at most four sends, with a 100 ms pause before every resend. Busy
            ' results also use up an attempt. On the fifth pass the method gives up with GAS_NOP.
            retries = 0
SndAgain:
            While True
                retries += 1
                If retries > 4 Then
                    retCode = GasCode.GAS_NOP
                    GoTo exito
                End If
                If retries > 1 Then
                    Threading.Thread.Sleep(100)
                End If
                retCode = SendCommand(GasCommand.CMD_FIRMWARE_UPLOAD, dataBuf, dataLen + 1, PacketResp)
                Threading.Thread.Sleep(10)
                If retCode = GasCode.CONNECTION_BUSY Then
                    Continue While
                End If
                succ = False

                ' An acknowledgement needs at least two bytes: 1 for accepted, then the echoed
                ' chunk id.
                If retCode = GasCode.GAS_OK Then
                    If IsValidResponse(PacketResp) Then
                        If PacketResp.DataLen > 1 AndAlso Not PacketResp.Data Is Nothing Then
                            If (PacketResp.Data(0) = 1) Then
                                PacketResp.Data(0) = 0
                                ' When the echoed id differs from msgID, the next queued reply
                                ' must hold the ack; without it the same chunk is sent again
                                ' while attempts remain.
                                If msgID <> PacketResp.Data(1) Then
                                    Dim index As Integer = Me.CommObj.GetNextPacket
                                    Threading.Thread.Sleep(10)
                                    If Me.CommObj.PacketHistory Is Nothing Then
                                        Continue While
                                    End If
                                    If index >= 0 And index < Me.CommObj.PacketHistory.Length Then
                                        With Me.CommObj.PacketHistory(index)
                                            If .DataLen > 1 Then
                                                If (.Data(0) = 1 And .Data(1) = msgID) Then
                                                    ' supportted
                                                Else
                                                    Continue While
                                                End If
                                            Else
                                                Continue While
                                            End If
                                        End With
                                    Else
                                        Continue While
                                    End If
                                End If
                                ' The device acknowledged the abort chunk, so the transfer stops
                                ' as failed.
                                If msgID = 255 Then
                                    retCode = GasCode.GAS_NOP
                                    GoTo exito
                                End If

                                succ = True
                                ' supportted
received_ack:
                                ' The final chunk has been acknowledged, so the whole image is
                                ' delivered.
                                If offset >= fmSize Then
                                    retCode = GasCode.GAS_OK
                                    GoTo exito
                                End If
                            End If
                        End If
                    End If
                End If
                ' A successful chunk goes back to the outer loop. Any other result is logged and
                ' resent, unless abort is set, in which case both loops are left and GAS_NOP is
                ' returned.
                If succ Then GoTo transferNextPacket
                DebugOut("Firmware transfer error: " & retCode.ToString, "")
                If abortSignal Then
                    Exit While
                End If
            End While
            Exit While
        End While
        retCode = GasCode.GAS_NOP

exito:
        ' The baud rate is restored only when fewer bytes than the image were sent and this call
        ' changed it. After a full transfer the rate is left at 115200.
        If lpBytesSent < fmBytes.Length Then
            If Me.CommObj.GetCurrentChannel = Channels.SERIAL_RAW Then
                If baudchanged Then
                    retCode = ReqChangeBaudrate(oldbaud)
                End If
            End If
        End If
        Me.CommObj.SetDelayBtwPacketsDefault()
        BusyFlag = False
        Return retCode
    End Function
    ''' <summary>
    ''' Uses the same announce, chunk, acknowledgement and abort protocol as ReqUploadFirmware, but
    ''' with the database command and 70-byte chunks. Example: a 150-byte database goes out as 70,
    ''' 70 and 10 bytes. Unlike the firmware path, it does not change the inter-packet delay, and it
    ''' retries a failed announce without pausing.
    ''' </summary>
    Public Function ReqUploadDatabase(ByRef dbBytes() As Byte, ByVal xorbyte As Byte, ByRef abortSignal As Boolean, ByRef lpBytesSent As Integer) As GasCode
        Dim retCode As GasCode
        Dim msgID As Byte = 0 ' 1...254
        Dim cmd As Byte = 1
        Dim dataLen As Integer
        Dim succ As Boolean
        Dim PacketResp As CComStream.GASPACKET
        Dim dataBuf() As Byte = New Byte(255) {}
        Dim offset As Integer
        Dim fmSize As Integer
        Dim i As Integer
        Dim lenOfPayload As Integer = 70
        Dim retries As Integer
        Dim j As Integer
        On Error Resume Next

        BusyFlag = True

        dataBuf(0) = msgID '0
        dataBuf(1) = cmd '1
        dataBuf(2) = xorbyte

        lpBytesSent = 0
        dataLen = CopyStrBytes(dataBuf, 3, dbBytes.Length.ToString)

        'change baud if serial
        If Me.CommObj.GetCurrentChannel = Channels.SERIAL_RAW Then
            ' On raw serial, 115200 is requested whatever the current rate is. No record is kept
            ' of the old rate.
            retCode = ReqChangeBaudrate(115200)
        End If
        Dim sendCount As Int32 = 0
        ' Busy codes repeat without limit. GAS_NOP is retried until sendCount reaches 3, so there
        ' are three attempts with no pause between them.
        Do
            retCode = SendCommand(GasCommand.CMD_DATABASE_UPLOAD, dataBuf, dataLen + 1, PacketResp)
            If retCode = GasCode.CONNECTION_BUSY Then
                Continue Do
            ElseIf retCode = GasCode.GAS_NOP Then
                sendCount += 1
                If sendCount < 3 Then
                    Continue Do
                End If
                Exit Do
            Else
                Exit Do
            End If
        Loop

        ' The acceptance rules match the firmware announce: GAS_OK, a valid reply and a first byte
        ' of 1. A refusal becomes GAS_NOP.
        If retCode = GasCode.GAS_OK Then
            If IsValidResponse(PacketResp) Then
                If PacketResp.DataLen > 0 AndAlso Not PacketResp.Data Is Nothing Then
                    If (PacketResp.Data(0) = 1) Then
                        ' supportted
                    Else
                        ' not supported
                        retCode = GasCode.GAS_NOP
                        GoTo skip_userwarn
                    End If
                Else
                    GoTo skip_userwarn
                End If
            Else
                GoTo skip_userwarn
            End If
        Else
            GoTo skip_userwarn
        End If

        offset = 0
        lpBytesSent = 0
        fmSize = dbBytes.Length()

transferNextPacket:
        While True

            'increment sequence id
            If msgID = 254 Then
                msgID = 1
            ElseIf msgID = 0 Then
                msgID = 1
            ElseIf msgID < 255 Then
                msgID = msgID + 1
            End If
            If msgID = 0 Or msgID = 255 Then
                msgID = 1
            End If
            If abortSignal Then
                msgID = 255
            End If


            dataBuf(0) = msgID

            dataLen = lenOfPayload

            If offset + dataLen > fmSize Then
                dataLen = fmSize - offset
            End If

            For i = 0 To dataLen - 1
                dataBuf(1 + i) = CByte(dbBytes(offset + i) Xor xorbyte)
            Next

            offset = offset + dataLen
            lpBytesSent = offset

            retries = 0
SndAgain:
            ' Each chunk gets at most four sends, with busy results counted as attempts. A 100 ms
            ' pause comes before each resend.
            While True
                retries += 1
                If retries > 4 Then
                    retCode = GasCode.GAS_NOP
                    GoTo skip_userwarn
                End If
                If retries > 1 Then
                    Threading.Thread.Sleep(100)
                End If
                retCode = SendCommand(GasCommand.CMD_DATABASE_UPLOAD, dataBuf, dataLen + 1, PacketResp)
                If retCode = GasCode.CONNECTION_BUSY Then
                    Continue While
                End If
                succ = False

                If retCode = GasCode.GAS_OK Then
                    If IsValidResponse(PacketResp) Then
                        If PacketResp.DataLen > 1 AndAlso Not PacketResp.Data Is Nothing Then
                            If (PacketResp.Data(0) = 1) Then
                                PacketResp.Data(0) = 0
                                ' When the echoed id does not match, the next queued packet index
                                ' is fetched. A null history, an index out of range or a short
                                ' entry leads to a resend of the same chunk.
                                If msgID <> PacketResp.Data(1) Then
                                    Dim index As Integer = CommObj.GetNextPacket
                                    Threading.Thread.Sleep(10)
                                    If Me.CommObj.PacketHistory Is Nothing Then
                                        Continue While
                                    End If
                                    If index >= 0 And index < CommObj.PacketHistory.Length Then
                                        With CommObj.PacketHistory(index)
                                            If .DataLen > 1 Then
                                                If (PacketResp.Data(0) = 1 And PacketResp.Data(1) = msgID) Then
                                                    ' supportted
                                                Else
                                                    Continue While
                                                End If
                                            Else
                                                Continue While
                                            End If
                                        End With
                                    Else
                                        Continue While
                                    End If
                                End If
                                If msgID = 255 Then
                                    retCode = GasCode.GAS_NOP
                                    GoTo skip_userwarn
                                End If

                                succ = True
                                ' supportted
received_ack:
                                If offset >= fmSize Then
                                    retCode = GasCode.GAS_OK
                                    GoTo skip_userwarn
                                End If
                            End If
                        End If
                    End If
                End If
                ' An acknowledged chunk moves on to the next one. Otherwise the error is logged
                ' and the chunk is resent, unless abort ends both loops with GAS_NOP.
                If succ Then GoTo transferNextPacket
                DebugOut("Databse transfer error: " & retCode.ToString, "")
                If abortSignal Then
                    Exit While
                End If
            End While
            Exit While
        End While
        retCode = GasCode.GAS_NOP

skip_userwarn:
        ' After an incomplete transfer on raw serial, the rate is set to 9600, whatever it was
        ' before the upload.
        If lpBytesSent < dbBytes.Length Then
            If Me.CommObj.GetCurrentChannel = Channels.SERIAL_RAW Then
                retCode = ReqChangeBaudrate(9600)
            End If
        End If
        BusyFlag = False
        Return retCode
    End Function
    ''' <summary>
    ''' Sends two parameter bytes (1 and &amp;HA), repeating without limit while the link is busy. A
    ''' first reply byte of 1 gives GAS_OK and any other first byte gives GAS_NOP. GAS_OK with an
    ''' empty reply is returned as is, and other codes are passed through.
    ''' </summary>
    Public Function ReqLaunchBootloader() As GasCode
        Dim retCode As GasCode
        Dim PacketResp As CComStream.GASPACKET
        Dim params(3) As Byte
        On Error Resume Next
        params(0) = 1
        params(1) = &HA
Snd_Again:
        retCode = SendCommand(GasCommand.REMOTE_CMD_LAUNCH_BOOTLOADER, params, 2, PacketResp)
        If retCode = GasCode.CONNECTION_BUSY Then
            GoTo Snd_Again
        End If
        If retCode = GasCode.GAS_OK Then
            If PacketResp.DataLen > 0 AndAlso Not PacketResp.Data Is Nothing Then
                If (PacketResp.Data(0) = 1) Then
                    Return GasCode.GAS_OK
                Else
                    ' not supported
                    Return GasCode.GAS_NOP
                End If
            End If
        End If
        Return retCode
    End Function
#End Region


    ''' <summary>
    ''' Loads the gas and smoke calibration certificates first if they are not loaded, and always
    ''' does so in simulator mode. It then polls the bench data and, if that parses, the bench
    ''' status. It returns GAS_OK only when both replies were decoded. On every other path it
    ''' returns the last SendCommand code, which can be GAS_OK even when nothing was parsed.
    ''' </summary>
    Public Function GasBenchUpdate() As GasCode
        Dim _ret As GasCode
        Dim ret As GasCode
        Dim tmp As CComStream.GASPACKET
        If CalibCertGas.isLoaded = False Or AutoGasLib.Config.IsSimulator Then
            ReqInfoGasCalibration()
        End If
        If CalibCertSmoke.isLoaded = False Or AutoGasLib.Config.IsSimulator Then
            ReqInfoSmokeCalibration()
        End If
        Dim params() As Byte = {}
        ret = SendCommand(GasCommand.REMOTE_CMD_GASBENCH_DATA, params, 0, tmp)

        ' Codes other than OK and busy return right away after a 10 ms pause. A busy result falls
        ' through, fails the length check below, and is returned.
        If ret = GasCode.GAS_OK OrElse ret = GasCode.CONNECTION_BUSY Then
        Else
            Threading.Thread.Sleep(10)
            GoTo NextStatusQuery
        End If

        ' One status byte plus 18 four-byte singles is 73 bytes, so DataLen must be at least 73.
        ' "And" evaluates both sides here.
        If IsValidResponse(tmp) And tmp.DataLen > 72 Then
            ' A copy of the reply bytes is read, not the array held by the packet.
            Dim packetcontent() As Byte = tmp.Data.Clone

            'extract content;
            If packetcontent(0) = 1 Then
                f = New System.IO.MemoryStream(packetcontent)
                g = New System.IO.BinaryReader(f)
                ' Skips the status byte. The singles then follow in this fixed order, read
                ' little-endian by BinaryReader.
                g.ReadByte()
                GasData.Co = g.ReadSingle
                GasData.CO2 = g.ReadSingle
                GasData.O2 = g.ReadSingle
                GasData.HC = g.ReadSingle
                GasData.NOx = g.ReadSingle
                GasData.Lambda = g.ReadSingle
                GasData.Pef = g.ReadSingle
                GasData.Rpm = g.ReadSingle
                GasData.Oil = g.ReadSingle
                GasData.DetectorTemp = g.ReadSingle
                GasData.AmbientTemp = g.ReadSingle
                GasData.GasPressure = g.ReadSingle
                GasData.VacuumPressure = g.ReadSingle
                GasData.O2Volt = g.ReadSingle
                GasData.WarmUp = g.ReadSingle
                GasData.AFR = g.ReadSingle
                Dim smoke1 As Single = g.ReadSingle
                Dim smoke2 As Single = g.ReadSingle
                ' The first smoke value goes through SetOpacity, while the second is stored raw.
                GasData.SetOpacity(smoke1)
                GasData.SmokeOpacity2.val = smoke2

                g.Close()
                f.Close()


                ret = SendCommand(GasCommand.REMOTE_CMD_GASBENCH_STATUS, params, 0, tmp)

                ' One status byte plus 33 one-byte fields is 34 bytes, so DataLen must exceed 33.
                ' afr_range is read only from 35 bytes and smoke_disconnected only from 36 bytes.
                If ret = GasCode.GAS_OK AndAlso (IsValidResponse(tmp) And tmp.DataLen > 33) Then

                    packetcontent = tmp.Data.Clone

                    'extract content;
                    If packetcontent(0) = 1 Then
                        ' Only the stream creation is guarded. If it fails, the last send code is
                        ' returned.
                        Try
                            f = New System.IO.MemoryStream(packetcontent)
                        Catch ex As Exception
                            GoTo NextStatusQuery
                        End Try

                        g = New System.IO.BinaryReader(f)
                        g.ReadByte()

                        With GasBenchStatus
                            .zero_progress = g.ReadByte
                            .zero_required = g.ReadByte
                            .warmup_progress = g.ReadByte
                            .calib_in_progress = g.ReadByte
                            .calib_required = g.ReadByte
                            .pressure_range = g.ReadByte
                            .ambient_temp_range = g.ReadByte
                            .detector_temp_range = g.ReadByte
                            .hc_range = g.ReadByte
                            .co_range = g.ReadByte
                            .co2_range = g.ReadByte
                            .o2_range = g.ReadByte
                            .nox_range = g.ReadByte
                            .oil_temp_range = g.ReadByte
                            .rpm_range = g.ReadByte
                            .vacuum_range = g.ReadByte
                            .pump1 = g.ReadByte
                            .pump2 = g.ReadByte
                            .solenoid1 = g.ReadByte
                            .solenoid2 = g.ReadByte
                            .vacuum_switch = g.ReadByte
                            .CO3digit = g.ReadByte
                            .hc_propane = g.ReadByte
                            .channel_error = g.ReadByte
                            .eeprom_failed = g.ReadByte
                            .bad_o2_sensor = g.ReadByte
                            .detector_low_signal = g.ReadByte
                            .bad_nox_sensor = g.ReadByte
                            .initial_zero_progress = g.ReadByte
                            .new_gas_data = g.ReadByte
                            .new_rpm_data = g.ReadByte
                            .lamp_error = g.ReadByte
                            .lambda_range = g.ReadByte
                            If tmp.DataLen > 34 Then .afr_range = g.ReadByte
                            If tmp.DataLen > 35 Then .smoke_disconnected = g.ReadByte
                        End With

                        g.Close()
                        f.Close()

                        _ret = GasCode.GAS_OK
                        GoTo exito
                    End If
                End If

            End If
        End If
NextStatusQuery:
        _ret = ret
exito:
        Return _ret

    End Function
    ''' <summary>
    ''' These stream and reader fields are reassigned on each GasBenchUpdate call and shared by
    ''' every caller of it.
    ''' </summary>
    Dim f As System.IO.MemoryStream
    Dim g As System.IO.BinaryReader

#Region "Communication support"

    ''' <summary>
    ''' Rejects only replies whose command is ping or connection id. The reply is not compared with
    ''' the command that was sent.
    ''' </summary>
    Private Function IsValidResponse(ByRef packet As CComStream.GASPACKET) As Boolean
        If packet.Cmd <> GasCommand.CMD_PING AndAlso packet.Cmd <> GasCommand.CMD_CONN_ID Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Waits up to 500 ms for the send semaphore, returning CONNECTION_BUSY without touching
    ''' PacketResp if it is not acquired. Otherwise PacketResp is cleared and set only when CommObj
    ''' returns a non-negative index into PacketHistory. Negative results become GAS_NOP,
    ''' ConnectionLost, CONNECTION_BUSY or NotConnected, depending on the connection state.
    ''' </summary>
    Private Function SendCommand(ByVal cmd As GasCommand, ByRef data() As Byte, ByVal datalen As Integer, ByRef PacketResp As CComStream.GASPACKET) As GasCode
        On Error Resume Next
        If Not semaSendCommand.WaitOne(500) Then
            Return GasCode.CONNECTION_BUSY
        End If
        Dim x As Integer
        SendCommand = GasCode.GAS_OK
        PacketResp = Nothing
        If CommObj.IsClientConnected Then
            x = -501
            Dim tries As Integer = 0
            ' While the low-level send returns -501, it is called again 1 ms later. tries exceeds
            ' 100 after the 101st call, which ends the loop.
            While x = -501
                x = CommObj.SendCommand(cmd, data, datalen)

                tries += 1
                If tries > 100 Then Exit While
                Threading.Thread.Sleep(1)
            End While

            If x < 0 Then
                SendCommand = GasCode.GAS_NOP
                Threading.Thread.Sleep(30)


                ' A dropped link is reset after a channel-specific wait: 5 s on WiFi, 100 ms on
                ' the CAN dongle. A reset result below 1 reports ConnectionLost, and otherwise the
                ' code stays GAS_NOP.
                If Not CommObj.IsClientConnected Then
                    If CommObj.GetCurrentChannel = Channels.WIFI Then
                        Threading.Thread.Sleep(5000)
                    End If
                    If CommObj.GetCurrentChannel = Channels.CANBUS_USB_DONGLE Then
                        Threading.Thread.Sleep(100)
                    End If
                    x = CommObj.ResetConnection()
                    If x < 1 Then
                        SendCommand = GasCode.ConnectionLost
                    End If
                Else
                    ' If the link is still up, the failure is reported as busy.
                    ' communicationWorking is cleared only while CommObj is running.
                    If CommObj.IsRunning Then
                        communicationWorking = False
                    End If
                    SendCommand = GasCode.CONNECTION_BUSY
                End If
            Else
                communicationWorking = True
                PacketResp = CommObj.PacketHistory(x)
            End If
        Else
            SendCommand = GasCode.NotConnected
        End If

        ' lastStatus and lastLastStatus still hold the two earlier results here, so this fires on
        ' the third busy in a row on the CAN dongle. It closes the link and raises
        ' ReconnectNeeded.
        If CommObj.GetCurrentChannel = Channels.CANBUS_USB_DONGLE And SendCommand = GasCode.CONNECTION_BUSY And lastStatus = GasCode.CONNECTION_BUSY And lastLastStatus = GasCode.CONNECTION_BUSY Then
            Console.WriteLine("Triple Busy. Restarting Connection.")
            CommObj.Close()
            RaiseEvent ReconnectNeeded()
        End If
        semaSendCommand.Release()
        ' The status history shifts only after the semaphore is released. Calls that time out on
        ' the semaphore return earlier and are not recorded.
        lastLastStatus = lastStatus
        lastStatus = SendCommand
        Return SendCommand
    End Function
    ''' <summary>
    ''' Convenience overload that sends the command with no parameter bytes.
    ''' </summary>
    Public Function ReqCommand(ByVal cmd As GasCommand, ByRef PacketResp As CComStream.GASPACKET) As GasCode
        On Error Resume Next
        Dim params() As Byte = {}
        Return ReqCommand(cmd, PacketResp, params)
    End Function
    ''' <summary>
    ''' Busy codes are retried every 1 ms without limit. The first result that is not busy is
    ''' returned directly, so callers never see CONNECTION_BUSY from here.
    ''' </summary>
    Public Function ReqCommand(ByVal cmd As GasCommand, ByRef PacketResp As CComStream.GASPACKET, ByVal param() As Byte) As GasCode
        On Error Resume Next
        Dim RetCode As GasCode
        Dim tries As Integer = 0
        PacketResp.DataLen = 0
        Do
            RetCode = SendCommand(cmd, param, param.Length, PacketResp)
            If RetCode = GasCode.CONNECTION_BUSY Then
                Threading.Thread.Sleep(1)
                Continue Do
            End If
            Return RetCode
        Loop
        Threading.Thread.Sleep(1)
        Return RetCode
    End Function
    ''' <summary>
    ''' Returns an empty string unless the reply has more than one byte and Data(0) is 1. The text
    ''' starts at index 1 and ends before the first zero byte. Example: for bytes 1, 'A', 'B', 0
    ''' with DataLen 6, the zero is at index 3, so y is 2 and "AB" is returned. With no zero, all
    ''' bytes after the first are used.
    ''' </summary>
    Public Function EvalString(ByRef packet As CComStream.GASPACKET) As String
        On Error Resume Next
        Dim ret As String = ""
        If packet.DataLen > 1 Then
            If packet.Data(0) = 1 Then
                Dim x, y As Integer
                y = packet.DataLen - 1
                For x = 1 To packet.DataLen - 1
                    If packet.Data(x) = 0 Then
                        y = x - 1
                        Exit For
                    End If
                Next

                ' Bytes are decoded with code page 1252.
                ret = System.Text.Encoding.GetEncoding(1252).GetString(packet.Data, 1, y)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns an empty string for any code other than GAS_OK or for a refused reply.
    ''' </summary>
    Public Function ReqInfoBluetoothName() As String
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET
        On Error Resume Next
        Dim thisName As String = ""
        x = ReqCommand(GasCommand.REMOTE_CMD_CONF_BLUETOOTH_NAME, Packetresp)
        If x = GasCode.GAS_OK Then
            thisName = EvalString(Packetresp)
        End If
        Return thisName
    End Function


    ''' <summary>
    ''' When the cached type is undefined, the getter asks with the device command and, if that is
    ''' not GAS_OK, with the smokemeter command. The type is taken from Data(1). A GAS_OK reply
    ''' shorter than two bytes stops the loop and leaves the type undefined. The getter does not
    ''' store what it reads.
    ''' </summary>
    Property DevModelType() As AutoGasLib.DEV_MODELTYPE
        Get
            If Me.m_dev_model_type = DEV_MODELTYPE.TYPE_UNDEF_0 Then
                Dim ret As AutoGasLib.DEV_MODELTYPE

                Dim x As GasCode
                Dim resp As CComStream.GASPACKET
                Dim index As Integer = 0
                On Error Resume Next
                While index <= 1
                    ret = DEV_MODELTYPE.TYPE_UNDEF_0
                    If index = 0 Then
                        x = Me.ReqCommand(GasCommand.CMD_GET_DEV_MODEL_TYPE, resp)
                    Else
                        x = Me.ReqCommand(GasCommand.CMD_GET_SMOKEMETER_MODEL_TYPE, resp)
                    End If
                    If x = GasCode.GAS_OK Then

                        If resp.DataLen > 1 Then
                            ret = CType(resp.Data(1), DEV_MODELTYPE)
                            Exit While
                        End If
                        Exit While
                    End If
                    index += 1
                End While
                Return ret
            End If
            Return Me.m_dev_model_type
        End Get
        Set(ByVal Value As AutoGasLib.DEV_MODELTYPE)
            ' The setter sends [1, Value] with the same commands and repeats while busy. Any
            ' result other than GAS_NOP ends the property and resets the cache to undefined, so
            ' the next get asks the device again. GAS_NOP on the first command moves on to the
            ' second, and GAS_NOP on the second throws. Error trapping is switched off first so
            ' the exception reaches the caller.
            Dim x As GasCode
            Dim param(1) As Byte
            Dim resp As CComStream.GASPACKET
            Dim index As Integer = 0
            On Error Resume Next
            While index <= 1
                param = New Byte(1) {}
                param(0) = 1
                param(1) = Value
Snd_Again:
                If index = 0 Then
                    x = Me.SendCommand(GasCommand.CMD_GET_DEV_MODEL_TYPE, param, 2, resp)
                Else
                    x = Me.SendCommand(GasCommand.CMD_GET_SMOKEMETER_MODEL_TYPE, param, 2, resp)
                End If
                If x = GasCode.CONNECTION_BUSY Then
                    GoTo Snd_Again
                End If
                If x <> GasCode.GAS_NOP Then
                    Me.m_dev_model_type = DEV_MODELTYPE.TYPE_UNDEF_0
                    Exit Property
                End If
                If index >= 1 Then
                    On Error GoTo 0
                    Throw New ArgumentException("Connection Failure. Could not process request.")
                End If
                index += 1
            End While
        End Set
    End Property


    ''' <summary>
    ''' This and the next three info queries cache the decoded string in GasDeviceInfo only on
    ''' GAS_OK, even if the string is empty. They return an empty string otherwise.
    ''' </summary>
    Public Function ReqInfoBuildDate() As String
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET
        On Error Resume Next
        Dim thisName As String = ""
        x = ReqCommand(GasCommand.REMOTE_CMD_INFO_BUILDDATE, Packetresp)
        If x = GasCode.GAS_OK Then
            thisName = EvalString(Packetresp)
            GasDeviceInfo.buildDate = thisName
        End If
        Return thisName
    End Function
    Public Function ReqInfoManufacturer() As String
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET
        On Error Resume Next
        Dim thisName As String = ""
        x = ReqCommand(GasCommand.REMOTE_CMD_INFO_MANUFACTURER, Packetresp)
        If x = GasCode.GAS_OK Then
            thisName = EvalString(Packetresp)
            GasDeviceInfo.manufacturer = thisName
        End If
        Return thisName
    End Function
    Public Function ReqInfoModelName() As String
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET
        On Error Resume Next
        Dim thisName As String = ""
        x = ReqCommand(GasCommand.REMOTE_CMD_INFO_MODELNAME, Packetresp)
        If x = GasCode.GAS_OK Then
            thisName = EvalString(Packetresp)
            GasDeviceInfo.modelName = thisName
        End If
        Return thisName
    End Function
    Public Function ReqInfoProductName() As String
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET
        On Error Resume Next
        Dim thisName As String = ""
        x = ReqCommand(GasCommand.REMOTE_CMD_INFO_PRODUCTNAME, Packetresp)
        If x = GasCode.GAS_OK Then
            thisName = EvalString(Packetresp)
            GasDeviceInfo.productName = thisName
        End If
        Return thisName
    End Function
    ''' <summary>
    ''' Makes up to three requests. Each GAS_OK reply overwrites the cached serial number, and a
    ''' non-empty one stops the loop. A 100 ms pause follows only an OK reply that was empty. Other
    ''' codes retry at once.
    ''' </summary>
    Public Function ReqInfoSerialNo() As String
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET

        Dim thisName As String = ""
        Dim r As Integer = 0

        On Error Resume Next

        thisName = ""
        For r = 1 To 3
            x = ReqCommand(GasCommand.REMOTE_CMD_INFO_SERIALNO, Packetresp)
            If x = GasCode.GAS_OK Then
                thisName = EvalString(Packetresp)
                GasDeviceInfo.serialNo = thisName
                If thisName <> "" Then Exit For
                Threading.Thread.Sleep(100)
            End If
        Next
        Return thisName
    End Function
    ''' <summary>
    ''' Has no error trap. A leading "v" is stripped and the rest is converted with CSng under the
    ''' current culture, so "v1.23" becomes 1.23 where "." is the decimal separator. A conversion
    ''' failure leaves versionNo unchanged, while the raw string is still returned.
    ''' </summary>
    Public Function ReqInfoVersionNo() As String
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET
        Dim thisName As String = ""

        x = Me.ReqCommand(GasCommand.REMOTE_CMD_INFO_VERSION, Packetresp)
        If x = GasCode.GAS_OK Then
            thisName = EvalString(Packetresp)
            Try
                GasDeviceInfo.versionNo = CSng(thisName.Replace("v", ""))
            Catch ex As Exception
            End Try
        End If
        Return thisName
    End Function
    ''' <summary>
    ''' Gives display names for four region codes. Any other value yields "Undefined".
    ''' </summary>
    Function ToString(ByVal code As REGION_CODE) As String
        ToString = "Undefined"
        Select Case code
            Case REGION_CODE.REGION_AU
                ToString = "Australia"
            Case REGION_CODE.REGION_FIJI
                ToString = "Fiji"
            Case REGION_CODE.REGION_UK
                ToString = "UK"
            Case REGION_CODE.REGION_AUMINING
                ToString = "AU Mining"
        End Select
    End Function
    ''' <summary>
    ''' ReqCommand already absorbs busy codes, so this loop normally runs once. On GAS_OK the region
    ''' is cached even when the reply is too short or refused, in which case it stays
    ''' REGION_UNDEFINED.
    ''' </summary>
    Public Function ReqInfoRegionCode() As REGION_CODE
        Dim x As GasCode
        Dim Packetresp As CComStream.GASPACKET
        Dim regionCode As REGION_CODE = REGION_CODE.REGION_UNDEFINED

        Do
            x = Me.ReqCommand(GasCommand.REMOTE_CMD_INFO_REGION_CODE, Packetresp)
            If x = GasCode.GAS_OK Then
                If Packetresp.DataLen >= 2 AndAlso Packetresp.Data(0) = 1 Then
                    regionCode = CType(Packetresp.Data(1), REGION_CODE)
                End If
                GasDeviceInfo.regionCode = regionCode
                Exit Do
            End If
        Loop While x = GasCode.CONNECTION_BUSY
        Return regionCode
    End Function
    ''' <summary>
    ''' Reply layout after the status byte: name, address and number, each as a one-byte length
    ''' followed by that many bytes, so each field is at most 255 bytes. Example: a length of 3 at
    ''' index 1 covers indices 2 to 4, and the next length sits at index 5. Fields are updated only
    ''' on an accepted reply.
    ''' </summary>
    Public Function ReqInfoVehicleTestStation() As GasCode
        Dim Packetresp As CComStream.GASPACKET
        With TestStation
            Dim x As GasCode = ReqCommand(GasCommand.CMD_GETINFORECORD_VEHICLE_TESTSTATION, Packetresp)
            Dim strLen As Integer
            Dim offset As Integer
            If x = GasCode.GAS_OK AndAlso Packetresp.DataLen > 0 AndAlso Packetresp.Data(0) = 1 Then
                offset = 1
                strLen = Packetresp.Data(offset) : offset += 1
                .Name = bytesToString(Packetresp.Data, offset, strLen) : offset += strLen

                strLen = Packetresp.Data(offset) : offset += 1
                .Address = bytesToString(Packetresp.Data, offset, strLen) : offset += strLen

                strLen = Packetresp.Data(offset) : offset += 1
                .Number = bytesToString(Packetresp.Data, offset, strLen) : offset += strLen
            End If
            Return x
        End With
    End Function
    ''' <summary>
    ''' The local TestStation is updated before sending, whatever the result. The payload is 1
    ''' followed by three fields, each written as its length plus one, its code page 1252 bytes and
    ''' a zero terminator. For example, "AB" is written as 3, 'A', 'B', 0. A string of 255 or more
    ''' bytes makes CByte throw an OverflowException, and no handler here catches it.
    ''' </summary>
    Public Function SetInfoVehicleTestStation(ByVal vts As AutoGasLib.GTVehicleTestStation) As GasCode
        Dim PacketResp As CComStream.GASPACKET

        Me.TestStation.Name = vts.Name
        Me.TestStation.Number = vts.Number
        Me.TestStation.Address = vts.Address

        Dim PayloadStream As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim PayloadWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(PayloadStream)
        PayloadWriter.Write(CByte(1))

        Dim byteStr() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(vts.Name)
        Dim strLen As Integer = byteStr.Length
        PayloadWriter.Write(CByte(strLen + 1))
        PayloadWriter.Write(byteStr, 0, byteStr.Length)
        PayloadWriter.Write(CByte(0))

        byteStr = System.Text.Encoding.GetEncoding(1252).GetBytes(vts.Address)
        strLen = byteStr.Length
        PayloadWriter.Write(CByte(strLen + 1))
        PayloadWriter.Write(byteStr, 0, byteStr.Length)
        PayloadWriter.Write(CByte(0))

        byteStr = System.Text.Encoding.GetEncoding(1252).GetBytes(vts.Number)
        strLen = byteStr.Length
        PayloadWriter.Write(CByte(strLen + 1))
        PayloadWriter.Write(byteStr, 0, byteStr.Length)
        PayloadWriter.Write(CByte(0))

        ' GetBuffer can return a larger array than was written, so Position supplies the true
        ' payload length.
        Dim payload() As Byte = PayloadStream.GetBuffer
        Dim plen As Integer = PayloadStream.Position

        ' SendCommand is repeated with no pause for as long as it returns this code.
        Dim ret As GasCode = &HFFFFFFF4

        While ret = &HFFFFFFF4 'connection busy
            ret = SendCommand(GasCommand.CMD_GETINFORECORD_VEHICLE_TESTSTATION, payload, plen, PacketResp)
        End While

        Return ret
    End Function
    ''' <summary>
    ''' Sends [1, 4] when forceRead is set, and [1, 3] otherwise. An accepted reply of at least 6
    ''' bytes holds the serial as a little-endian UInt32 at bytes 2 to 5, after the status byte and
    ''' one skipped byte. The serial is also cached in SmokeData. serialNo stays 0 on failure.
    ''' </summary>
    Public Function ReqSmokeMeterSerial(ByRef serialNo As UInt32, ByVal forceRead As Boolean) As GasCode
        Dim param() As Byte = {}
        Dim PacketResp As CComStream.GASPACKET
        serialNo = 0

        If forceRead Then
            ReDim param(1)
            param(0) = 1
            param(1) = 4
        Else
            ReDim param(1)
            param(0) = 1
            param(1) = 3
        End If
        Dim ret As GasCode = ReqCommand(GasCommand.CMD_SMOKEMETER_SERIAL_ACCESS, PacketResp, param)
        If ret = GasCode.GAS_OK AndAlso PacketResp.DataLen >= 6 Then
            Dim codeOK As Boolean = (PacketResp.Data(0) = 1)
            If codeOK Then
                Dim mstream As New System.IO.MemoryStream(PacketResp.Data, False)
                Dim reader As New System.IO.BinaryReader(mstream)
                reader.ReadByte()
                reader.ReadByte()
                serialNo = reader.ReadUInt32()
                SmokeData.meterSerialNo = serialNo
                reader.Close()
                mstream.Close()
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Parameters are 1, the command type, then the serial in little-endian order. Example:
    ''' &amp;H01020304 is sent as 04, 03, 02, 01.
    ''' </summary>
    Public Function ReqSmokeMeterSerialChange(ByVal serialNo As UInt32, ByVal cmdType As AutoGasLib.SMOKEMETER_SERIALNO) As GasCode
        Dim param(5) As Byte
        Dim PacketResp As CComStream.GASPACKET
        param(0) = 1
        param(1) = cmdType
        param(2) = serialNo And &HFF
        param(3) = (serialNo >> 8) And &HFF
        param(4) = (serialNo >> 16) And &HFF
        param(5) = (serialNo >> 24) And &HFF

        Dim ret As GasCode = ReqCommand(GasCommand.CMD_SMOKEMETER_SERIAL_ACCESS, PacketResp, param)
        If ret = GasCode.GAS_OK AndAlso PacketResp.DataLen >= 6 Then
            Dim codeOK As Boolean = (PacketResp.Data(0) = 1)
            If codeOK Then
                Dim mstream As New System.IO.MemoryStream(PacketResp.Data, False)
                Dim reader As New System.IO.BinaryReader(mstream)
                reader.ReadByte()
                reader.ReadByte()
                serialNo = reader.ReadUInt32()
                reader.Close()
                mstream.Close()
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' The caller must pass an array of at least two elements, which is zeroed first. It is filled
    ''' from Data(1) and Data(2) only when an accepted reply has at least 3 bytes. With no error
    ''' trap here, a shorter or null array throws.
    ''' </summary>
    Public Function ReqSmokeMeterFwVersion(ByRef fwVersion() As Byte) As GasCode
        Dim PacketResp As CComStream.GASPACKET
        fwVersion(0) = 0 : fwVersion(1) = 0
        Dim ret As GasCode = ReqCommand(GasCommand.REMOTE_CMD_SMOKEMETER_FW_VERSION, PacketResp)
        If ret = GasCode.GAS_OK AndAlso PacketResp.DataLen >= 3 Then
            Dim codeOK As Boolean = (PacketResp.Data(0) = 1)
            If codeOK Then
                fwVersion(0) = PacketResp.Data(1)
                fwVersion(1) = PacketResp.Data(2)
            End If
        End If
        Return ret
    End Function
#End Region
End Class
