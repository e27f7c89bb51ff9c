' Polls a gas analyser or smoke meter over CommObj on a background thread and sends it one-off
' request packets. RunHandleProcess starts GasMeterHandleThread. That thread loops every 100 ms:
' it tracks the connection, logs in with ReqLogin when needed, then alternates between
' ProcessMessages and a measurement poll (GasBenchUpdate for the analyser, ReqSmokeMeterStatus for
' a smoke meter). Each Req method builds a byte payload, calls SendCommand, sends again while the
' result is MessagesWaiting, and reads status bytes only after IsValidResponse accepts the reply.
' BusyFlag and HaltBackgroundProcess are shared with the polling loop: while either is set the
' loop sends nothing.
Imports System.Threading
Imports System.IO
Imports System.Text

Partial Public Class CGasMeter

    ''' <summary>
    ''' Starts the polling thread on the calling thread. If the thread cannot be created, the user
    ''' sees a critical message box and the meter is closed. On the OBD2 channel the caller is also
    ''' held for one second after the thread starts.
    ''' </summary>
    Private Sub RunHandleProcess()
        Try
            'Gas meter data handling thread
            thProcessing = New Thread(AddressOf GasMeterHandleThread)
            thProcessing.Start()
        Catch ex As Exception
            MsgBox("Could not start data communication thread." & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Me.Close()
        End Try

        ' The sleep runs on the calling thread, not on the new polling thread, so only the
        ' caller's return is delayed.
        If (CommObj.GetCurrentChannel = AutoGasLib.Channels.Obd2) Then
            Thread.Sleep(1000)
        End If
    End Sub

    ''' <summary>
    ''' Polling loop; one pass runs roughly every 100 ms plus the time its request takes. It leaves
    ''' in two ways: KillSignal exits the Sub at once without calling Close, while a CommObj of
    ''' Nothing leaves the loop and reaches Close. Under On Error Resume Next a failing statement is
    ''' skipped and the pass carries on, so errors never end the loop.
    ''' </summary>
    Private Sub GasMeterHandleThread()
        'Request current status and current gas levels...
        'Continuously repeat.
        On Error Resume Next
        ' Holds the connection state seen on the previous pass. ConnectionLost is therefore raised
        ' once per change from connected to disconnected, not on every 100 ms pass while the link
        ' stays down.
        Dim connected As Boolean = False
        Dim rcode As AutoGasLib.GasCode
        ' Alternates 0, 1, 0, 1 across logged-in passes, so message handling and the measurement
        ' poll take turns. Each one runs at most every second pass.
        Dim subPhase As Integer = 0

        Do
            ' KillSignal is tested before CommObj, so a killed thread returns without reaching the
            ' Close call after the loop.
            If (Me.KillSignal) Then
                Exit Sub
            End If

            If (CommObj Is Nothing) Then
                Exit Do
            End If

            ' Both pause flags jump straight to the sleep, ahead of the connection check. While
            ' paused, ConnectionLost is not raised and LoginState is not changed by this loop.
            If (Me.stopProcessing = True) Then GoTo delayRoute
            If (Me.HaltBackgroundProcess = True) Then GoTo delayRoute

            'First check if we are connected...
            If (Me.CommObj.IsClientConnected = False) Then
                'Raise an event if needs be...
                If (connected = True) Then
                    RaiseEvent ConnectionLost()
                End If
                'Set login state accordingly
                Me.LoginState = AutoGasLib.GALoginState.connectionLost
                connected = False
                GoTo delayRoute
            Else
                connected = True
            End If

            ' A request method running on another thread may hold BusyFlag. Skipping here keeps
            ' the poll from sending its own packets while that request is in progress.
            If (Me.BusyFlag = True) Then GoTo delayRoute

            ' Login is attempted only from notLoggedIn or connectionLost. After a rejected login
            ' LoginState is loggedFailed, which matches neither branch. The loop then just sleeps
            ' until a connection drop sets connectionLost again, or something else changes
            ' LoginState.
            If (LoginState = AutoGasLib.GALoginState.notLoggedIn) Or _
                (LoginState = AutoGasLib.GALoginState.connectionLost) Then
                rcode = ReqLogin()

            ElseIf (LoginState = AutoGasLib.GALoginState.loggedIn) And _
                (HaltBackgroundProcess = False) Then

                ' HaltBackgroundProcess is tested again in the branch above because another thread
                ' may set it after the check at the top of the pass. For example,
                ' ReqSmokeMeterPeakTracking sets it for 200 ms.
                Select Case subPhase
                    Case 0
                        ' MessagesWaiting counts as success as well as Success. Any other code is
                        ' only logged, and the phase still advances.
                        rcode = ProcessMessages()
                        If (rcode = AutoGasLib.GasCode.Success) Or _
                                (rcode = AutoGasLib.GasCode.MessagesWaiting) Then
                        Else
                            Call DebugOut("ProcessMessages() failed", "")
                        End If
                    Case 1
                        ' An exact text match selects the gas bench update. Every other testDev
                        ' value takes the smoke meter path.
                        If (Me.CommObj.testDev = "Gas Analyser") Then
                            rcode = GasBenchUpdate()
                            If (rcode = AutoGasLib.GasCode.Success) Or _
                                    (rcode = AutoGasLib.GasCode.MessagesWaiting) Then
                            Else
                                Call DebugOut("GasBenchUpdate() failed", "")
                            End If
                        Else
                            ' If smoke meter - do calibration check
                            If Not (CalibCertSmoke.isLoaded) Then
                                ' Repeated on every smoke-meter pass until CalibCertSmoke.isLoaded
                                ' becomes true. Its return value is not checked.
                                Call ReqInfoSmokeCalibration()
                            End If

                            'Smoke meter
                            rcode = ReqSmokeMeterStatus()
                            If (rcode = AutoGasLib.GasCode.Success) Or _
                                    (rcode = AutoGasLib.GasCode.MessagesWaiting) Then
                            Else
                                Call DebugOut("Smoke meter Update failed", "")
                            End If
                            ' The copy runs even when the status poll failed, so GasData then
                            ' holds whatever SmokeData last received.
                            Me.GasData.SetOpacity(Me.SmokeData.opacity.val)
                            Me.GasData.SmokeOpacity2.val = Me.SmokeData.opacity2.val
                        End If
                End Select
                ' Advances after both phases, whatever their result, so one failing phase cannot
                ' stall the other.
                subPhase = subPhase + 1
                If (subPhase >= 2) Then subPhase = 0
            End If

delayRoute:
            ' Every path through the pass ends here: pauses, disconnection, busy and normal work
            ' all wait 100 ms.
            Thread.Sleep(100)
        Loop

        Me.Close()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Builds the login payload as 1, the username bytes, 0, the password bytes, 0. For username
    ''' "ab" and password "cd" this gives 01 61 62 00 63 64 00 with outpos = 7. The result is
    ''' Success for a reply with Data(0)=1 and Data(1)=rcAckAccessGranted. It is Failed for
    ''' Data(0)=1 with any other code, and Busy when no usable reply arrived.
    ''' </summary>
    Public Function ReqLogin() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        ' 256 bytes leaves room for a username and password totalling up to 253 bytes, plus the
        ' leading 1 and two terminators.
        Dim Outbuff() As Byte = New Byte(255) {}
        Dim outpos As Integer
        Dim strtemp() As Byte
        Dim loop1 As Integer
        Dim rcode As AutoGasLib.GasCode
        On Error Resume Next
        Me.BusyFlag = True
        ' Reset before sending. If no valid reply comes back, the state stays notLoggedIn and the
        ' polling loop tries again on a later pass.
        Me.LoginState = AutoGasLib.GALoginState.notLoggedIn

        ' Empty strings turn an absent username or password into just the 0 terminator.
        If (Me.LoginUsername Is Nothing) Then Me.LoginUsername = ""
        If (Me.LoginPassword Is Nothing) Then Me.LoginPassword = ""

        outpos = 0
        Outbuff(outpos) = 1 'Release
        outpos = outpos + 1
        ' Code page 1252 gives one byte per character, so outpos advances by the string's length.
        strtemp = Encoding.GetEncoding(1252).GetBytes(Me.LoginUsername)
        For loop1 = 0 To strtemp.Length - 1
            Outbuff(outpos) = strtemp(loop1)
            outpos = outpos + 1
        Next
        Outbuff(outpos) = 0
        outpos = outpos + 1
        strtemp = Encoding.GetEncoding(1252).GetBytes(Me.LoginPassword)
        For loop1 = 0 To strtemp.Length - 1
            Outbuff(outpos) = strtemp(loop1)
            outpos = outpos + 1
        Next
        Outbuff(outpos) = 0
        outpos = outpos + 1

resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_LOGIN, Outbuff, outpos, resp)
        ' Sent again with no limit for as long as SendCommand reports MessagesWaiting.
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            If (IsValidResponse(resp) = True) Then
                ' At least two data bytes are needed because both Data(0) and Data(1) are read.
                If (resp.DataLen > 1) Then
                    If (resp.Data(0) = 1) Then
                        If (resp.Data(1) = AutoGasLib.GAReturnCode.rcAckAccessGranted) Then
                            Me.LoginState = AutoGasLib.GALoginState.loggedIn
                        Else
                            Me.LoginState = AutoGasLib.GALoginState.loggedFailed
                        End If
                    End If
                End If
            End If
        End If
        ' Derives the return code from LoginState rather than from SendCommand's result, so a
        ' transport error ends up as Busy.
        If (Me.LoginState = AutoGasLib.GALoginState.loggedIn) Then
            rcode = AutoGasLib.GasCode.Success
        ElseIf (Me.LoginState = AutoGasLib.GALoginState.loggedFailed) Then
            rcode = AutoGasLib.GasCode.Failed
        Else
            rcode = AutoGasLib.GasCode.Busy
        End If

        Me.BusyFlag = False
        Return rcode
    End Function

    ''' <summary>
    ''' Sends the command with a payload length of 0 and returns SendCommand's code as it is. The
    ''' reply contents are not read.
    ''' </summary>
    Public Function ReqTestData() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim Outbuff() As Byte = New Byte(0) {}
        Dim rcode As AutoGasLib.GasCode
        On Error Resume Next
        Me.BusyFlag = True

resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_TESTDATA, Outbuff, 0, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 0) Then
                    'Nothing required here.
                End If
            End If
        End If

        Me.BusyFlag = False
        Return rcode
    End Function

    ''' <summary>
    ''' Sends a single byte of 1. Success requires both a good transfer and a reply whose first data
    ''' byte is 1.
    ''' </summary>
    Public Function ReqMemoryFormat() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim Outbuff() As Byte = New Byte(0) {}
        Dim rcode As AutoGasLib.GasCode
        On Error Resume Next
        Me.BusyFlag = True

resend:
        Outbuff(0) = &H1
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_MEMORY_FORMAT, Outbuff, 1, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            ' Preset to Failed, so an invalid, empty or negative reply turns a transport Success
            ' into Failed.
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 0) Then
                    If (resp.Data(0) = 1) Then
                        rcode = AutoGasLib.GasCode.Success
                    End If
                End If
            End If
        End If

        Me.BusyFlag = False
        Return rcode
    End Function

    ''' <summary>
    ''' Each gas value is formatted to fixed-width text: CO and CO2 as "00.00" and HC as "00000".
    ''' For example, CO 1.5 becomes "01.50" and HC 1500 becomes "01500". Text that is not exactly
    ''' five bytes, such as CO 123.4 giving "123.40" or CO -1.5 giving "-01.50", is rejected before
    ''' anything is sent, and BusyFlag is cleared first.
    ''' </summary>
    Public Function ReqRunCalibration(ByVal CO As Single, ByVal CO2 As Single, ByVal HC As Single) As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim rcode As AutoGasLib.GasCode
        On Error Resume Next
        Me.BusyFlag = True

        ' Declared with upper bound 20, so it holds 21 bytes. The fields fill 19 (1, then three
        ' groups of five bytes each followed by 0). Because the whole buffer length is sent, two
        ' trailing zero bytes go out too.
        Dim inbuffer(20) As Byte
        Dim instrCO As String
        Dim instrCO2 As String
        Dim instrHC As String
        Dim instrB() As Byte
        Dim mpos As Integer
        Dim mposb As Integer
        Dim mlen As Integer

        instrCO = Format(CO, "00.00")
        instrCO2 = Format(CO2, "00.00")
        instrHC = Format(HC, "00000")

        mpos = 0
        inbuffer(mpos) = 1
        mpos = mpos + 1
        instrB = Encoding.ASCII.GetBytes(instrCO)
        mlen = instrB.Length
        If (mlen <> 5) Then
            Me.BusyFlag = False
            Throw New System.Exception("Invalid CO value!")
            Return 0
        End If
        If (mlen > 5) Then mlen = 5
        For mposb = 0 To mlen - 1
            inbuffer(mpos) = instrB(mposb)
            mpos = mpos + 1
        Next mposb
        inbuffer(mpos) = 0
        mpos = mpos + 1

        instrB = Encoding.ASCII.GetBytes(instrCO2)
        mlen = instrB.Length
        If (mlen <> 5) Then
            Me.BusyFlag = False
            Throw New System.Exception("Invalid CO2 value!")
            Return 0
        End If
        If (mlen > 5) Then mlen = 5
        For mposb = 0 To mlen - 1
            inbuffer(mpos) = instrB(mposb)
            mpos = mpos + 1
        Next mposb
        inbuffer(mpos) = 0
        mpos = mpos + 1

        instrB = Encoding.ASCII.GetBytes(instrHC)
        mlen = instrB.Length
        If (mlen <> 5) Then
            Me.BusyFlag = False
            Throw New System.Exception("Invalid HC value!")
            Return 0
        End If
        If (mlen > 5) Then mlen = 5
        For mposb = 0 To mlen - 1
            inbuffer(mpos) = instrB(mposb)
            mpos = mpos + 1
        Next mposb
        inbuffer(mpos) = 0
        mpos = mpos + 1

resend:
        ' Sends inbuffer.Length, 21 bytes, rather than mpos, which is 19 here.
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_CALIBRATION_RUN, inbuffer, inbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 0) Then
                    If (resp.Data(0) = 1) Then
                        rcode = AutoGasLib.GasCode.Success
                    End If
                End If
            End If
        End If

        Me.BusyFlag = False
        Return rcode
    End Function

    ''' <summary>
    ''' Fetches the detailed test record page by page. Each request carries the page index. Each
    ''' reply holds Data(0)=1, Data(1)=the echoed index, Data(2)=the page count, Data(3..4)=a
    ''' little-endian offset, Data(5)=the payload length, and then the payload. Payloads are
    ''' appended to outstream in order. When the page count is reached, the bytes are converted into
    ''' gTest and Success is returned.
    ''' </summary>
    Public Function ReqTestDataDetailed(ByRef gTest As AutoGasLib.GasTestType) As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim Outbuff() As Byte = New Byte(0) {}
        Dim rcode As AutoGasLib.GasCode
        Dim outstream As MemoryStream
        Dim ms() As Byte
        Dim msCount As Integer
        Dim modeDatArray As Integer
        Dim modeDatArrayExpected As Integer
        Dim requestCount As Integer = 0
        ' Counts failed attempts for the current page. It is reset after each good page, so five
        ' failures in a row on one page end the transfer.
        Dim resendCount As Integer

        On Error Resume Next
        modeDatArray = 0
        resendCount = 0
        modeDatArrayExpected = 0

        Me.BusyFlag = True

        outstream = New MemoryStream

