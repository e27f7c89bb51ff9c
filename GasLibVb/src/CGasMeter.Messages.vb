' Talks to the gas analyser over CommObj through SendCommand and turns its binary replies into the
' library's own state. Two calibration readers ask for the GET_INFO record, check its length and
' leading version byte, then walk it with a BinaryReader in a fixed field order into CalibCertGas
' or CalibCertSmoke. ProcessMessages is the polling step. It asks for the status words, compares
' them with the values kept from the previous call in gasmeter_teststatus, gasmeter_testerrors and
' gasmeter_testseq, raises change events, and at times calls ReqGetInstruction, which shares
' GasStatus.instructionId with it. ConvertBasicTestBytes is a standalone decoder for a test record
' byte array.
Imports System.Threading
Imports System.IO
Imports AutoGasLib

Partial Public Class CGasMeter


    ''' <summary>
    ''' Returns True only when the device answered COMMS_OK with at least 172 data bytes whose first
    ''' byte is 1; CalibCertGas is then filled from fixed offsets read in order. Multi-byte words
    ''' are little-endian: the low byte comes first, then the next byte is shifted left by 8, so
    ''' bytes 0x02, 0x01 give 0x0102 = 258. A field whose parse throws keeps its previous value, but
    ''' reading carries on.
    ''' </summary>
    Public Function ReqInfoGasCalibration() As Boolean
        'retrieve all calibration information stored on device
        Dim MyPacket As CComStream.GASPACKET = Nothing
        Dim moduleCode As GasCode
        Dim TempByte As Byte()
        Dim s As IO.MemoryStream
        Dim br As IO.BinaryReader
        Dim wordValue As Integer
        Dim currentdate As DateTime
        ReDim TempByte(1)
        TempByte(0) = 1
        TempByte(1) = 1 '1=gas, 2=smoke
        With Me.CalibCertGas
            'now start processing response data
            moduleCode = GasCode.COMM_INPROGRESS
            ' Resends GET_INFO for as long as SendCommand reports COMM_INPROGRESS, with no delay
            ' or retry limit; any other code ends the loop.
            Do While moduleCode = GasCode.COMM_INPROGRESS
                moduleCode = SendCommand(GasCommand.GET_INFO, TempByte, TempByte.Length, MyPacket)
            Loop
            If moduleCode = GasCode.COMMS_OK Then
                'need to check first byte of data. If dataLength is zero then something is wrong
                If MyPacket.DataLen >= 172 Then
                    'if first byte is not 1 then data is invalid
                    If MyPacket.Data(0) <> 1 Then
                        ReqInfoGasCalibration = False
                        Exit Function
                    End If
                Else
                    If MyPacket.DataLen < 172 Then
                        ReqInfoGasCalibration = False
                        Exit Function
                    End If
                End If
                'at this stage we are pretty sure the data is valid
                s = New IO.MemoryStream(MyPacket.Data, False)
                ' The reader starts at offset 0, so the first byte it skips is the same byte
                ' checked above. From here the layout is: bytes 2-8 calibration date and time,
                ' 9-12 expiry date, 13 model, 14-43 reference values, 44-93 before values, 94-143
                ' after values and 144-145 result. Two sensor blocks of date plus count follow,
                ' then the temperature calibration date and four 16-bit words, which end at offset
                ' 170.
                br = New IO.BinaryReader(s)
                ' isLoaded is set before any field is parsed, so it stays True even if later
                ' fields fail to convert.
                .isLoaded = True
                br.ReadByte() 'timezone (ignore)
                br.ReadByte() 'daylight savings
                currentdate = New DateTime
                Dim year As Integer = br.ReadByte
                year = year Or (CInt(br.ReadByte) << 8)
                Dim month As Integer = br.ReadByte
                Dim day As Integer = br.ReadByte
                Dim hour As Integer = br.ReadByte
                Dim minute As Integer = br.ReadByte
                Dim second As Integer = br.ReadByte
                ' A zero year, month or day leaves calDate untouched; other impossible values such
                ' as month 13 make the DateTime constructor throw, and the swallowed exception has
                ' the same effect.
                If year <> 0 And month <> 0 And day <> 0 Then
                    Try
                        currentdate = New DateTime(year, month, day, hour, minute, second)
                        .calDate = currentdate
                    Catch ex As Exception
                    End Try
                End If
                year = br.ReadByte
                year = year Or (CInt(br.ReadByte) << 8)
                month = br.ReadByte
                day = br.ReadByte
                If year <> 0 And month <> 0 And day <> 0 Then
                    Try
                        currentdate = New DateTime(year, month, day)
                        .expiry = currentdate
                    Catch ex As Exception

                    End Try
                End If
                .model = br.ReadByte

                Try
                    ' bytesToStringNum reads from the packet array directly and does not move the
                    ' reader, so each call is followed by a manual 10-byte step of
                    ' BaseStream.Position to keep the following reads aligned.
                    .refData.Co = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                    br.BaseStream.Position = br.BaseStream.Position + 10
                    .refData.Co2 = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                    br.BaseStream.Position = br.BaseStream.Position + 10
                    .refData.Hc = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                    br.BaseStream.Position = br.BaseStream.Position + 10
                Catch
                End Try
                Try
                    'now read note 1 for the before calibration values
                    With .beforeCalib
                        .Co = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                        .Co2 = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                        .Hc = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10

                        .O2 = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                        .Nox = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                    End With
                Catch ex As Exception

                End Try
                Try
                    'now read note 2 for the after calibration values
                    With .afterCalib
                        .Co = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                        .Co2 = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                        .Hc = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10

                        .O2 = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                        .Nox = bytesToStringNum(MyPacket.Data, br.BaseStream.Position, 10)
                        br.BaseStream.Position = br.BaseStream.Position + 10
                    End With
                Catch ex As Exception

                End Try

                ' The result word sits at offset 144. CType from an Integer to an enum does not
                ' check membership, so a value the enum does not define is still stored.
                wordValue = br.ReadByte
                wordValue = wordValue Or (CInt(br.ReadByte) << 8)
                Try
                    .result = CType(wordValue, GasCalibResult)
                Catch ex As Exception
                    .result = Nothing
                End Try

                year = br.ReadByte
                year = year Or (CInt(br.ReadByte) << 8)
                month = br.ReadByte
                day = br.ReadByte
                ' Sensor install dates are not checked for zero first, so a zero year, month or
                ' day makes the constructor throw and the previous InstallDate is kept.
                Try
                    .o2SensorInstallDate.InstallDate = New DateTime(year, month, day)
                Catch ex As Exception
                End Try
                wordValue = br.ReadByte
                wordValue = wordValue Or (CInt(br.ReadByte) << 8)
                ' Install counts are plain little-endian words; for example bytes 3, 0 give 3
                ' installations.
                .o2SensorInstallDate.NoOfInstallations = wordValue
                year = br.ReadByte
                year = year Or (CInt(br.ReadByte) << 8)
                month = br.ReadByte
                day = br.ReadByte
                Try
                    .noxSensorInstallDate.InstallDate = New DateTime(year, month, day)
                Catch ex As Exception
                End Try
                wordValue = br.ReadByte
                wordValue = wordValue Or (CInt(br.ReadByte) << 8)
                .noxSensorInstallDate.NoOfInstallations = wordValue
                year = br.ReadByte
                year = year Or (CInt(br.ReadByte) << 8)
                month = br.ReadByte
                day = br.ReadByte
                Try
                    .tempCalib.calDate = New DateTime(year, month, day)
                Catch ex As Exception
                End Try
                With .tempCalib
                    ' Four unsigned 16-bit little-endian words: two ADC readings, then two
                    ' temperatures stored in tenths, so a raw 235 becomes 23.5.
                    .calPoint1.adc = br.ReadUInt16
                    .calPoint2.adc = br.ReadUInt16
                    .calPoint1.temp = br.ReadUInt16 / 10.0F
                    .calPoint2.temp = br.ReadUInt16 / 10.0F
                End With

                'extended data for later version of calibration data
                If br.BaseStream.Position + 2 <= MyPacket.DataLen Then
                    ' The optional tail starts at offset 170. It is used only when its 16-bit
                    ' marker equals &H5218 and all 12 bytes of the three singles fit. A 172-byte
                    ' packet reads the marker but no singles, which leaves the Pef values
                    ' unchanged.
                    If br.ReadUInt16 = &H5218 Then
                        If br.BaseStream.Position + 12 <= MyPacket.DataLen Then
                            .refData.Pef = br.ReadSingle
                            .beforeCalib.Pef = br.ReadSingle
                            .afterCalib.Pef = br.ReadSingle
                        End If
                    End If
                End If

                ' Both Close calls sit in a swallowed Try so a close failure cannot turn a parsed
                ' record into a False result.
                Try
                    br.Close()
                    s.Close()
                Catch ex As Exception
                End Try
                ReqInfoGasCalibration = True

            Else
                'communication problem with gas analyser
                ReqInfoGasCalibration = False
            End If
        End With
    End Function
    ''' <summary>
    ''' Uses the same request and date decoding as the gas reader, but with payload byte 2 and a
    ''' 101-byte minimum. The first byte must be 1 or 2 and is kept as verNo, which decides where
    ''' the serial number comes from. After the header the reader expects a signature word of 29800,
    ''' then fixed bench fields, then one to three SmokeCalibCertPoint records that parse themselves
    ''' from the same reader.
    ''' </summary>
    Public Function ReqInfoSmokeCalibration() As Boolean
        'retrieve all calibration information stored on device
        Dim MyPacket As CComStream.GASPACKET = Nothing
        Dim moduleCode As GasCode
        Dim TempByte As Byte()
        Dim verNo As Byte = 0
        Dim s As IO.MemoryStream
        Dim br As IO.BinaryReader
        Dim currentdate As DateTime
        ReDim TempByte(1)
        TempByte(0) = 1
        TempByte(1) = 2 '1=gas, 2=smoke
        With Me.CalibCertSmoke
            'now start processing response data
            moduleCode = GasCode.COMM_INPROGRESS
            Do While moduleCode = GasCode.COMM_INPROGRESS
                moduleCode = SendCommand(GasCommand.GET_INFO, TempByte, TempByte.Length, MyPacket)
            Loop
            If moduleCode = GasCode.COMMS_OK Then
                'need to check first byte of data. If dataLength is zero then something is wrong
                If MyPacket.DataLen >= 101 Then
                    'first byte holds the version (1 or 2), anything else means invalid data
                    If MyPacket.Data(0) < 1 Or MyPacket.Data(0) > 2 Then
                        ReqInfoSmokeCalibration = False
                        Exit Function
                    End If
                    verNo = MyPacket.Data(0)
                Else
                    If MyPacket.DataLen < 101 Then
                        ReqInfoSmokeCalibration = False
                        Exit Function
                    End If
                End If
                'at this stage we are pretty sure the data is valid
                s = New IO.MemoryStream(MyPacket.Data, False)
                br = New IO.BinaryReader(s)
                .isLoaded = True
                br.ReadByte() 'timezone (ignore)
                br.ReadByte() 'daylight savings
                currentdate = New DateTime
                Dim year As Integer = br.ReadByte
                year = year Or (CInt(br.ReadByte) << 8)
                Dim month As Integer = br.ReadByte
                Dim day As Integer = br.ReadByte
                Dim hour As Integer = br.ReadByte
                Dim minute As Integer = br.ReadByte
                Dim second As Integer = br.ReadByte
                If year <> 0 And month <> 0 And day <> 0 Then
                    Try
                        currentdate = New DateTime(year, month, day, hour, minute, second)
                        .calDate = currentdate
                    Catch ex As Exception
                    End Try
                End If
                year = br.ReadByte
                year = year Or (CInt(br.ReadByte) << 8)
                month = br.ReadByte
                day = br.ReadByte
                If year <> 0 And month <> 0 And day <> 0 Then
                    Try
                        currentdate = New DateTime(year, month, day)
                        .expiry = currentdate
                    Catch ex As Exception

                    End Try
                End If
                ' This overload of bytesToString takes the reader and is not followed by a
                ' Position step, unlike the array overload used for the bench serial, which needs
                ' a manual 7-byte step.
                .deviceName = bytesToString(br)
                .model = bytesToString(br)
                .version = bytesToString(br)
                bytesToString(br) 'serial no.
                .deviceInfo.regionCode = br.ReadByte()
                ' Version 2 records carry the serial number here as a 32-bit integer. Version 1
                ' records have no such field, so the serial number is taken from
                ' SmokeData.meterSerialNo instead.
                If verNo > 1 Then
                    .serialNo = br.ReadInt32().ToString()
                Else
                    .serialNo = SmokeData.meterSerialNo.ToString()
                End If
                ' position marks the start of a fixed 30-byte block. The fields read below cover
                ' 29 bytes: signature 2, point count 1, reserved 8, bench serial 7, factor and
                ' four temperatures 5, and three words 6. The seek to position + 30 puts the
                ' reader on the result word no matter where these reads stop.
                Dim position As Integer = br.BaseStream.Position
                Dim testSig As UInt16 = br.ReadUInt16
                ' A wrong signature returns False with isLoaded already True and the header fields
                ' already overwritten.
                If testSig <> 29800 Then
                    ReqInfoSmokeCalibration = False
                    Exit Function
                End If
                Dim numPoints As Byte = br.ReadByte()
                br.ReadUInt16() ' reserve (previously cfi/cf2 addr kpa)
                br.ReadByte() ' reserve (Previously hc addr 132)
                br.ReadByte() ' reserve
                br.ReadByte() ' reserve
                br.ReadByte() ' reserve
                br.ReadByte() ' reserve
                br.ReadByte() ' reserve
                .benchSerialNo = bytesToString(MyPacket.Data, br.BaseStream.Position, 7)
                br.BaseStream.Position = br.BaseStream.Position + 7
                .windowFactor = br.ReadByte
                .ambientTemperature = br.ReadByte()
                .gasTemperature = br.ReadByte
                .tubeTemperature = br.ReadByte
                .detectorTemperature = br.ReadByte
                .meterStatus = br.ReadUInt16
                .ledOffIntensity = br.ReadUInt16
                .ledOnIntensity = br.ReadUInt16
                br.BaseStream.Position = position + 30
                Dim x As Byte
                Try
                    ' The first point is required: if the result word or that point cannot be
                    ' read, the method returns False.
                    .result = CType(br.ReadUInt16(), GasCalibResult)
                    .points = New System.Collections.Generic.List(Of SmokeCalibCertPoint)
                    .points.Add(New SmokeCalibCertPoint(br))
                Catch ex As Exception
                    ReqInfoSmokeCalibration = False
                    Exit Function
                End Try

                'optional second point
                If numPoints > 1 Then
                    x = br.ReadByte
                    If x < 1 Then x = 1
                Else
                    x = 1
                End If
                If x > 1 Then
                    .points.Add(New SmokeCalibCertPoint(br))
                    If x > 2 Then .points.Add(New SmokeCalibCertPoint(br))
                End If

                Try
                    br.Close()
                    s.Close()
                Catch ex As Exception
                End Try
                ReqInfoSmokeCalibration = True

            Else
                'communication problem with gas analyser
                ReqInfoSmokeCalibration = False
            End If
        End With
    End Function
    ''' <summary>
    ''' Reports the stored communicationWorking flag without contacting the device.
    ''' </summary>
    Public Function ReqCommunicationWorking() As Boolean
        ReqCommunicationWorking = communicationWorking
    End Function
    ''' <summary>
    ''' Each call sends one status request and returns the code from SendCommand. Codes other than
    ''' COMMS_OK and COMM_INPROGRESS also block for two seconds before returning, which spaces out
    ''' repeated polls while the link is failing.
    ''' </summary>
    Public Function ProcessMessages() As GasCode
        'this module issues commands to the gas analyser to control it and download test results.
        'Once per second (at least) this subroutine is called, it will issue a command to the 
        'gas analyser to poll it for any new results.  This function will update all relevant
        'status information as well as retrieving new smoke readings.

        Dim moduleCode As GasCode
        Dim current_powerMode As Boolean
        ' Keeps its count across calls; it drives the periodic instruction request below.
        Static updateInstruction As Integer = 0
        Dim MyPacket As CComStream.GASPACKET = Nothing

        ' Any runtime error in the rest of the method is skipped and execution continues at the
        ' next statement, so the stored previous values at the end are still written.
        On Error Resume Next

        '=================================================================
        'Poll command get_test results.  Process status and determine if needs to be updated if
        'the state of testing changes.
        Dim TempByte(1) As Byte
        TempByte(0) = 1
        ' The last instruction id received by ReqGetInstruction is echoed back with every status
        ' poll.
        TempByte(1) = GasStatus.instructionId
        ' MyPacket is filled by SendCommand. COMM_INPROGRESS is accepted as well as COMMS_OK, so
        ' such a reply still goes on to IsValidResponse.
        moduleCode = Me.SendCommand(GasCommand.REMOTE_CMD_SENDSTATUS, TempByte, 2, MyPacket)

        If moduleCode <> GasCode.COMMS_OK And moduleCode <> GasCode.COMM_INPROGRESS Then
            Thread.Sleep(2000)
            ProcessMessages = moduleCode
            Exit Function
        End If

        ' At least 7 bytes are needed for the status, error and sequence words. Data(7), when
        ' present, is read for the power mode.
        If Me.IsValidResponse(MyPacket) = False Or MyPacket.DataLen <= 6 Then
            ProcessMessages = moduleCode
            Exit Function
        End If
        If MyPacket.Data(0) <> 1 Then
            'Command not supported
            ProcessMessages = moduleCode
            Exit Function
        End If


        ' Status, errors and sequence are 16-bit little-endian words at bytes 1-2, 3-4 and 5-6.
        ' For example, Data(1) = &H10 and Data(2) = &H02 give status &H0210, with the test-running
        ' bit &H10 and the power-mode bit &H200 set.
        Dim tempTestStatus As UInt32 = MyPacket.Data(1)
        tempTestStatus = tempTestStatus Or (CUInt(MyPacket.Data(2)) << 8)
        Dim tempTestErrors As UInt32 = MyPacket.Data(3)
        tempTestErrors = tempTestErrors Or (CUInt(MyPacket.Data(4)) << 8)
        Dim tempTestSeq As UInt16 = MyPacket.Data(5)
        tempTestSeq = tempTestSeq Or (CUShort(MyPacket.Data(6)) << 8)
        ' AndAlso keeps Data(7) from being read when only seven bytes arrived; a missing byte
        ' counts as power mode off.
        current_powerMode = MyPacket.DataLen > 7 AndAlso MyPacket.Data(7) <> 0
        ' With twelve or more bytes, bytes 8-9 and 10-11 supply the upper 16 bits of status and
        ' errors, widening both to 32 bits; shorter replies leave those bits zero.
        If MyPacket.DataLen > 11 Then
            ' new field for extended error reporting
            tempTestStatus = tempTestStatus Or (CUInt(MyPacket.Data(8)) << 16)
            tempTestStatus = tempTestStatus Or (CUInt(MyPacket.Data(9)) << 24)
            tempTestErrors = tempTestErrors Or (CUInt(MyPacket.Data(10)) << 16)
            tempTestErrors = tempTestErrors Or (CUInt(MyPacket.Data(11)) << 24)
        End If


        ' Stored before the comparisons below, each of which reads a GasStatus flag to pick the
        ' event it raises.
        GasStatus.Value = tempTestStatus
        'compare bit-fields and generate events when status has been changed

        If MatchBits(tempTestStatus, gasmeter_teststatus, &H10, GasStatus.TestRunning) = False Then
            If tempTestStatus And &H10 Then
                RaiseEvent TestEvent(GasEventType.GET)
            ElseIf tempTestStatus And 32 Then
                If GasStatus.TestRunning Then RaiseEvent TestEvent(GasEventType.CLEAR)
            Else
                If GasStatus.TestRunning Then RaiseEvent TestEvent(GasEventType.CLEAR)
            End If
        End If
        ' Bits &H1, &H2, &H4, &H8, &H80 and &H100 all follow one pattern: GET when the matching
        ' GasStatus flag is set, CLEAR when it is not.
        If MatchBits(tempTestStatus, gasmeter_teststatus, 1, GasStatus.WarmingUp) = False Then
            If GasStatus.WarmingUp Then
                RaiseEvent WarmUpEvent(GasEventType.GET)
            Else
                RaiseEvent WarmUpEvent(GasEventType.CLEAR)
            End If
        End If
        If MatchBits(tempTestStatus, gasmeter_teststatus, 2, GasStatus.LeakTest) = False Then
            If GasStatus.LeakTest Then
                RaiseEvent LeakTestEvent(GasEventType.GET)
            Else
                RaiseEvent LeakTestEvent(GasEventType.CLEAR)
            End If
        End If
        If MatchBits(tempTestStatus, gasmeter_teststatus, &H4, GasStatus.Zeroing) = False Then
            If GasStatus.Zeroing Then
                RaiseEvent ZeroTestEvent(GasEventType.GET)
            Else
                RaiseEvent ZeroTestEvent(GasEventType.CLEAR)
            End If
        End If
        If MatchBits(tempTestStatus, gasmeter_teststatus, &H8, GasStatus.HCTest) = False Then
            If GasStatus.HCTest Then
                RaiseEvent HCTestEvent(GasEventType.GET)
            Else
                RaiseEvent HCTestEvent(GasEventType.CLEAR)
            End If
        End If
        If MatchBits(tempTestStatus, gasmeter_teststatus, &H80, GasStatus.PumpStarted) = False Then
            If GasStatus.PumpStarted Then
                RaiseEvent PumpEvent(GasEventType.GET)
            Else
                RaiseEvent PumpEvent(GasEventType.CLEAR)
            End If
        End If
        If MatchBits(tempTestStatus, gasmeter_teststatus, &H100, GasStatus.Printing) = False Then
            If GasStatus.Printing Then
                RaiseEvent PrintEvent(GasEventType.GET)
            Else
                RaiseEvent PrintEvent(GasEventType.CLEAR)
            End If
        End If
        ' PowerModeEvent carries the flag itself rather than a GET or CLEAR value.
        If MatchBits(tempTestStatus, gasmeter_teststatus, &H200, GasStatus.PowerMode) = False Then
            RaiseEvent PowerModeEvent(GasStatus.PowerMode)
        End If

        'compare tests complete and tests passed
        If MatchBits(tempTestStatus, gasmeter_teststatus, 32, GasStatus.TestComplete) = False Then
            If GasStatus.TestComplete Then
                'nothing to do at the moment (ignore TestResultEvent)
            End If
        End If
        If MatchBits(tempTestStatus, gasmeter_teststatus, 64, GasStatus.TestPassed) = False Then
            If GasStatus.TestPassed Then
                RaiseEvent TestResultEvent(GasEventType.PASSED)
            Else
                'test failed for some reason
                RaiseEvent TestResultEvent(GasEventType.FAILED)
            End If
        End If
        Me.GasErrors.Value = tempTestErrors

        ' Sequence and error events fire on any difference from the previous call, in addition to
        ' the per-bit status events.
        If gasmeter_testseq <> tempTestSeq Then
            RaiseEvent TestSeqChange(tempTestSeq)
        End If

        If gasmeter_testerrors <> tempTestErrors Then
            RaiseEvent TestErrorChange(tempTestErrors)
        End If

        'Once per 100 iterations request the instruction
        If current_powerMode = False Then
            updateInstruction += 1
            If updateInstruction > 100 Then
                updateInstruction = 0
                'update the instruction
                current_powerMode = True
            End If
        Else
            updateInstruction = 0
        End If
        If current_powerMode Then
            ' Gas Meter system has a powerMode ... under the control of Remote Communications (Gas Meter)
            If CommObj.testDev = "Gas Analyser" Then
                Me.ReqGetInstruction()
            End If
        Else
            Dim instructionText As String = GasStatus.InstructionString   'last instruction
        End If


        ' The previous-value fields are written last so that the next call compares against this
        ' reply; writing them before the MatchBits calls would hide every change.
        GasStatus.SequenceNo = tempTestSeq
        gasmeter_testseq = tempTestSeq
        gasmeter_testerrors = tempTestErrors
        gasmeter_teststatus = tempTestStatus

        ProcessMessages = moduleCode
    End Function
    ''' <summary>
    ''' Sends the prompt command with the current instruction id and returns the SendCommand code
    ''' whatever happens to the reply. A reply is used only when IsValidResponse passes, it has data
    ''' and its first byte is 1. Byte 1 becomes the id for the next request and the remaining bytes
    ''' are the instruction text.
    ''' </summary>
    Public Function ReqGetInstruction() As GasCode
        Dim moduleCode As GasCode
        Dim commstr As String
        Dim MyPacket As CComStream.GASPACKET = Nothing

        Dim TempByte(1) As Byte
        TempByte(0) = 1
        TempByte(1) = GasStatus.instructionId
        moduleCode = SendCommand(GasCommand.REMOTE_CMD_PROMPT, TempByte, 2, MyPacket)

        If moduleCode = GasCode.COMMS_OK Or moduleCode = GasCode.COMM_INPROGRESS Then
            'only process result if entire message received
            If IsValidResponse(MyPacket) And MyPacket.DataLen > 0 Then
                If MyPacket.Data(0) = 1 Then
                    'command OK
                    GasStatus.instructionId = MyPacket.Data(1) 'useless
                    ' Text from byte 2 to the end is split on carriage returns: the first part is
                    ' the instruction and the second, if present, the countdown. For example,
                    ' "Insert probe" & vbCr & "30" gives instruction "Insert probe" and countdown
                    ' "30"; parts after the second are ignored.
                    commstr = bytesToString(MyPacket.Data, 2, MyPacket.DataLen - 2) 'next 2+n bytes contain string
                    If commstr.Length > 0 Then
                        Dim words() As String
                        words = Split(commstr, vbCr)
                        ' Split on a non-empty string always yields at least one part, so this
                        ' branch runs for any text. InstructionChanged is raised on every such
                        ' reply, even when the text has not changed.
                        If words.Length > 0 Then
                            GasStatus.InstructionString = words(0).Trim
                            If words.Length > 1 Then
                                GasStatus.Countdown = words(1).Trim
                            Else
                                GasStatus.Countdown = ""
                            End If
                            RaiseEvent InstructionChanged(GasStatus.InstructionString)
                        End If
                    Else
                        'reset instruction text to empty string
                        If GasStatus.InstructionString.Length > 0 Then
                            ' Empty text raises InstructionChanged only when it clears a
                            ' previously non-empty instruction, so repeated empty replies stay
                            ' silent.
                            GasStatus.InstructionString = ""
                            GasStatus.Countdown = ""
                            RaiseEvent InstructionChanged(GasStatus.InstructionString)
                        End If
                    End If

                End If
            End If
        End If
        ReqGetInstruction = moduleCode
    End Function
    ''' <summary>
    ''' Returns False when no CommObj exists; otherwise the answer comes from
    ''' CommObj.IsClientConnected.
    ''' </summary>
    Public Function IsConnected() As Boolean
        If CommObj Is Nothing Then
            IsConnected = False
            Exit Function
        End If
        IsConnected = CommObj.IsClientConnected()
    End Function
    ''' <summary>
    ''' Decodes a test record into gTest. The input is copied one place up into a 108-byte buffer,
    ''' so every buffer offset below is one more than the input offset: TestData(1) is input byte 0.
    ''' A datalen above 107 throws during the copy, and shorter input leaves the remaining bytes
    ''' zero.
    ''' </summary>
    Public Shared Sub ConvertBasicTestBytes(ByRef gTest As GasTestType, ByRef TestDataBytes() As Byte, ByVal datalen As Integer)
        'converts incoming basic test data array (from serial block) into class variables
        'basic data is little endian format
        Dim TestData(107) As Byte
        Dim minstrip As Integer
        Dim hourstrip As Integer
        Dim daystrip As Integer
        Dim monthstrip As Integer
        Dim yearstrip As Integer
        Dim seconds As Integer
        Dim i As Short
        'copy TestDataBytes into TestData
        For i = 0 To datalen - 1
            TestData(i + 1) = TestDataBytes(i)
        Next

        With gTest
            .Procedure = TestData(1)
            ' UShortToSingle takes a buffer offset and a second argument of either 0 or 1000; the
            ' fields read with 1000 are the CO and lambda values.
            .Meas.InitData.Oil = UShortToSingle(TestData, 4, 0)

            .Limits.Idle.Oil.MinLimit = UShortToSingle(TestData, 6, 0)
            .Meas.FinalData.Oil = UShortToSingle(TestData, 8, 0)
            .Limits.FastIdle.Rpm.MinLimit = UShortToSingle(TestData, 10, 0)
            .Limits.FastIdle.Rpm.MaxLimit = UShortToSingle(TestData, 12, 0)
            .Limits.FastIdle.Lambda.MinLimit = UShortToSingle(TestData, 14, 1000)
            .Limits.FastIdle.Lambda.MaxLimit = UShortToSingle(TestData, 16, 1000)
            .Meas.FastIdle1Data.Rpm = UShortToSingle(TestData, 18, 0)
            .Meas.FastIdle1Data.Co = UShortToSingle(TestData, 20, 1000)
            .Meas.FastIdle1Data.Hc = UShortToSingle(TestData, 22, 0)
            .Meas.FastIdle1Data.Lambda = UShortToSingle(TestData, 24, 1000)
            .Meas.FastIdle2Data.Rpm = UShortToSingle(TestData, 26, 0)
            .Meas.FastIdle2Data.Co = UShortToSingle(TestData, 28, 1000)
            .Meas.FastIdle2Data.Hc = UShortToSingle(TestData, 30, 0)
            .Meas.FastIdle2Data.Lambda = UShortToSingle(TestData, 32, 1000)

            .Limits.Idle.Rpm.MinLimit = UShortToSingle(TestData, 34, 0)
            .Limits.Idle.Rpm.MaxLimit = UShortToSingle(TestData, 36, 0)
            .Limits.Idle.Co.MinLimit = UShortToSingle(TestData, 38, 1000)
            .Meas.IdleData.Rpm = UShortToSingle(TestData, 40, 0)
            .Meas.IdleData.Co = UShortToSingle(TestData, 42, 1000)
            .Meas.IdleData.Hc = UShortToSingle(TestData, 44, 0)
            ' Seconds, minutes, hours, day and month sit in single bytes at 46-50, followed by a
            ' 16-bit year at 51-52. An impossible combination, including the all-zero one left by
            ' a short record, falls back to the current local time.
            seconds = TestData(46)
            minstrip = TestData(47)
            hourstrip = TestData(48)
            daystrip = TestData(49)
            monthstrip = TestData(50)
            yearstrip = CInt(UShortToSingle(TestData, 51, 0))
            Try
                .TestDateTime = New DateTime(yearstrip, monthstrip, daystrip, hourstrip, minstrip, seconds)
            Catch ex As Exception
                .TestDateTime = Now
            End Try
            .Duration = TestData(53)
            ' The odometer is a 32-bit value at 54-57 and the engine size a word at 58-59. The
            ' make, model and registration text fields follow at 60, 78 and 96 with lengths 18, 18
            ' and 10, ending at 105.
            .Vehicle.odometerKm = bytesToUInt32(TestData, 54)
            .Vehicle.engineSizeCc = UShortToSingle(TestData, 58, 0)
            .Vehicle.make = bytesToString(TestData, 60, 18)
            .Vehicle.model = bytesToString(TestData, 60 + 18, 18)
            .Vehicle.rego = bytesToString(TestData, 60 + 36, 10)
            ' Every result starts UNDEFINED with fresh items, and only set bits mark a part
            ' FAILED; nothing here sets PASSED. Bit &H1 is overall, &H2 fast idle, &H8 second fast
            ' idle and &H10 idle, while &H4 changes nothing. For example, &H11 marks overall and
            ' idle as failed.
            Dim testResults As Byte = TestData(106)
            With .Results
                .Overall = GTResult.UNDEFINED
                .SmokeLevel = GTResult.UNDEFINED
                .IdleSpeed = GTResult.UNDEFINED
                .Idle = New GTResultItem()
                .FastIdle = New GTResultItem()
                .FastIdle2 = New GTResultItem()
                If testResults And &H1 Then
                    .Overall = GTResult.FAILED
                End If
                If testResults And &H2 Then
                    .FastIdle.Overall = GTResult.FAILED
                End If
                If testResults And &H4 Then
                End If
                If testResults And &H8 Then
                    .FastIdle2.Overall = GTResult.FAILED
                End If
                If testResults And &H10 Then
                    .Idle.Overall = GTResult.FAILED
                End If
            End With
            ' Bit &H80 marks an abort. Otherwise the status is COMPLETE whatever the result bits
            ' say.
            If (TestData(107) And &H80) Then
                .TestStatus = GTTestStatus.ABORT
            Else
                .TestStatus = GTTestStatus.COMPLETE
            End If
        End With
    End Sub
End Class
