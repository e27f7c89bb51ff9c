' Reads and writes meter settings and calibration data over the device's command/reply link: each
' method builds a byte payload, passes it to SendCommand or ReqCommand, and decodes the reply
' packet. Paired read/write methods take an IsWriteNew flag. It chooses between a full payload
' carrying the new value and a short query, and the device's current value comes back through a
' ByRef argument or the data object. Every SendCommand call sits in a loop that repeats, with no
' count limit, while the result is -12. Replies are mostly judged by Data(0): a non-zero value
' counts as success, and 1 is required before value bytes are decoded. Some payloads and replies
' carry an XOR checksum, ReqRPMCalibrate temporarily sets the shared HaltBackgroundProcess flag,
' and ReqInfoGasBenchDeviceInfo fills the shared GasBenchInfo.
Option Explicit On
Imports System.IO
Imports System.Threading.Timer
Imports AutoGasLib


Partial Public Class CGasMeter

    '***** Overrides for XGA2, XGA4 & XGD2 Meters *****

    Public Function ReqSetCalibWeeklyFilter(ByRef opacityFilter As Single, ByVal IsWriteNew As Boolean) As GasCode
        ' Writes (IsWriteNew True) or reads the weekly filter value, exchanged as a 16-bit
        ' little-endian count of hundredths, so opacityFilter 1.5 travels as 150, bytes 150 and 0.
        ' A write sends subcode 1, a 16-bit clock stamp, the value and an XOR checksum; a read
        ' sends only the subcode.
        Dim myCode As GasCode
        Dim newfilter As UShort
        Dim checksum As Byte
        Dim sent_data() As Byte
        Dim i As Integer
        Dim pkt As CComStream.GASPACKET
        '
        On Error Resume Next
        '
        ReDim sent_data(-1)
        If (IsWriteNew) Then
            '
            newfilter = opacityFilter * 100.0 'get in %
            ' The tick count divided by 1e8 (about ten seconds per step) is rounded, masked to its
            ' low 16 bits and OR-ed with the fixed constant; the result is sent low byte first at
            ' offsets 1 and 2.
            Dim newdate As UShort = &HB787 Or (Math.Round(CDbl(Now.Ticks) / 100000000.0) And 65535) 'date stamp
            '
            ReDim sent_data(5) '1 subcode + 2 filter + 2 datestamp + 1 checksum = 6
            sent_data(0) = 1 'subcode 1
            '
            sent_data(1) = CByte((newdate And 255))
            sent_data(2) = CByte(((newdate >> 8) And 255))
            '
            sent_data(3) = CByte((newfilter And 255)) 'value
            sent_data(4) = CByte(((newfilter >> 8) And 255)) 'value
            '
            checksum = 0
            ' XOR of bytes 0 to 4, everything before the last slot, stored in byte 5 so the device
            ' can check the whole 6-byte payload.
            For i = 0 To sent_data.Length - 2
                checksum = checksum Xor sent_data(i)
            Next i
            sent_data(5) = checksum
            '
        Else
            '
            ReDim sent_data(0)
            sent_data(0) = 1 'subcode 1
            '
        End If
        '
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SET_CALIB_WCFILTER, sent_data, sent_data.Length, pkt)
        Loop While (myCode = -12)
        '
        If (Not IsWriteNew) Then
            ' Zeroed only after the send, so in read mode a failed or unaccepted exchange leaves
            ' opacityFilter at 0 rather than the caller's value.
            opacityFilter = 0
        End If

        If (myCode = GasCode.OK) Then
            '
            myCode = GasCode.NOT_OK
            '
            If (pkt.DataLen >= 3) Then
                ' Any non-zero status counts as success, but the filter bytes are decoded only for
                ' status 1; with another non-zero status a read returns OK while opacityFilter
                ' stays 0.
                If (pkt.Data(0) <> 0) Then
                    myCode = GasCode.OK
                End If
                '
                If (pkt.Data(0) = 1) Then
                    'get that 16 bits !!
                    newfilter = pkt.Data(1) '1 subcode + 2 bytes OK/NOT OK
                    ' Reassembles the little-endian value: bytes 150 and 0 give 150, which a read
                    ' turns back into 1.5 by dividing by 100.
                    newfilter = CType((newfilter Or (CUShort(pkt.Data(2)) << 8)), UShort)
                    If (Not IsWriteNew) Then
                        opacityFilter = newfilter
                        opacityFilter = opacityFilter / 100.0 'get in %
                    End If
                    myCode = GasCode.OK 'baba ready!!
                    '
                End If
            End If
        End If

        Return (myCode)
        '
    End Function

    ''' <summary>
    ''' Writes or reads the weekly check record. A write sends 9 bytes: subcode 1, the year low byte
    ''' then high byte, then month, day, hour, minute, second and status, so 2024 goes out as 232
    ''' and 7. A read sends the subcode alone. The reply mirrors that layout at offsets 1 to 8 and
    ''' adds a Single filter value at offset 9, and its fields are written into data.
    ''' </summary>
    Public Function ReqSetWeeklyCheck(ByVal data As WeeklyCheck, ByVal IsWriteNew As Boolean) As GasCode
        Dim myCode As GasCode
        Dim sendData() As Byte
        Dim gaspkt As CComStream.GASPACKET
        '
        gaspkt = Nothing
        ReDim sendData(-1)
        '
        If (IsWriteNew) Then
            '
            ReDim sendData(8)
            sendData(0) = 1
            sendData(1) = CType(data.checkDate.Year And 255, Byte)
            sendData(2) = CType((data.checkDate.Year >> 8) And 255, Byte)
            sendData(3) = CType(data.checkDate.Month, Byte)
            sendData(4) = CType(data.checkDate.Day, Byte)
            sendData(5) = CType(data.checkDate.Hour, Byte)
            sendData(6) = CType(data.checkDate.Minute, Byte)
            sendData(7) = CType(data.checkDate.Second, Byte)
            sendData(8) = CType(data.status, Byte)
            '
        Else
            '
            ReDim sendData(0)
            sendData(0) = 1
            '
        End If
        ' 
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SET_WEEKLYCHECK, sendData, sendData.Length, gaspkt)
        Loop While (myCode = -12)
        '
        If (myCode = GasCode.OK) Then
            '
            myCode = GasCode.NOT_OK
            '
            If (gaspkt.DataLen >= 3) Then
                ' A non-zero status is success, but the record is copied into data only when the
                ' status is 1.
                If (gaspkt.Data(0) <> 0) Then
                    myCode = GasCode.OK
                End If
                If (gaspkt.Data(0) = 1) Then
                    Dim year As Integer = CInt(gaspkt.Data(1)) Or (CInt(gaspkt.Data(2)) << 8)
                    Dim month As Integer = CInt(gaspkt.Data(3))
                    Dim day As Integer = CInt(gaspkt.Data(4))
                    Dim hours As Integer = CInt(gaspkt.Data(5))
                    Dim minutes As Integer = CInt(gaspkt.Data(6))
                    Dim seconds As Integer = CInt(gaspkt.Data(7))
                    Try
                        ' An invalid date in the reply, such as month 0, makes the DateTime
                        ' constructor throw; the catch leaves checkDate as it was and parsing
                        ' continues with status and filter.
                        data.checkDate = New DateTime(year, month, day, hours, minutes, seconds)
                    Catch ex As Exception
                        'Nothing! do something with exception
                    End Try
                    data.status = gaspkt.Data(8)
                    Try
                        ' BitConverter reads the four bytes at offsets 9 to 12 in the machine's
                        ' byte order, regardless of DataLen; if the array is too short it throws
                        ' and the catch leaves filter.val unchanged.
                        data.filter.val = BitConverter.ToSingle(gaspkt.Data, 9)
                    Catch ex As Exception
                        'Nothing! do something with exception
                    End Try
                    myCode = GasCode.OK 'baba ready!!
                End If
            End If
        End If
        '
        Return myCode
        '
    End Function

    ''' <summary>
    ''' Writes or requests the smoke calibration. A write is serialized with BinaryWriter, which
    ''' stores Singles little-endian: subcode 1, a status byte, the weekly filter Single, a
    ''' point-count byte and 12 bytes per point (reference, uncorrected, corrected), so two points
    ''' give 1+1+4+1+24 = 31 bytes. A read sends the subcode alone. The reply is only checked for
    ''' acceptance, and nothing is copied back into data.
    ''' </summary>
    Public Function ReqSetSmokeCalib(ByVal data As SmokeCalibData, ByVal IsWriteNew As Boolean) As GasCode
        Dim myCode As GasCode
        Dim sendData() As Byte
        Dim gaspkt As CComStream.GASPACKET
        '
        gaspkt = Nothing
        '
        If (IsWriteNew) Then
            '
            Dim memD As MemoryStream = New MemoryStream
            Dim bin As BinaryWriter = New BinaryWriter(memD)
            '
            Dim plen As Integer = data.points.Count

            ' Points beyond the third are dropped, so the count byte is at most 3 and the payload
            ' at most 43 bytes.
            If (plen > 3) Then plen = 3 'no more than 3 points allowed.

            bin.Write(CType(1, Byte)) 'subcode 1

            bin.Write(CType(data.status, Byte)) 'status

            bin.Write(CType(data.weeklyFilter.val, Single)) 'weekly filter

            bin.Write(CType(plen, Byte)) 'number of points

            For j As Integer = 0 To plen - 1

                bin.Write(CType(data.points(j).reference.val, Single))
                bin.Write(CType(data.points(j).uncorrected.val, Single))
                bin.Write(CType(data.points(j).corrected.val, Single))

            Next

            '
            ReDim sendData(CInt(bin.BaseStream.Position) - 1)
            ' GetBuffer returns the stream's whole internal buffer, which can be longer than what
            ' was written, so only the Position bytes sized into sendData are copied.
            Array.Copy(memD.GetBuffer, sendData, sendData.Length)
            bin.Close()
            memD.Close()
            '
        Else
            '
            ReDim sendData(0)
            sendData(0) = 1
            '
        End If
        ' 
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SET_SMOKECALIB, sendData, sendData.Length, gaspkt)
        Loop While (myCode = -12)
        '
        If (myCode = GasCode.OK) Then
            '
            myCode = GasCode.NOT_OK
            '
            If (gaspkt.DataLen >= 2) Then
                ' Success needs a reply of at least 2 bytes whose first byte is non-zero.
                If (gaspkt.Data(0) <> 0) Then
                    myCode = GasCode.OK
                End If
                If (gaspkt.Data(0) = 1) Then
                    myCode = GasCode.OK
                End If
            End If
        End If
        '
        Return myCode
        '
    End Function

    ''' <summary>
    ''' Sends the smoke-meter calibration read request with only subcode 1 and reports whether the
    ''' device accepted it; any data the reply carries is not decoded here.
    ''' </summary>
    Public Function ReqSmokeCalibRetrieve() As GasCode
        Dim myCode As GasCode
        Dim sendData() As Byte
        Dim gaspkt As CComStream.GASPACKET
        '
        gaspkt = Nothing
        '
        ReDim sendData(0)
        sendData(0) = 1
        ' 
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SMOKEMETER_REQ_CALREAD, sendData, sendData.Length, gaspkt)
        Loop While (myCode = -12)
        '
        If (myCode = GasCode.OK) Then
            '
            myCode = GasCode.NOT_OK
            '
            If (gaspkt.DataLen >= 2) Then
                If (gaspkt.Data(0) <> 0) Then
                    myCode = GasCode.OK
                End If
                If (gaspkt.Data(0) = 1) Then
                    myCode = GasCode.OK
                End If
            End If
        End If
        '
        Return myCode
        '
    End Function


    ''' <summary>
    ''' Same exchange as ReqSmokeCalibRetrieve but on the flush command; success means a reply of at
    ''' least 2 bytes whose first byte is non-zero.
    ''' </summary>
    Public Function ReqSmokeCalibFlush() As GasCode
        Dim myCode As GasCode
        Dim sendData() As Byte
        Dim gaspkt As CComStream.GASPACKET
        '
        gaspkt = Nothing
        '
        ReDim sendData(0)
        sendData(0) = 1
        ' 
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SMOKEMETER_REQ_CALFLUSH, sendData, sendData.Length, gaspkt)
        Loop While (myCode = -12)
        '
        If (myCode = GasCode.OK) Then
            '
            myCode = GasCode.NOT_OK
            '
            If (gaspkt.DataLen >= 2) Then
                If (gaspkt.Data(0) <> 0) Then
                    myCode = GasCode.OK
                End If
                If (gaspkt.Data(0) = 1) Then
                    myCode = GasCode.OK
                End If
            End If
        End If
        '
        Return myCode
        '
    End Function

    ''' <summary>
    ''' Writes or reads the one-byte calibration period for the given meter type. A write sends
    ''' subcode 1, devType, the 16-bit clock stamp, the period, and an XOR checksum of the first
    ''' five bytes. A read sends subcode 1, devType and the incoming calPeriod. The period comes
    ''' back at reply offset 2, after the status and device-type bytes.
    ''' </summary>
    Public Function ReqSetCalibPeriod(ByVal devType As MeterType, ByRef calPeriod As Byte, ByVal IsWriteNew As Boolean) As GasCode
        'Returns calibration preiod in Days
        Dim myCode As GasCode
        Dim newCalp, checksum As Byte
        Dim sent_data() As Byte
        Dim i As Integer
        Dim pkt As CComStream.GASPACKET
        '
        On Error Resume Next
        '
        ReDim sent_data(-1)
        If (IsWriteNew) Then
            '
            newCalp = calPeriod

            ' Built the same way as the stamp in ReqSetCalibWeeklyFilter but OR-ed with a
            ' different constant; its low byte goes out first at offset 2.
            Dim newdate As UShort = &HB367 Or (Math.Round(CDbl(Now.Ticks) / 100000000.0) And 65535) 'date stamp
            '
            ReDim sent_data(5) '1 subcode + 1 devtype + 1 calpterm + 2 datestamp + 1 checksum = 6
            sent_data(0) = 1 'subcode 1
            ' A MeterType value above 255 would overflow the byte; On Error Resume Next skips that
            ' assignment and leaves 0 in its place.
            sent_data(1) = devType
            '
            sent_data(2) = CByte((newdate And 255))
            sent_data(3) = CByte(((newdate >> 8) And 255))
            '
            sent_data(4) = newCalp
            '
            checksum = 0
            For i = 0 To sent_data.Length - 2
                checksum = checksum Xor sent_data(i)
            Next i
            sent_data(5) = checksum
            '
        Else
            '
            ReDim sent_data(2)
            sent_data(0) = 1 'subcode 1
            sent_data(1) = devType
            sent_data(2) = calPeriod
            '
        End If
        '
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SET_CALIB_EXPIRYPERIOD, sent_data, sent_data.Length, pkt)
        Loop While (myCode = -12)
        '
        If (Not IsWriteNew) Then
            ' Cleared only after the send because the read payload carries the incoming value; a
            ' failed or unaccepted read therefore returns 0.
            calPeriod = 0
        End If

        If (myCode = GasCode.OK) Then
            '
            myCode = GasCode.NOT_OK
            '
            If (pkt.DataLen >= 3) Then
                ' Any non-zero status is success, but calPeriod is updated only for status 1 and
                ' only in read mode, so a write does not report the stored value back.
                If (pkt.Data(0) <> 0) Then
                    myCode = GasCode.OK
                    newCalp = pkt.Data(2)
                End If
                '
                If (pkt.Data(0) = 1) Then
                    newCalp = pkt.Data(2) '1 subcode + 1 devtype + 2 bytes OK/NOT OK
                    If (Not IsWriteNew) Then
                        calPeriod = newCalp
                    End If
                    myCode = GasCode.OK 'baba ready!!
                    '
                End If
            End If
        End If

        Return (myCode)
        '
    End Function

    ''' <summary>
    ''' Writes or reads the fuel type as one byte. A write sends subcode 1 and the value, while a
    ''' read sends an empty payload because sent_data keeps the zero length from ReDim
    ''' sent_data(-1). In both modes a reply of 2 or more bytes with status 1 overwrites fueltype
    ''' with the byte at offset 1. A one-byte reply with status 1 is accepted as OK without a value.
    ''' </summary>
    Public Function ReqSetFuelType(ByRef fueltype As GTFuelType, ByVal IsWriteNew As Boolean) As GasCode
        'Returns current SolleLin FuelType
        Dim myCode As GasCode
        Dim newvalue As Byte
        Dim sent_data() As Byte
        Dim pkt As CComStream.GASPACKET
        '
        On Error Resume Next
        '
        ReDim sent_data(-1)
        If (IsWriteNew) Then
            '
            newvalue = fueltype '1 fueltype byte (UInt8). This is directly castable as GTFuelType
            '
            ReDim sent_data(1)
            sent_data(0) = 1 'subcode 1
            sent_data(1) = newvalue
            '
        End If

        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SET_FUEL_TYPE, sent_data, sent_data.Length, pkt)
        Loop While (myCode = -12)

        ' Cleared after the send so a failed read reports 0; a write keeps the caller's value
        ' unless the reply replaces it.
        If (Not IsWriteNew) Then
            fueltype = 0
        End If

        If (myCode = GasCode.OK) Then
            '
            myCode = GasCode.NOT_OK
            '
            If (pkt.DataLen >= 2) Then
                If (pkt.Data(0) = 1) Then
                    newvalue = pkt.Data(1)
                    fueltype = newvalue
                    myCode = GasCode.OK
                End If
            Else
                'Old GasBench 2.4 Bug fix
                If (pkt.DataLen > 0) Then
                    If (pkt.Data(0) = 1) Then
                        myCode = GasCode.OK
                    End If
                End If
            End If
        End If
        '
        Return (myCode)
        '
    End Function


    ''' <summary>
    ''' Queries the RPM channel and returns GTRpmType.Unknown unless the reply has at least 2 bytes
    ''' and status 1, in which case byte 1 is cast to the enum.
    ''' </summary>
    Public Function ReqInfoRPMChannel() As GTRpmType
        'Returns current SolleLin RPMChannel setting
        Dim myCode As GasCode
        Dim pkt As CComStream.GASPACKET
        '
        On Error Resume Next
        '
        ReqInfoRPMChannel = GTRpmType.Unknown
        If (ReqCommand(GasCommand.REMOTE_CMD_CONF_RPM_CHANNEL, pkt) = GasCode.OK) Then
            If (pkt.DataLen > 1) Then
                If (pkt.Data(0) = 1) Then
                    ReqInfoRPMChannel = CType(pkt.Data(1), GTRpmType)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Same pattern for the cylinder setting, but the fallback on any failure is TWO_CYLINDER, so a
    ''' failed query cannot be told apart from a real two-cylinder answer.
    ''' </summary>
    Public Function ReqRPMCylinders() As GTEngineType
        Dim myCode As GasCode
        Dim pkt As CComStream.GASPACKET
        '
        On Error Resume Next
        '
        ReqRPMCylinders = GTEngineType.TWO_CYLINDER
        If (ReqCommand(GasCommand.REMOTE_CMD_RPM_CYLINDERS, pkt) = GasCode.OK) Then
            If (pkt.DataLen > 1) Then
                If (pkt.Data(0) = 1) Then
                    ReqRPMCylinders = CType(pkt.Data(1), GTEngineType)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Same pattern for the stroke setting, returning FOUR_STROKE when the query fails or the reply
    ''' is short or lacks status 1.
    ''' </summary>
    Public Function ReqRPMStroke() As GTEngineStroke
        'Returns current SolleLin RPM Stroke setting
        Dim myCode As GasCode
        Dim pkt As CComStream.GASPACKET
        '
        On Error Resume Next
        '
        ReqRPMStroke = GTEngineStroke.FOUR_STROKE
        If (ReqCommand(GasCommand.REMOTE_CMD_CONF_STROKES, pkt) = GasCode.OK) Then
            If (pkt.DataLen > 1) Then
                If (pkt.Data(0) = 1) Then
                    ReqRPMStroke = CType(pkt.Data(1), GTEngineStroke)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Starts RPM calibration with the 3-byte payload 1, 1, 0. HaltBackgroundProcess is forced True
    ''' for the exchange and then restored to its earlier value rather than to False, so a caller
    ''' that had already set it True still finds it True afterwards.
    ''' </summary>
    Public Function ReqRPMCalibrate() As GasCode
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode
        Dim sendBuf(2) As Byte
        '
        On Error Resume Next
        '
        sendBuf(0) = 1
        sendBuf(1) = 1
        Dim cnt As Integer = 0
        Dim old As Boolean = HaltBackgroundProcess
        '
        HaltBackgroundProcess = True
        '
        While (True)
            myCode = SendCommand(GasCommand.REMOTE_CMD_RPM_CALIBRATE, sendBuf, sendBuf.Length, pkt)
            If (myCode <> GasCode.OK) Then
                ' A result of -12 retries without counting. Other failures move cnt from 0 to 1,
                ' 2, then 3, and the fourth such failure exits, so a persistent error is tried
                ' four times before its code is returned.
                If (myCode = -12) Then
                    Continue While
                End If
                If (cnt < 3) Then
                    cnt = cnt + 1
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
        End While
        '
        HaltBackgroundProcess = old
        '
        Return (myCode)
        ' 
    End Function

    ''' <summary>
    ''' The setter sends subcode 1 and the channel byte, repeating on -12, and discards the reply.
    ''' The getter reads back through ReqInfoRPMChannel, so it returns Unknown when the query fails.
    ''' </summary>
    Public Property RPMChannel() As GTRpmType
        Set(ByVal RChan As GTRpmType)
            '
            Dim myCode As GasCode
            Dim pkt As CComStream.GASPACKET
            Dim sent_data(1) As Byte
            '
            On Error Resume Next
            '
            sent_data(0) = 1
            sent_data(1) = RChan
            Do
                myCode = SendCommand(GasCommand.REMOTE_CMD_RPM_SETCHANNEL, sent_data, 2, pkt)

            Loop While (myCode = -12)
            '
        End Set
        Get
            '
            Dim rtemp As GTRpmType
            rtemp = ReqInfoRPMChannel()
            RPMChannel = rtemp
            '
        End Get
    End Property
    ''' <summary>
    ''' Setter and getter both use REMOTE_CMD_RPM_CYLINDERS: the setter with a 2-byte payload, and
    ''' the getter through ReqRPMCylinders, which falls back to TWO_CYLINDER.
    ''' </summary>
    Public Property RPMCylinders() As GTEngineType
        Set(ByVal RChan As GTEngineType)
            '
            Dim myCode As GasCode
            Dim pkt As CComStream.GASPACKET
            Dim sent_data(1) As Byte
            '
            On Error Resume Next
            '
            sent_data(0) = 1
            sent_data(1) = RChan
            Do
                myCode = SendCommand(GasCommand.REMOTE_CMD_RPM_CYLINDERS, sent_data, 2, pkt)

            Loop While (myCode = -12)
            '
        End Set
        Get
            '
            Dim rtemp As GTEngineType
            rtemp = ReqRPMCylinders
            RPMCylinders = rtemp
        End Get
    End Property

    ''' <summary>
    ''' The setter sends subcode 1 and the stroke byte on REMOTE_CMD_RPM_STROKE. The getter reads
    ''' through ReqRPMStroke, which queries REMOTE_CMD_CONF_STROKES and falls back to FOUR_STROKE.
    ''' </summary>
    Public Property RPMStroke() As GTEngineStroke
        Set(ByVal RChan As GTEngineStroke)
            '
            Dim myCode As GasCode
            Dim pkt As CComStream.GASPACKET
            Dim sent_data(1) As Byte
            '
            On Error Resume Next
            '
            sent_data(0) = 1
            sent_data(1) = RChan
            Do
                myCode = SendCommand(GasCommand.REMOTE_CMD_RPM_STROKE, sent_data, 2, pkt)

            Loop While (myCode = -12)
            '
            If (myCode = GasCode.NOT_OK) Then
                ' Just to tell user which wasn't called properly
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
            ' 
        End Set
        Get
            Dim rtemp As GTEngineStroke
            rtemp = ReqRPMStroke()
            RPMStroke = rtemp
        End Get
    End Property

    ''' <summary>
    ''' Requests the initial RPM frequency data with an empty payload. A reply is accepted only when
    ''' it is longer than 100 bytes with status 1. Byte 1 and the buffer from offset 2 up to DataLen
    ''' are then handed to freqData.Update. A shorter reply returns NOT_OK without touching
    ''' freqData.
    ''' </summary>
    Public Function ReqRpmInitialFFTData(ByRef freqData As RpmFreqData) As GasCode
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode
        Dim emptybuf(-1) As Byte
        '
        On Error Resume Next
        '
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_RPM_INITDATA, emptybuf, emptybuf.Length, pkt)
        Loop While (myCode = -12)

        If (myCode = GasCode.OK) Then
            myCode = GasCode.NOT_OK
            If (pkt.DataLen > 100) Then
                If (pkt.Data(0) = 1) Then
                    freqData.Update(pkt.Data(1), pkt.Data, 2, pkt.DataLen)
                    myCode = GasCode.OK
                End If
            End If
        End If
        '
        Return (myCode)
        '
    End Function

    ''' <summary>
    ''' Identical to ReqRpmInitialFFTData except for the command, so both feed RpmFreqData.Update
    ''' with the same reply layout and the same 100-byte minimum.
    ''' </summary>
    Public Function ReqRpmFFTData(ByRef freqData As RpmFreqData) As GasCode
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode
        Dim emptybuf(-1) As Byte
        '
        On Error Resume Next
        '
        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_RPM_FFTDATA, emptybuf, emptybuf.Length, pkt)
        Loop While (myCode = -12)

        If (myCode = GasCode.OK) Then
            myCode = GasCode.NOT_OK
            If (pkt.DataLen > 100) Then
                If (pkt.Data(0) = 1) Then
                    freqData.Update(pkt.Data(1), pkt.Data, 2, pkt.DataLen)
                    myCode = GasCode.OK
                End If
            End If
        End If
        '
        Return (myCode)
        '
    End Function

    'Alternate edit for Lithium batteries
    Public Property DeviceDateTime() As DateTime
        Set(ByVal newTime As DateTime)
            ' The setter packs subcode 1 and the time as six bytes (year minus 2000, month, day,
            ' hour, minute, second) into a 7-byte payload, and the getter returns ReqInfoDateTime.
            Dim myCode As GasCode
            Dim pkt As CComStream.GASPACKET
            Dim sent_data(6) As Byte
            '
            On Error Resume Next
            '
            sent_data(0) = 1
            ' Only years 2000 to 2255 fit the byte, so 2024 is sent as 24. An out-of-range year
            ' overflows CByte, which On Error Resume Next skips, leaving 0.
            sent_data(1) = CByte(newTime.Year - 2000)
            sent_data(2) = CByte(newTime.Month)
            sent_data(3) = CByte(newTime.Day)
            sent_data(4) = CByte(newTime.Hour)
            sent_data(5) = CByte(newTime.Minute)
            sent_data(6) = CByte(newTime.Second)

            ' Seconds are advanced by up to two and capped at 59, so 30 becomes 32, 58 becomes 59
            ' and 59 stays 59; nothing is ever carried into the minutes.
            If (sent_data(6) < 59) Then
                sent_data(6) += CByte(1)
            End If

            If (sent_data(6) < 59) Then
                sent_data(6) += CByte(1)
            End If

            Do
                myCode = SendCommand(GasCommand.REMOTE_CMD_CONF_DATETIME, sent_data, 7, pkt)

            Loop While (myCode = -12)
            '
            If (myCode = GasCode.NOT_OK) Then
                ' Just to tell user which wasn't called properly
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
            '
        End Set
        Get
            '
            Return ReqInfoDateTime()
            '
        End Get
    End Property


    ''' <summary>
    ''' Reads the sensor temperature calibration with an empty payload on
    ''' REMOTE_CMD_SENSOR_TEMPERATURE, the same command ReqSensorTempCalibrate sends with a full
    ''' payload. The reply must exceed 25 bytes with status 1. It holds six Singles from offset 1
    ''' (point 1, point 2 and the current reading, each as temperature then ADC) and a checksum byte
    ''' at offset 25. caldata is filled before the checksum is compared, so a mismatch returns
    ''' NOT_OK with caldata already overwritten.
    ''' </summary>
    Public Function ReqSensorTempRead(ByRef caldata As SensorTempCalib) As GasCode
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode
        Dim emptybuf(-1) As Byte

        On Error Resume Next

        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SENSOR_TEMPERATURE, emptybuf, emptybuf.Length, pkt)
        Loop While (myCode = -12)

        If (myCode = GasCode.OK) Then
            myCode = GasCode.NOT_OK
            If (pkt.DataLen > 25) Then
                If (pkt.Data(0) = 1) Then
                    ' Byte 0:1  5 blocks of 4 byte (float): Point1: Temp,ADC, Point2: Temp, ADC, Current Temp, ADC
                    ' Byte 21
                    Dim myStream = New MemoryStream(pkt.Data, False)
                    ' BinaryReader reads Singles little-endian from the stream over the whole Data
                    ' array, so after the status byte the values come from offsets 1-4, 5-8 and
                    ' onward in order.
                    Dim myReader = New BinaryReader(myStream)
                    Dim i As Integer
                    ' Point 1: Temp
                    myReader.ReadByte() ' 1 byte
                    caldata.point1.temp = myReader.ReadSingle() ' 4 bytes
                    caldata.point1.adc = myReader.ReadSingle() ' 4 bytes

                    caldata.point2.temp = myReader.ReadSingle() ' 4 bytes
                    caldata.point2.adc = myReader.ReadSingle() ' 4 bytes

                    caldata.current.temp = myReader.ReadSingle() ' 4 bytes
                    caldata.current.adc = myReader.ReadSingle() ' 4 bytes

                    Dim cksum As Byte
                    Dim mycookier As Byte
                    mycookier = myReader.ReadByte()
                    myReader.Close()
                    myStream.Close()
                    ' Check the cooking!
                    cksum = 0
                    ' The XOR covers bytes 0 to 24, the bytes before the checksum read at
                    ' offset 25, whatever the reply length.
                    For i = 0 To 24
                        cksum = CByte(pkt.Data(i) Xor cksum)
                    Next
                    If (cksum = mycookier) Then
                        myCode = GasCode.OK
                    End If

                End If
            End If
        End If
        '
        Return (myCode)
        '
    End Function

    ''' <summary>
    ''' Sends the two calibration points in an 18-byte payload: subcode 1, then point 1 temperature
    ''' and ADC and point 2 temperature and ADC as four 4-byte values in bytes 1 to 16, then the XOR
    ''' of bytes 0 to 16 at byte 17. caldata.current is not sent. Success is a reply whose first
    ''' byte is 1.
    ''' </summary>
    Public Function ReqSensorTempCalibrate(ByRef caldata As SensorTempCalib) As GasCode
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode

        On Error Resume Next
        Dim calArr(17) As Byte
        ' The stream wraps the fixed array without resizing, so the writes land directly in calArr
        ' and closing the stream keeps its contents.
        Dim myStream = New MemoryStream(calArr, True)
        Dim myWriter As BinaryWriter = New BinaryWriter(myStream)
        Dim cksum As Byte = 0
        myWriter.Write(CByte(1))
        myWriter.Write(caldata.point1.temp) ' 4 bytes
        myWriter.Write(caldata.point1.adc) ' 4 bytes

        myWriter.Write(caldata.point2.temp) ' 4 bytes
        myWriter.Write(caldata.point2.adc) ' 4 bytes
        myWriter.Close()
        myStream.Close()
        Dim i As Integer
        For i = 0 To (16)
            cksum = CByte(calArr(i) Xor cksum)
        Next
        calArr(17) = cksum

        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_SENSOR_TEMPERATURE, calArr, calArr.Length, pkt)
        Loop While (myCode = -12)

        If (myCode = GasCode.OK) Then
            myCode = GasCode.NOT_OK
            If (pkt.DataLen > 0) Then
                If (pkt.Data(0) = 1) Then
                    myCode = GasCode.OK
                End If
            End If
        End If
        '
        Return (myCode)
        '
    End Function

    ''' <summary>
    ''' The setter encodes the string in code page 1252 and sends subcode 1, the bytes and a zero
    ''' terminator, so a 6-character serial makes an 8-byte payload, while an empty string sends
    ''' nothing. The getter returns ReqInfoSerialNo.
    ''' </summary>
    Public Property DeviceSerialNo() As String
        Set(ByVal SerNo As String)

            Dim pkt As CComStream.GASPACKET
            Dim myCode As GasCode
            Dim sent_data() As Byte
            Dim converted As Byte()
            Dim i As Integer
            '
            On Error Resume Next
            '
            converted = System.Text.ASCIIEncoding.GetEncoding(1252).GetBytes(SerNo) 'converted encoding

            If (converted.Length > 0) Then
                '
                ReDim sent_data(converted.Length + 1)
                sent_data(0) = 1
                '
                For i = 0 To converted.Length - 1
                    sent_data(i + 1) = converted(i)
                Next i
                '
                sent_data(sent_data.Length - 1) = 0 'terminator

                Do
                    myCode = SendCommand(GasCommand.REMOTE_CMD_CONF_SERIAL, sent_data, sent_data.Length, pkt)
                Loop While (myCode = -12)
                '
                If (myCode = GasCode.NOT_OK) Then
                    ' Just to tell user which wasn't called properly
                    Throw New ArgumentException("Connection Failure. Could not process request.")
                End If
            End If


        End Set
        Get
            DeviceSerialNo = ReqInfoSerialNo()

        End Get
    End Property

    ''' <summary>
    ''' Sends the delete-all command with the fixed bytes 1, &amp;H41 and 0. It returns OK only when
    ''' the reply's first byte is 1; every other outcome, including a SendCommand failure code,
    ''' collapses to NOT_OK.
    ''' </summary>
    Public Function ReqDeleteAllTests() As GasCode
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode
        Dim sent_data() As Byte
        Dim newValue As Byte = &H41

        On Error Resume Next

        ReDim sent_data(2)
        sent_data(0) = 1
        sent_data(1) = newValue
        sent_data(2) = 0

        Do
            myCode = SendCommand(GasCommand.REMOTE_CMD_DELETE_ALL_TESTS, sent_data, sent_data.Length, pkt)
        Loop While (myCode = -12)

        If (myCode = GasCode.OK) Then
            myCode = GasCode.NOT_OK
            If (pkt.DataLen > 0) Then
                If (pkt.Data(0) = 1) Then
                    Return (GasCode.OK)
                End If
            End If
        End If

        Return (GasCode.NOT_OK)

    End Function

    ''' <summary>
    ''' Returns the stored test count as a 32-bit little-endian value from reply bytes 1 to 4, so
    ''' bytes 16, 39, 0, 0 give 10000. The result is -1 when the query fails, the reply has 4 bytes
    ''' or fewer, or the status byte does not equal GasCode.OK.
    ''' </summary>
    Public Function ReqUploadTestCount() As Integer
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode

        On Error Resume Next

        myCode = ReqCommand(GasCommand.REMOTE_CMD_INFO_TOTALTESTSAVAIL, pkt)

        If (myCode = GasCode.OK) Then
            If (pkt.DataLen > 4) Then
                If (pkt.Data(0) = GasCode.OK) Then
                    Dim selectedTest_tmp As UInt32 = pkt.Data(1)
                    'Accumulate all other bytes
                    selectedTest_tmp = CType(selectedTest_tmp Or (CType(pkt.Data(2), UInt32) << 8), UInt32)
                    selectedTest_tmp = CType(selectedTest_tmp Or (CType(pkt.Data(3), UInt32) << 16), UInt32)
                    selectedTest_tmp = CType(selectedTest_tmp Or (CType(pkt.Data(4), UInt32) << 24), UInt32)
                    Return (CType(selectedTest_tmp, Integer))
                End If
            End If
        End If
        Return (-1)
    End Function

    ''' <summary>
    ''' Selects a test by sending subcode 1, its number as decimal text in code page 1252, and a
    ''' zero terminator, so test 42 makes a 4-byte payload. Once the device answers with status 1,
    ''' ReqTestDataDetailed fetches the test into gastest and its result is returned. Otherwise the
    ''' failing SendCommand code or NOT_OK is returned.
    ''' </summary>
    Public Function ReqUploadTest(ByRef gastest As GasTestType, ByVal TestNo As Integer) As GasCode
        Dim pkt As CComStream.GASPACKET
        Dim myCode As GasCode
        Dim sent_data() As Byte
        Dim converted As Byte()
        Dim i As Integer
        Dim s As String

        On Error Resume Next

        s = TestNo.ToString()

        converted = System.Text.ASCIIEncoding.GetEncoding(1252).GetBytes(s) 'converted encoding

        If (converted.Length > 0) Then
            '
            ReDim sent_data(converted.Length + 1)
            sent_data(0) = 1
            '
            For i = 0 To converted.Length - 1
                sent_data(i + 1) = converted(i)
            Next i
            '
            sent_data(sent_data.Length - 1) = 0 'terminator

            Do
                myCode = SendCommand(GasCommand.REMOTE_CMD_UPLOAD_TESTS, sent_data, sent_data.Length, pkt)
            Loop While (myCode = -12)

            If (myCode = GasCode.OK) Then
                myCode = GasCode.NOT_OK
                If (pkt.DataLen > 0) Then
                    If (pkt.Data(0) = 1) Then
                        Return (ReqTestDataDetailed(gastest))
                    End If
                End If
            End If
        End If
        Return (myCode)
    End Function

    ''' <summary>
    ''' Returns the Zigbee MAC as decoded from the reply by EvalString, or an empty string when the
    ''' query does not return OK.
    ''' </summary>
    Public Function ReqInfoZigbeeMac() As String
        'Returns Zigbee MAC as string
        Dim myCode As GasCode
        Dim pkt As CComStream.GASPACKET
        '
        On Error Resume Next
        ReqInfoZigbeeMac = ""
        '
        'Get Fixed MAC
        myCode = ReqCommand(GasCommand.REMOTE_CMD_INFO_ZIGBEEMAC, pkt)
        If (myCode = GasCode.OK) Then
            ReqInfoZigbeeMac = EvalString(pkt)
        End If
        '
    End Function

    ''' <summary>
    ''' Reads three 10-byte text fields from the reply at offsets 1, 11 and 21 into GasBenchInfo's
    ''' serial number, version and build date. A reply shorter than 31 bytes returns NOT_OK and
    ''' leaves GasBenchInfo unchanged; the byte at offset 0 is skipped, not checked.
    ''' </summary>
    Public Function ReqInfoGasBenchDeviceInfo() As GasCode
        Dim myCode As GasCode
        Dim pkt As CComStream.GASPACKET

        On Error Resume Next
        myCode = ReqCommand(GasCommand.REMOTE_CMD_INFO_GASBENCH_DEVINFO, pkt)
        If (myCode = GasCode.OK) Then
            myCode = GasCode.NOT_OK
            If (pkt.DataLen >= 31) Then
                Dim idx As Integer = 1
                GasBenchInfo.SerialNo = bytesToString(pkt.Data, idx, 10) : idx += 10
                GasBenchInfo.VersionNo = bytesToString(pkt.Data, idx, 10) : idx += 10
                GasBenchInfo.BuildDate = bytesToString(pkt.Data, idx, 10) : idx += 10
                myCode = GasCode.OK
            End If
        End If
        Return (myCode)
    End Function

End Class