Resend:
        ' Convert.ToByte raises an error above 255, so page indexes must stay within one byte.
        Outbuff(0) = Convert.ToByte(requestCount)
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_TESTDATA_DETAILED, Outbuff, 1, resp)
        ' MessagesWaiting re-sends the same page index without counting as a failure.
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo Resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 0) Then
                    If (Not resp.Data Is Nothing) Then
                        If (resp.Data(0) = 1) Then
                            'Excellent!
                            Dim mDatStart As Integer
                            Dim mDatLen As Integer
                            'Increment and continue.
                            If (requestCount <> resp.Data(1)) Then
                                'Not what we expected... resend request...
                                GoTo IncrementResendCount
                            End If
                            ' The page count comes from each reply and is compared after every
                            ' page. With 3 pages, requests 0, 1 and 2 are sent, and after page 2
                            ' requestCount is 3, which ends the transfer.
                            modeDatArrayExpected = resp.Data(2)
                            ' Little-endian decode: Data(3)=&H10 and Data(4)=&H02 give 16 + 2*256
                            ' = 528.
                            mDatStart = (Convert.ToInt32(resp.Data(3)) + (Convert.ToInt32(resp.Data(4)) * &H100))
                            mDatLen = Convert.ToInt32(resp.Data(5))

                            ' The packet length must match the header exactly. A payload length of
                            ' 40 needs DataLen 46, which is 6 header bytes plus 40.
                            If (resp.DataLen <> mDatLen + 6) Then
                                GoTo IncrementResendCount
                            End If

                            For msCount = 6 To resp.DataLen - 1
                                outstream.WriteByte(resp.Data(msCount))
                            Next msCount

                            requestCount = requestCount + 1

                            If (requestCount >= modeDatArrayExpected) Then
                                GoTo ReceiveComplete
                            End If

                            resendCount = 0
                            GoTo Resend
                        End If
                    End If
                End If
            End If
        End If

' Also reached when SendCommand fails or the reply is invalid, short or not marked 1, so every
' such case gets up to five attempts.
IncrementResendCount:
        resendCount = resendCount + 1
        If (resendCount < 5) Then GoTo Resend
        'ReqTestDataDetailed Failure
        If (rcode = AutoGasLib.GasCode.Success) Then rcode = AutoGasLib.GasCode.Failed
        Me.BusyFlag = False
        Return rcode

ReceiveComplete:
        'Data should be ready for conversion...
        Dim cLen As Integer
        Dim cBytes() As Byte

        ' GetBuffer returns the stream's whole internal array, which can be longer than the data
        ' written. Position supplies the real byte count for the conversion.
        cLen = Convert.ToInt32(outstream.Position)
        cBytes = outstream.GetBuffer()
        Call ConvertDetailedTestBytes(gTest, cBytes, cLen)

        Me.BusyFlag = False
        Return AutoGasLib.GasCode.Success
    End Function

    ''' <summary>
    ''' Builds the test-start payload: a leading 1, then six single-byte test and vehicle fields at
    ''' offsets 1 to 6. Nine strings follow, added by CopyStrBytes from offset 7, with each call
    ''' returning the offset for the next. The method leaves BusyFlag unchanged.
    ''' </summary>
    Public Function ReqTestStart(ByRef gasobj As AutoGasLib.GasTestType) As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim databuff(255) As Byte
        Dim rcode As AutoGasLib.GasCode
        Dim mlen As Short
        Dim ploop As Short
        Dim largeNum As Integer
        Dim smallNum As Integer
        Dim resendCount As Short

        resendCount = 0

        On Error Resume Next
        databuff(0) = 1 'Release
        databuff(1) = gasobj.Method
        databuff(2) = gasobj.Procedure
        databuff(3) = gasobj.YearDiv
        databuff(4) = gasobj.Vehicle.fuel
        databuff(5) = gasobj.Vehicle.cylinders
        databuff(6) = gasobj.Vehicle.strokes

        mlen = 7
        mlen = CopyStrBytes(databuff, mlen, gasobj.Examiner.Name)
        mlen = CopyStrBytes(databuff, mlen, gasobj.Vehicle.customer.Name)
        mlen = CopyStrBytes(databuff, mlen, _
            gasobj.Vehicle.rego)
        mlen = CopyStrBytes(databuff, mlen, _
            gasobj.Vehicle.vin)
        mlen = CopyStrBytes(databuff, mlen, _
            gasobj.Vehicle.make)
        mlen = CopyStrBytes(databuff, mlen, _
            gasobj.Vehicle.model)
        mlen = CopyStrBytes(databuff, mlen, _
            gasobj.Vehicle.year.ToString())
        mlen = CopyStrBytes(databuff, mlen, _
            gasobj.Vehicle.odometerKm.ToString())
        ' CShort rounds the engine size to a whole number before it is turned into text, so 1598.6
        ' is sent as "1599".
        mlen = CopyStrBytes(databuff, mlen, _
            CShort((gasobj.Vehicle.engineSizeCc)).ToString())

        ploop = 0
resend:
        ' resendCount grows on every send, including retries made for ploop. MessagesWaiting is
        ' therefore re-sent only while the total number of sends is below 10.
        resendCount = resendCount + 1
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_TEST_START, databuff, mlen + 1, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting And resendCount < 10) Then GoTo resend

        'Try a few times...
        If (rcode = AutoGasLib.GasCode.Success) Then
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 0) Then
                    'Nothing is required here.
                End If
            End If
        Else
            ' Any other non-success code gets up to three extra sends. With Failed every time,
            ' sends happen as ploop goes 0 to 1, 1 to 2 and 2 to 3, plus a final send at 3, which
            ' is four in total.
            If (ploop >= 3) Then
            Else
                ploop = ploop + 1
                GoTo resend
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Sends the stop command with no payload bytes. MessagesWaiting is re-sent until ten sends
    ''' have been made, and SendCommand's last code is returned.
    ''' </summary>
    Public Function ReqTestStop() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim Outbuff() As Byte = New Byte(0) {}
        Dim rcode As AutoGasLib.GasCode
        Dim resendCount As Short

        resendCount = 0
        On Error Resume Next
resend:
        resendCount = resendCount + 1
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_TEST_STOP, Outbuff, 0, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting And resendCount < 10) Then GoTo resend

        If (rcode = AutoGasLib.GasCode.Success) Then
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 0) Then
                    'Nothing is required here.
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Zeroing, leak test and HC test read their return code from Data(1). Success covers both full
    ''' and partial acceptance. A transport Success with any other reply becomes Failed.
    ''' </summary>
    Public Function ReqPerformZeroing() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(0) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuffer(0) = 1
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_ZEROTEST_RUN, outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    Select Case CType(resp.Data(1), AutoGasLib.GAReturnCode)
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                            AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Weekly check, zero smoke and RPM calibration take their return code from Data(0), while
    ''' still requiring at least two data bytes.
    ''' </summary>
    Public Function ReqPerformWeeklyCheck() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(0) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuffer(0) = 1
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_WEEKLY_CHECK_RUN, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    Select Case CType(resp.Data(0), AutoGasLib.GAReturnCode)
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                            AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    Public Function ReqPerformZeroSmoke() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(0) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuffer(0) = 1
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_ZEROSMOKE_RUN, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    Select Case CType(resp.Data(0), AutoGasLib.GAReturnCode)
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                            AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    Public Function ReqPerformRpmCalibration() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(0) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuffer(0) = 1
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_RPM_CALIBRATE, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    Select Case CType(resp.Data(0), AutoGasLib.GAReturnCode)
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                            AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Only rcAckCommandAccepted in Data(0) counts here. The whole reply is then handed to
    ''' SmokeData.Update, and the polling thread copies the opacity values from there into GasData.
    ''' </summary>
    Public Function ReqSmokeMeterStatus() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuff(0) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuff(0) = 1
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_SMOKEMETER_STATUS, _
            outbuff, outbuff.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    Select Case CType(resp.Data(0), AutoGasLib.GAReturnCode)
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted
                            ' SmokeData is updated only on an accepted reply. After a failure it
                            ' keeps its previous values.
                            Me.SmokeData.Update(resp.Data, resp.DataLen)
                            rcode = AutoGasLib.GasCode.Success
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' The second payload byte is 1 to enable peak tracking and 0 to disable it.
    ''' </summary>
    Public Function ReqSmokeMeterPeakTracking(ByVal enable As Boolean) As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuff(1) As Byte
        Dim rcode As AutoGasLib.GasCode
        Dim respCode As AutoGasLib.GAReturnCode

        On Error Resume Next
        outbuff(0) = 1
        If (enable = True) Then
            outbuff(1) = 1
        Else
            outbuff(1) = 0
        End If

        'Stop the background process
        Dim prevStopBackgroundProcess As Boolean = HaltBackgroundProcess
        ' Pauses the polling loop for 200 ms, then restores the flag's earlier value before the
        ' command is sent. This means polling passes during that window skip their work.
        HaltBackgroundProcess = True
        Thread.Sleep(200)
        HaltBackgroundProcess = prevStopBackgroundProcess

resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_SMOKEMETER_TRACK_PEAK, _
            outbuff, outbuff.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    respCode = CType(resp.Data(0), AutoGasLib.GAReturnCode)
                    Select Case respCode
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                        Case Else
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Sends one command byte to the smoke meter through the gas analyser. The reply carries the
    ''' analyser's acknowledge in byte 0 and the smoke meter's return code in byte 1; rtn is left
    ''' as it was unless the command is acknowledged.
    ''' </summary>
    Public Function ReqSmokeMeterCommand(ByVal cmd As AutoGasLib.SmokemeterCmd, ByRef rtn As AutoGasLib.SmokemeterRtn) As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuff(1) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuff(0) = 1
        ' The command value is stored into a single byte, so it must fit in 0 to 255.
        outbuff(1) = cmd
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_SMOKEMETER_REQ_CMD, _
            outbuff, outbuff.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    If (CType(resp.Data(0), AutoGasLib.GAReturnCode) = AutoGasLib.GAReturnCode.rcAckCommandAccepted) Then
                        rtn = CType(resp.Data(1), AutoGasLib.SmokemeterRtn)
                        rcode = AutoGasLib.GasCode.Success
                    End If
                End If
            End If
        End If

        Return rcode
    End Function

    Public Function ReqPerformLeakTest() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(0) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuffer(0) = 1
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_LEAKTEST_RUN, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    ' Like zeroing, this reads the return code from Data(1) and accepts full or
                    ' partial acceptance.
                    Select Case CType(resp.Data(1), AutoGasLib.GAReturnCode)
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                            AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                        Case Else
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    Public Function ReqPerformHCTest() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(0) As Byte
        Dim rcode As AutoGasLib.GasCode

        On Error Resume Next
        outbuffer(0) = 1
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_HCTEST_RUN, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    ' Same reply rule as the leak test: Data(1) must be a full or partial
                    ' acceptance.
                    Select Case CType(resp.Data(1), AutoGasLib.GAReturnCode)
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                            AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                    End Select
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Sends 1 plus a marker byte. Success requires the reply to echo that marker in Data(1) and
    ''' carry a full or partial acceptance in Data(2). That needs at least three data bytes, so the
    ''' check is DataLen &gt; 2.
    ''' </summary>
    Public Function ReqIcalInstallCheckNewO2() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(1) As Byte
        Dim rcode As AutoGasLib.GasCode
        Dim checkStartedByte As Byte = &H71

        On Error Resume Next
        outbuffer(0) = 1
        outbuffer(1) = checkStartedByte
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_ICAL_INSTALL_NEW_O2_SENSOR, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 2) Then
                    'Take notice only of the first type.

                    'Force byte
                    If (resp.Data(1) = checkStartedByte) Then
                        Select Case CType(resp.Data(2), AutoGasLib.GAReturnCode)

                            Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                                 AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                                rcode = AutoGasLib.GasCode.Success
                            Case Else

                        End Select
                    End If
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Same exchange as the O2 sensor request, using its own marker byte.
    ''' </summary>
    Public Function ReqIcalInstallCheckNewNOx() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(1) As Byte
        Dim rcode As AutoGasLib.GasCode
        Dim checkStartedByte As Byte = &H63

        On Error Resume Next
        outbuffer(0) = 1
        outbuffer(1) = checkStartedByte
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_ICAL_INSTALL_NEW_NOX_SENSOR, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 2) Then
                    'Take notice only of the first type.

                    'Force byte
                    If (resp.Data(1) = checkStartedByte) Then
                        Select Case CType(resp.Data(2), AutoGasLib.GAReturnCode)

                            Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                                 AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                                rcode = AutoGasLib.GasCode.Success
                            Case Else

                        End Select
                    End If
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Same echo-and-accept rule as the sensor install requests, using its own marker byte.
    ''' </summary>
    Public Function ReqIcalRestoreEepromToDefault() As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuffer(1) As Byte
        Dim rcode As AutoGasLib.GasCode
        Dim checkStartedByte As Byte = &H89

        On Error Resume Next
        outbuffer(0) = 1
        outbuffer(1) = checkStartedByte
resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_ICAL_RESTORE_EEPROM_DEFAULT, _
            outbuffer, outbuffer.Length, resp)
        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then
            rcode = AutoGasLib.GasCode.Failed
            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 2) Then
                    'Take notice only of the first type.

                    'Force byte.
                    If (resp.Data(1) = checkStartedByte) Then
                        Select Case CType(resp.Data(2), AutoGasLib.GAReturnCode)

                            Case AutoGasLib.GAReturnCode.rcAckCommandAccepted, _
                                 AutoGasLib.GAReturnCode.rcPartialCommandAccepted
                                rcode = AutoGasLib.GasCode.Success
                            Case Else

                        End Select
                    End If
                End If
            End If
        End If

        Return rcode
    End Function

    ''' <summary>
    ''' Sends one print line as 1, PrintSequenceNo, 4, the line's bytes, 0. For "AB" with sequence
    ''' 7, the payload is 01 07 04 41 42 00 and outBuffLen is 6. Only rcAckCommandAccepted in
    ''' Data(0) counts as Success.
    ''' </summary>
    Public Function ReqPrintLine(ByVal line As String) As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuff(255) As Byte
        Dim rcode As AutoGasLib.GasCode
        Dim retVal As AutoGasLib.GAReturnCode

        On Error Resume Next

        Dim lineSize As Integer
        Dim ascBytes() As Byte
        Dim lenCpy As Integer
        Dim outBuffLen As Integer
        Dim tempCount As Integer

        'Convert to Ascii and copy to data buffer
        If (line = Nothing Or line.Length = 0) Then
            ' An empty line sends no text bytes, only the 0 terminator.
            ReDim ascBytes(0)
            ascBytes(0) = &H0
            lineSize = 0
        Else
            ascBytes = Encoding.GetEncoding(1252).GetBytes(line)
            lineSize = 0
            ' The text stops at the first NUL character. "AB" + Chr(0) + "C" gives lineSize 2, so
            ' "C" is not sent.
            For tempCount = 0 To ascBytes.Length - 1
                If (ascBytes(tempCount) = &H0) Then
                    lineSize = tempCount
                    Exit For
                Else
                    lineSize = tempCount + 1
                End If
            Next tempCount
        End If

        outbuff(0) = 1


        'Copy sequence...
        outbuff(1) = PrintSequenceNo
        'Sequence type...
        outbuff(2) = &H4
        outBuffLen = 3
        'Copy line...
        If ((outBuffLen + lineSize) >= 200) Then lineSize = Math.Min(lineSize, 200)
        For lenCpy = 0 To lineSize - 1
            outbuff(outBuffLen) = ascBytes(lenCpy)
            outBuffLen = outBuffLen + 1
        Next lenCpy
        outbuff(outBuffLen) = &H0
        outBuffLen = outBuffLen + 1

        'Increment sequence...
        If (PrintSequenceNo = 255) Then
            PrintSequenceNo = 0
        Else
            PrintSequenceNo += 1
        End If


resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_PRINT_LINE, outbuff, outBuffLen, resp)

        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then

            rcode = AutoGasLib.GasCode.Failed

            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    retVal = CType(resp.Data(0), AutoGasLib.GAReturnCode)
                    Select Case retVal
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                        Case Else
                    End Select
                End If
            End If
        End If

        Return rcode

    End Function

    ''' <summary>
    ''' The second payload byte is 1 to start the OBD2 connection and 0 to stop it. Success requires
    ''' rcAckCommandAccepted in Data(1); a partial acceptance counts as Failed.
    ''' </summary>
    Public Function ReqObd2Connection(ByVal isReqStart As Boolean) As AutoGasLib.GasCode
        Dim resp As CComStream.GASPACKET = New CComStream.GASPACKET
        Dim outbuff(1) As Byte
        Dim rcode As AutoGasLib.GasCode
        Dim retVal As AutoGasLib.GAReturnCode

        On Error Resume Next

        outbuff(0) = 1

        If (isReqStart) Then
            outbuff(1) = &H1
        Else
            outbuff(1) = &H0
        End If

resend:
        rcode = SendCommand(AutoGasLib.GasCommand.REMOTE_CMD_RPM_BTOBD2, outbuff, outbuff.Length, resp)

        If (rcode = AutoGasLib.GasCode.MessagesWaiting) Then GoTo resend
        If (rcode = AutoGasLib.GasCode.Success) Then

            rcode = AutoGasLib.GasCode.Failed

            If (IsValidResponse(resp) = True) Then
                If (resp.DataLen > 1) Then
                    retVal = CType(resp.Data(1), AutoGasLib.GAReturnCode)
                    Select Case retVal
                        Case AutoGasLib.GAReturnCode.rcAckCommandAccepted
                            rcode = AutoGasLib.GasCode.Success
                        Case Else
                    End Select
                End If
            End If
        End If

        Return rcode

    End Function


End Class
